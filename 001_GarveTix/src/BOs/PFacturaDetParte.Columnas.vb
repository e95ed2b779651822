' Gives the partial PFacturaDetParte class a parameterless constructor and four overridable
' properties: Empresa and Sucursal as integers, Serie and UnidadId as strings. Each property
' passes straight through to a private field with no validation. Until they are set, the integers
' stay 0 and the strings stay Nothing.
Namespace BOs
    Partial Public Class PFacturaDetParte

#Region "Methods"

        ''' <summary>
        ''' The empty public constructor lets callers create the object first and fill its
        ''' properties one at a time.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Keep any new property overridable like these, so that subclasses such as runtime proxies
        ''' can intercept access.
        ''' </summary>
        Private _Empresa As Integer
        Public Overridable Property Empresa() As Integer
            Get
                Return _Empresa
            End Get
            Set(ByVal Value As Integer)
                _Empresa = Value
            End Set
        End Property

        Private _Sucursal As Integer
        Public Overridable Property Sucursal() As Integer
            Get
                Return _Sucursal
            End Get
            Set(ByVal Value As Integer)
                _Sucursal = Value
            End Set
        End Property

        Private _Serie As String
        Public Overridable Property Serie() As String
            Get
                Return _Serie
            End Get
            Set(ByVal Value As String)
                _Serie = Value
            End Set
        End Property

        Private _UnidadId As String
        Public Overridable Property UnidadId() As String
            Get
                Return _UnidadId
            End Get
            Set(ByVal Value As String)
                _UnidadId = Value
            End Set
        End Property


#End Region

    End Class
End Namespace
