Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion

Namespace DAL
''' <summary>
''' Data access for Sucursal rows. SucursalID 0 is treated as a separate row that the list and count
''' methods can leave out. Parameters are positional and zero-based.
''' </summary>
Public Class Sucursal_DAL
    Inherits DAL_Generic

    Public Overloads Function GetById(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Sucursal
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Returns Nothing when the pair of ids matches no row.
        Return session.CreateQuery("from Sucursal where EmpresaID=? and SucursalID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).UniqueResult()
    End Function

    ''' <summary>
    ''' Returns branches of every empresa, sorted by Nombre, as an untyped Object.
    ''' </summary>
    Public Function GetAllSucursales()
        Dim lo_suc As List(Of Sucursal)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lo_suc = session.CreateQuery("from Sucursal Order By Nombre").List(Of Sucursal)()
        Return lo_suc
    End Function

    Public Overloads Function GetByEmpresa(ByVal tnEmpresaID As Integer, Optional ByVal tfIncludeEmpresaMatriz As Boolean = False) As List(Of Sucursal)
        Dim lo_suc As List(Of Sucursal)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)

        ' When the flag is set, every row of the empresa is returned. Otherwise only rows with
        ' SucursalID greater than 0 are returned, which leaves out the row with id 0.
        If tfIncludeEmpresaMatriz Then
            lo_suc = session.CreateQuery("from Sucursal where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of Sucursal)()
        Else
            lo_suc = session.CreateQuery("from Sucursal where EmpresaID=? and SucursalID>0 Order By Nombre").SetInt32(0, tnEmpresaID).List(Of Sucursal)()
        End If

        Return lo_suc
    End Function

    Public Function GetCountSucursalesByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' The count leaves out SucursalID 0, so an empresa that has only that row reports 0.
        ln_count = session.CreateQuery("Select Count(suc.SucursalID) from Sucursal as suc Where suc.EmpresaID=? and suc.SucursalID<>0").SetInt32(0, tnEmpresaID).UniqueResult()
        Return ln_count
    End Function

    ''' <summary>
    ''' Not filtered by empresa.
    ''' </summary>
    Public Function GetAllOrdered() As IList(Of Sucursal)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("from Sucursal order by Nombre").List(Of Sucursal)()
    End Function

    Public Function GetAllLikeNombre(ByVal tcNombre As String) As IList(Of Sucursal)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Matches the name as a substring across every empresa.
        Return session.CreateQuery("from Sucursal where Nombre like ? order by Nombre").SetString(0, "%" & tcNombre & "%").List(Of Sucursal)()
    End Function

    Public Overloads Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' When the empresa has no branches, the null Max converts to 0. When only the row with id
        ' 0 exists, the result is also 0.
        Return session.CreateQuery("Select Max(s.SucursalID) from Sucursal s Where s.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
    End Function

    Public Function GetCalculoZonaFrontera(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Boolean
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Dim llFrontera As Boolean

        ' When no branch matches, UniqueResult returns Nothing, which converts to False.
        llFrontera = session.CreateQuery("Select s.IVAZonaFrontera from Sucursal s where s.EmpresaID=? and  s.SucursalID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).UniqueResult()
        Return llFrontera
    End Function

End Class
End Namespace
