Namespace BOs


''' <summary>
''' User record keyed by EmpresaID plus UserID. It can also build a salted SHA-1 password hash from
''' the company id and the user name.
''' </summary>
Public Class Usuario

#Region " Fields "

#Region " Private fields "

    Private pnUserID As Integer
    Private pnEmpresaID As Integer
    Private pnSucursalID As Integer
    Private pcUserName As String
    ''' <summary>
    ''' Holds whatever was last assigned. The Password setter stores the value untouched, while
    ''' SetPassword stores the Base64 hash computed by GeneraHash.
    ''' </summary>
    Private pcPassword As String
    Private pcNombre As String
    Private pcApellidos As String
    Private pcEmail As String
    Private pnRoleID As Integer
    Private pnActivo As Byte

#End Region 'Private fields

#End Region 'Fields

#Region " Constructor ------------------------------------"

    Public Sub New()

        pnUserID = 0
        pnEmpresaID = 0
        pnSucursalID = 0
        pcUserName = ""
        pcPassword = ""
        pcNombre = ""
        pcApellidos = ""
        pcEmail = ""
        pnRoleID = 0
        ' Activo starts at 0 on a new instance.
        pnActivo = 0

    End Sub


#End Region '"Constructor"

#Region " Properties "

    Public Overridable Property UserID() As Integer
        Get
            Return pnUserID
        End Get
        Set(ByVal Value As Integer)
            pnUserID = Value
        End Set
    End Property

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

    Public Overridable Property UserName() As String
        Get
            Return pcUserName
        End Get
        Set(ByVal Value As String)
            pcUserName = Value
        End Set
    End Property

    Public Overridable Property Password() As String
        Get
            Return pcPassword
        End Get
        Set(ByVal Value As String)
            pcPassword = Value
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

    Public Overridable Property Apellidos() As String
        Get
            Return pcApellidos
        End Get
        Set(ByVal Value As String)
            pcApellidos = Value
        End Set
    End Property

    Public Overridable Property eMail() As String
        Get
            Return pcEmail
        End Get
        Set(ByVal Value As String)
            pcEmail = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins Nombre and Apellidos with one space. For example, "B" and "A" give "B A", and two
    ''' empty fields give " ".
    ''' </summary>
    Public Overridable ReadOnly Property NombreCompleto() As String
        Get
            Return pcNombre & " " & pcApellidos
        End Get
    End Property

    Public Overridable ReadOnly Property UserNameNombreCompleto() As String
        Get
            ' Puts the user name and " - " in front of the full name. For example, "u1", "B" and
            ' "A" give "u1 - B A".
            Return pcUserName & " - " & pcNombre & " " & pcApellidos
        End Get
    End Property

    Public Overridable Property Activo() As Byte
        Get
            Return pnActivo
        End Get
        Set(ByVal Value As Byte)
            pnActivo = Value
        End Set
    End Property

    Public Overridable Property RoleID() As Integer
        Get
            Return pnRoleID
        End Get
        Set(ByVal Value As Integer)
            pnRoleID = Value
        End Set
    End Property

#End Region 'Properties

#Region " Password "

    ''' <summary>
    ''' The hash uses the current EmpresaID and UserName, so both must be set before this call.
    ''' Changing either one afterwards leaves a stored hash that no longer matches one computed from
    ''' the new values.
    ''' </summary>
    Public Overridable Sub SetPassword(ByVal tcPassword As String)
        pcPassword = GeneraHash(pnEmpresaID, pcUserName, tcPassword)
    End Sub

    ''' <summary>
    ''' The salt and the trimmed password are encoded as UTF-16 bytes and hashed with SHA-1 into 20
    ''' bytes. The result is returned as a 28-character Base64 string. Leading and trailing spaces
    ''' in the password therefore do not change the result.
    ''' </summary>
    Private Function GeneraHash(ByVal tnEmpresaID As Integer, ByVal tcUserName As String, ByVal tcPassword As String) As String
        Dim laHash As Byte()
        Dim lcSaltedPassword As String
        Dim lcSalt As String = GetSalt(tnEmpresaID, tcUserName)
        lcSaltedPassword = lcSalt & Trim(tcPassword)
        Dim laBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(lcSaltedPassword)
        Dim loSha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
        laHash = loSha1.ComputeHash(laBytes)
        Return Convert.ToBase64String(laHash)
    End Function

    Private Function GetSalt(ByVal tnEmpresaID As Integer, ByVal tcUsername As String) As String
        ' This is the decimal text of the upper-cased user name's hash code, and it may begin with
        ' a minus sign.
        Dim lcUserHash As String = tcUsername.ToUpper().GetHashCode().ToString()
        Dim lnHash As Integer = (tnEmpresaID.ToString() & tcUsername.ToUpper()).GetHashCode()
        ' The salt joins four parts: the user-name hash text, the hash of EmpresaID joined with
        ' the upper-cased name, the lower-cased name, and EmpresaID. Every part folds case, so
        ' "abc" and "ABC" in the same company get the same salt. A Nothing user name throws at
        ' ToUpper.
        Return lcUserHash & lnHash.ToString() & tcUsername.ToLower() & tnEmpresaID.ToString()
    End Function

#End Region 'Password

#Region " Overrides "

    'Returns a value that indicates whether the values of two Usuario objects are equal.
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        If Me Is obj Then Return True

        If (obj Is Nothing) OrElse (Not obj.GetType() Is Me.GetType()) Then Return False

        Dim t As Usuario = DirectCast(obj, Usuario)
        ' Equality depends only on EmpresaID and UserID. User name, password and status are
        ' ignored.
        Return (Not t Is Nothing) And ((Me.EmpresaID = t.EmpresaID) And (Me.UserID = t.UserID))

    End Function

    Public Overloads Overrides Function GetHashCode() As Integer

        ' Uses the same fields as Equals. For example, EmpresaID 1 and UserID 7 give
        ' "Usuario|1|7".
        Dim cKey As String = "Usuario|" & pnEmpresaID & "|" & pnUserID
        Dim nHashCode As Integer = cKey.GetHashCode()

        Return nHashCode

    End Function

#End Region 'Overrides

End Class
End Namespace
