Namespace BOs


''' <summary>
''' Supplier record for a company, keyed by EmpresaID plus ProvID. Equals and GetHashCode use only
''' those two integers, so any difference in name, address or phones leaves two instances equal.
''' </summary>
Public Class Proveedor

#Region " Fields "

#Region " Private fields "

    Private pnEmpresaID As Integer
    Private pnProvID As Integer
    Private pcNombre As String
    Private pcApellido As String
    Private pcNombreCompleto As String
    Private pcCalle As String
    Private pcNoExterior As String
    Private pcNoInterior As String
    Private pcColonia As String
    Private pcLocalidad As String
    Private pcReferencias As String
    Private pcMunicipio As String
    Private pcEstado As String
    Private pcPais As String
    Private pcCP As String
    Private pcRFC As String
    Private pcTelCel As String
    Private pcTelCasa As String
    Private pcTelTrabajo As String
    Private pcTelNextel As String
    Private pcEMail As String
    ''' <summary>
    ''' This flag is read by NombreCompleto. A value of 0 selects the surname-then-name form, and
    ''' any other value returns Nombre alone.
    ''' </summary>
    Private pnIsMoral As Byte

#End Region 'Private fields

#End Region 'Fields

#Region " Constructor ------------------------------------"

    ''' <summary>
    ''' All text fields start as empty strings and IsMoral starts at 0. A fresh instance therefore
    ''' reports NombreCompleto as " ", a single space.
    ''' </summary>
    Public Sub New()

        pnEmpresaID = 0
        pnProvID = 0
        pcNombre = ""
        pcApellido = ""
        pcNombreCompleto = ""
        pcCalle = ""
        pcNoExterior = ""
        pcNoInterior = ""
        pcColonia = ""
        pcLocalidad = ""
        pcReferencias = ""
        pcMunicipio = ""
        pcEstado = ""
        pcPais = ""
        pcCP = ""
        pcRFC = ""
        pcTelCel = ""
        pcTelCasa = ""
        pcTelTrabajo = ""
        pcTelNextel = ""
        pcEMail = ""
        pnIsMoral = 0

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

    Public Overridable Property ProvID() As Integer
        Get
            Return pnProvID
        End Get
        Set(ByVal Value As Integer)
            pnProvID = Value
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

    Public Overridable Property Apellido() As String
        Get
            Return pcApellido
        End Get
        Set(ByVal Value As String)
            pcApellido = Value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read rather than stored. With Nombre "B", Apellido "A" and IsMoral 0 the
    ''' result is "A B". With IsMoral 1 the result is just "B".
    ''' </summary>
    Public Overridable ReadOnly Property NombreCompleto() As String
        Get
            ' Only exactly 0 takes this branch, so 1, 2 or 255 all give the Nombre-only form.
            If pnIsMoral = 0 Then
                Return pcApellido & " " & pcNombre
            End If
            Return pcNombre
        End Get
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

    Public Overridable Property CP() As String
        Get
            Return pcCP
        End Get
        Set(ByVal Value As String)
            pcCP = Value
        End Set
    End Property

    Public Overridable Property RFC() As String
        Get
            Return pcRFC
        End Get
        Set(ByVal Value As String)
            pcRFC = Value
        End Set
    End Property

    ''' <summary>
    ''' Tel1 reads and writes the pcTelCasa field.
    ''' </summary>
    Public Overridable Property Tel1() As String
        Get
            Return pcTelCasa
        End Get
        Set(ByVal Value As String)
            pcTelCasa = Value
        End Set
    End Property

    ''' <summary>
    ''' Tel2 is backed by the pcTelTrabajo field.
    ''' </summary>
    Public Overridable Property Tel2() As String
        Get
            Return pcTelTrabajo
        End Get
        Set(ByVal Value As String)
            pcTelTrabajo = Value
        End Set
    End Property

    Public Overridable Property eMail() As String
        Get
            Return pcEMail
        End Get
        Set(ByVal Value As String)
            pcEMail = Value
        End Set
    End Property

    Public Overridable Property IsMoral() As Byte
        Get
            Return pnIsMoral
        End Get
        Set(ByVal Value As Byte)
            pnIsMoral = Value
        End Set
    End Property

#End Region 'Properties

#Region " Overrides "

    'Returns a value that indicates whether the values of two Proveedor objects are equal.
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        ' A shared reference returns True immediately.
        If Me Is obj Then Return True

        ' A Nothing argument or any other runtime type, including a subclass, makes the result
        ' False.
        If (obj Is Nothing) OrElse (Not obj.GetType() Is Me.GetType()) Then Return False

        Dim t As Proveedor = DirectCast(obj, Proveedor)
        ' The two integer ids are compared exactly. The non-short-circuit And is harmless because
        ' t is non-Nothing after the type check.
        Return (Not t Is Nothing) And ((Me.EmpresaID = t.EmpresaID) And (Me.ProvID = t.ProvID))

    End Function

    Public Overloads Overrides Function GetHashCode() As Integer

        ' For example, EmpresaID 1 and ProvID 40 give "Proveedor|1|40". The "|" separator keeps
        ' this key distinct from EmpresaID 14 with ProvID 0.
        Dim cKey As String = "Proveedor|" & pnEmpresaID & "|" & pnProvID
        Dim nHashCode As Integer = cKey.GetHashCode()

        Return nHashCode

    End Function

#End Region 'Overrides

End Class
End Namespace
