Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion

Namespace DAL
''' <summary>
''' Data access for Usuario rows, mostly scoped by EmpresaID. Parameters are positional and
''' zero-based.
''' </summary>
Public Class Usuario_DAL
    Inherits DAL_Generic

    Public Overloads Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As Usuario
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Returns Nothing when no user has this EmpresaID and UserID, and throws on more than one
        ' match.
        Return session.CreateQuery("from Usuario where EmpresaID=? and UserID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult()
    End Function

    ''' <summary>
    ''' With no declared return type, the ordered list reaches callers as Object.
    ''' </summary>
    Public Overloads Function GetByEmpresa(ByVal tnEmpresaID As Integer)
        Dim lo_user As List(Of Usuario)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lo_user = session.CreateQuery("from Usuario where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of Usuario)()
        Return lo_user
    End Function

    Public Function GetByUserName(ByVal tnEmpresaID As Integer, ByVal tcUserName As String) As Usuario
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' The generic UniqueResult returns a typed Usuario, or Nothing when the user name is not
        ' found in this empresa. The comparison is an exact match, not LIKE.
        Return session.CreateQuery("from Usuario where EmpresaID=? and UserName=?").SetInt32(0, tnEmpresaID).SetString(1, tcUserName).UniqueResult(Of Usuario)()
    End Function

    Public Function GetBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As List(Of Usuario)
        Dim lo_user As List(Of Usuario)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Filters by both EmpresaID and SucursalID and sorts by Nombre.
        lo_user = session.CreateQuery("from Usuario  Where EmpresaID=? and SucursalID=? Order By Nombre").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).List(Of Usuario)()
        Return lo_user
    End Function

    Public Function GetAllOrdered() As IList(Of Usuario)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Includes users of every empresa.
        Return session.CreateQuery("from Usuario order by Nombre").List(Of Usuario)()
    End Function

    Public Function GetAllLikeNombre(ByVal tcNombre As String) As IList(Of Usuario)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Matches the name as a substring across all empresas.
        Return session.CreateQuery("from Usuario where Nombre like ? order by Nombre").SetString(0, "%" & tcNombre & "%").List(Of Usuario)()
    End Function

    Public Overloads Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' When the empresa has no users, the null Max converts to 0.
        Return session.CreateQuery("Select Max(u.UserID) from Usuario u Where u.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
    End Function

    Public Function ExisteUserName(ByVal tnEmpresaID As Integer, ByVal tcUserName As String) As Boolean
        Dim li_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' A user name counts as taken only within the same empresa. The same name in another
        ' empresa does not make this True.
        li_count = session.CreateQuery("Select Count(us.UserID) from Usuario as us Where us.EmpresaID=? and  us.UserName=?").SetInt32(0, tnEmpresaID).SetString(1, tcUserName).UniqueResult()
        If li_count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function ExisteEmail(ByVal tcEmail As String) As Boolean
        Dim li_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Unlike ExisteUserName, there is no EmpresaID filter, so an e-mail used in any empresa
        ' returns True.
        li_count = session.CreateQuery("Select Count(us.UserID) from Usuario as us Where us.eMail=?").SetString(0, tcEmail).UniqueResult()
        If li_count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function GetCountUsersByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' The HQL count is a long and is narrowed to Integer.
        ln_count = session.CreateQuery("Select Count(us.UserID) from Usuario as us Where us.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return ln_count
    End Function

    Public Function GetCountUsersBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Counts only the users assigned to this branch of the empresa.
        ln_count = session.CreateQuery("Select Count(us.UserID) from Usuario as us Where us.EmpresaID=? and us.SucursalID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).UniqueResult()
        Return ln_count
    End Function
End Class
End Namespace
