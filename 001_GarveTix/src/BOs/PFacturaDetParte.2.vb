Namespace BOs
    ''' <summary>
    ''' One part of a template line, keyed by company, branch, folio, line and ParteId as in
    ''' PFacturaDetParte_DAL.GetById. Overridable for NHibernate proxies.
    ''' </summary>
    Public Class PFacturaDetParte

#Region "Methods"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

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

        Private _Folio As Decimal
        Public Overridable Property Folio() As Decimal
            Get
                Return _Folio
            End Get
            Set(ByVal Value As Decimal)
                _Folio = Value
            End Set
        End Property

        Private _Renglon As Integer
        Public Overridable Property Renglon() As Integer
            Get
                Return _Renglon
            End Get
            Set(ByVal Value As Integer)
                _Renglon = Value
            End Set
        End Property

        ''' <summary>
        ''' CotieneDetalles joins parts to lines on Serie together with folio, company and line.
        ''' </summary>
        Private _Serie As String
        Public Overridable Property Serie() As String
            Get
                Return _Serie
            End Get
            Set(ByVal Value As String)
                _Serie = Value
            End Set
        End Property

        ''' <summary>
        ''' Last component of the key. GetByRenglon sorts on it as a string, so "10" comes before
        ''' "2".
        ''' </summary>
        Private _ParteId As String
        Public Overridable Property ParteId() As String
            Get
                Return _ParteId
            End Get
            Set(ByVal Value As String)
                _ParteId = Value
            End Set
        End Property

        Private _Cantidad As Double
        Public Overridable Property Cantidad() As Double
            Get
                Return _Cantidad
            End Get
            Set(ByVal Value As Double)
                _Cantidad = Value
            End Set
        End Property

        ''' <summary>
        ''' Unit id as a string, not checked here.
        ''' </summary>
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
