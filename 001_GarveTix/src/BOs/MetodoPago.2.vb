Namespace BOs
    ''' <summary>
    ''' Payment method, identified by the pair EmpresaID and MetodoID, as MetodoPago_DAL.GetById
    ''' looks it up.
    ''' </summary>
    Public Class MetodoPago

#Region "Methods"

        ''' <summary>
        ''' Required by NHibernate to build instances.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        Private _EmpresaID As Integer
        Public Overridable Property EmpresaID() As Integer
            Get
                Return _EmpresaID
            End Get
            Set(ByVal Value As Integer)
                _EmpresaID = Value
            End Set
        End Property

        Private _MetodoID As Integer
        Public Overridable Property MetodoID() As Integer
            Get
                Return _MetodoID
            End Get
            Set(ByVal Value As Integer)
                _MetodoID = Value
            End Set
        End Property

        Private _Nombre As String
        Public Overridable Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal Value As String)
                _Nombre = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
