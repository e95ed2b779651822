Namespace BOs


''' <summary>
''' Branch record for a company, identified by EmpresaID plus SucursalID. It carries address and
''' contact text, a status byte, the IVAZonaFrontera flag, a CertID and three Serie strings. Only
''' the two ids take part in equality and hashing.
''' </summary>
Public Class Sucursal

#Region " Fields "

#Region " Private fields "

    Private pnEmpresaID As Integer
    Private pnSucursalID As Integer
    Private pcNombre As String
    Private pcCalle As String
    Private pcNoExterior As String
    Private pcNoInterior As String
    Private pcColonia As String
    Private pcLocalidad As String
    Private pcReferencias As String
    Private pcMunicipio As String
    Private pcEstado As String
    Private pcCP As String
    Private pcPais As String
    Private pcTel1 As String
    Private pcTel2 As String
    Private pcTelFax As String
    Private pcEmail As String
    Private pcContacto As String
    ''' <summary>
    ''' Status is a raw Byte that starts at 0, and this class attaches no meaning to its values.
    ''' </summary>
    Private pnStatus As Byte
    Private pfIVAZonaFrontera As Boolean
    ''' <summary>
    ''' CertID is a plain integer that starts at 0, and nothing here loads or validates what it
    ''' refers to.
    ''' </summary>
    Private pnCertID As Integer
    Private pcSerieFactura As String
    Private pcSerieNotaCredito As String
    Private pcSerieNotaDebito As String

#End Region 'Private fields

#End Region 'Fields

#Region " Constructor ------------------------------------"

    ''' <summary>
    ''' All strings start empty, numbers start at 0 and IVAZonaFrontera starts False, so a new
    ''' instance has no Nothing members.
    ''' </summary>
    Public Sub New()

        pnEmpresaID = 0
        pnSucursalID = 0
        pcNombre = ""
        pcCalle = ""
        pcNoExterior = ""
        pcNoInterior = ""
        pcColonia = ""
        pcLocalidad = ""
        pcReferencias = ""
        pcMunicipio = ""
        pcEstado = ""
        pcCP = ""
        pcPais = ""
        pcTel1 = ""
        pcTel2 = ""
        pcTelFax = ""
        pcEmail = ""
        pcContacto = ""
        pnStatus = 0
        pfIVAZonaFrontera = False
        pnCertID = 0
        pcSerieFactura = ""
        pcSerieNotaCredito = ""
        pcSerieNotaDebito = ""

    End Sub


#End Region '"Constructor"

#Region " Properties "

    Public Overridable Property EmpresaID() As Integer
        Get
            Return pnEmpresaID
        End Get
        Set(ByVal Value As Integer)
            pnEmpresaID = Value
        End Set
    End Property

    Public Overridable Property SucursalID() As Integer
        Get
            Return pnSucursalID
        End Get
        Set(ByVal Value As Integer)
            pnSucursalID = Value
        End Set
    End Property

    Public Overridable Property Nombre() As String
        Get
            Return pcNombre
        End Get
        Set(ByVal Value As String)
            pcNombre = Value
        End Set
    End Property

    Public Overridable Property Calle() As String
        Get
            Return pcCalle
        End Get
        Set(ByVal Value As String)
            pcCalle = Value
        End Set
    End Property

    Public Overridable Property NoExterior() As String
        Get
            Return pcNoExterior
        End Get
        Set(ByVal Value As String)
            pcNoExterior = Value
        End Set
    End Property

    Public Overridable Property NoInterior() As String
        Get
            Return pcNoInterior
        End Get
        Set(ByVal Value As String)
            pcNoInterior = Value
        End Set
    End Property

    ''' <summary>
    ''' CP is stored as given, with no formatting or length check.
    ''' </summary>
    Public Overridable Property CP() As String
        Get
            Return pcCP
        End Get
        Set(ByVal Value As String)
            pcCP = Value
        End Set
    End Property

    Public Overridable Property Colonia() As String
        Get
            Return pcColonia
        End Get
        Set(ByVal Value As String)
            pcColonia = Value
        End Set
    End Property

    Public Overridable Property Localidad() As String
        Get
            Return pcLocalidad
        End Get
        Set(ByVal Value As String)
            pcLocalidad = Value
        End Set
    End Property

    Public Overridable Property Referencias() As String
        Get
            Return pcReferencias
        End Get
        Set(ByVal Value As String)
            pcReferencias = Value
        End Set
    End Property

    Public Overridable Property Municipio() As String
        Get
            Return pcMunicipio
        End Get
        Set(ByVal Value As String)
            pcMunicipio = Value
        End Set
    End Property

    Public Overridable Property Estado() As String
        Get
            Return pcEstado
        End Get
        Set(ByVal Value As String)
            pcEstado = Value
        End Set
    End Property

    Public Overridable Property Pais() As String
        Get
            Return pcPais
        End Get
        Set(ByVal Value As String)
            pcPais = Value
        End Set
    End Property

    ''' <summary>
    ''' Telefono1 and Telefono2 map straight onto pcTel1 and pcTel2.
    ''' </summary>
    Public Overridable Property Telefono1() As String
        Get
            Return pcTel1
        End Get
        Set(ByVal Value As String)
            pcTel1 = Value
        End Set
    End Property

    Public Overridable Property Telefono2() As String
        Get
            Return pcTel2
        End Get
        Set(ByVal Value As String)
            pcTel2 = Value
        End Set
    End Property

    Public Overridable Property Email() As String
        Get
            Return pcEmail
        End Get
        Set(ByVal Value As String)
            pcEmail = Value
        End Set
    End Property

    Public Overridable Property Contacto() As String
        Get
            Return pcContacto
        End Get
        Set(ByVal Value As String)
            pcContacto = Value
        End Set
    End Property

    Public Overridable Property Status() As Byte
        Get
            Return pnStatus
        End Get
        Set(ByVal Value As Byte)
            pnStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' This Boolean starts False, and the class does no calculation with it.
    ''' </summary>
    Public Overridable Property IVAZonaFrontera() As Boolean
        Get
            Return pfIVAZonaFrontera
        End Get
        Set(ByVal Value As Boolean)
            pfIVAZonaFrontera = Value
        End Set
    End Property

    Public Overridable Property CertID() As Integer
        Get
            Return pnCertID
        End Get
        Set(ByVal Value As Integer)
            pnCertID = Value
        End Set
    End Property

    ''' <summary>
    ''' The three series strings are stored exactly as given. They do not get the upper-casing that
    ''' Producto and Addenda apply to their keys, so case differences survive here.
    ''' </summary>
    Public Overridable Property SerieFactura() As String
        Get
            Return pcSerieFactura
        End Get
        Set(ByVal Value As String)
            pcSerieFactura = Value
        End Set
    End Property

    Public Overridable Property SerieNotaCredito() As String
        Get
            Return pcSerieNotaCredito
        End Get
        Set(ByVal Value As String)
            pcSerieNotaCredito = Value
        End Set
    End Property

    Public Overridable Property SerieNotaDebito() As String
        Get
            Return pcSerieNotaDebito
        End Get
        Set(ByVal Value As String)
            pcSerieNotaDebito = Value
        End Set
    End Property

#End Region 'Properties

#Region " Overrides "

    'Returns a value that indicates whether the values of two Sucursal objects are equal.
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        ' A shared reference returns True immediately.
        If Me Is obj Then Return True

        ' A Nothing argument, or an object of any other exact runtime type, gives False.
        If (obj Is Nothing) OrElse (Not obj.GetType() Is Me.GetType()) Then Return False

        Dim t As Sucursal = DirectCast(obj, Sucursal)
        ' Only the two integer ids are compared, so differing address, status or series values do
        ' not make two branches unequal.
        Return (Not t Is Nothing) And ((Me.EmpresaID = t.EmpresaID) And (Me.SucursalID = t.SucursalID))

    End Function

    Public Overloads Overrides Function GetHashCode() As Integer

        ' This line reads SucursalID through the Overridable property, and Equals also reads both
        ' ids through properties, so a subclass override changes both the same way. For example,
        ' EmpresaID 1 and SucursalID 3 give "Sucursal|1|3".
        Dim cKey As String = "Sucursal|" & pnEmpresaID & "|" & SucursalID
        Dim nHashCode As Integer = cKey.GetHashCode()

        Return nHashCode

    End Function

#End Region 'Overrides

End Class
End Namespace
