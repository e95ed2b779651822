Namespace BOs


''' <summary>
''' Holds one addenda record for a company. Its identity is the pair EmpresaID plus AddendaID, and
''' both Equals and GetHashCode use exactly that pair, so two instances with the same pair count as
''' one in dictionaries and hash sets.
''' </summary>
Public Class Addenda

#Region " Fields "

#Region " Private fields "

    Private pnEmpresaID As Integer, pcAddendaID As String, pcNombre As String
    Private pnCertID As Integer

#End Region 'Private fields

#End Region 'Fields

#Region " Constructor ------------------------------------"

    ''' <summary>
    ''' Each field starts at zero or the empty string, so a new instance never holds Nothing in
    ''' AddendaID when Equals compares it.
    ''' </summary>
    Public Sub New()

        pnEmpresaID = 0
        pcAddendaID = ""
        pcNombre = ""
        pnCertID = 0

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

    Public Overridable Property AddendaID() As String
        Get
            Return pcAddendaID
        End Get
        Set(ByVal Value As String)
            ' The key is stored upper-cased, so assigning "ab1" or "AB1" gives the same AddendaID
            ' and equal objects. Assigning Nothing throws from ToUpper.
            pcAddendaID = Value.ToUpper()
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

    Public Overridable Property CertID() As Integer
        Get
            Return pnCertID
        End Get
        Set(ByVal Value As Integer)
            pnCertID = Value
        End Set
    End Property

#End Region 'Properties

#Region " Non-database properties "

#End Region 'Non-database properties

#Region " Overrides "

    Public Overloads Overrides Function GetHashCode() As Integer

        ' The key is built from the same two fields that Equals compares, so equal objects hash
        ' alike. For example, EmpresaID 3 and AddendaID "AB1" give "Addenda|3|AB1".
        Dim cKey As String = "Addenda|" & pnEmpresaID & "|" & pcAddendaID
        Dim nHashCode As Integer = cKey.GetHashCode()

        Return nHashCode

    End Function

    'Returns a value that indicates whether the values of two Addenda objects are equal.
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        If Me Is obj Then Return True

        ' The exact runtime type is required, so a derived instance never equals a plain Addenda,
        ' even with the same key.
        If (obj Is Nothing) OrElse (Not obj.GetType() Is Me.GetType()) Then Return False

        Dim t As Addenda = DirectCast(obj, Addenda)
        If t Is Nothing Then Return False
        If (Me.EmpresaID = t.EmpresaID) And (Me.AddendaID = t.AddendaID) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region 'Overrides

End Class
End Namespace
