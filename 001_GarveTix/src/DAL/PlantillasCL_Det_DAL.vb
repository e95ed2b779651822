Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion

Namespace DAL
''' <summary>
''' Data access for detail rows keyed by EmpresaID, PlantillaID and CampoID. Every query binds its
''' "?" marks by zero-based position, so each SetInt32 index must follow the order of the marks in
''' the query text.
''' </summary>
Public Class PlantillasCL_Det_DAL
    Inherits DAL_Generic

    ''' <summary>
    ''' Looks up one row by all three key parts. UniqueResult returns Nothing when no row matches,
    ''' and NHibernate throws if more than one row matches.
    ''' </summary>
    Public Overloads Function GetById(ByVal tnEmpresaID As Integer, ByVal tnPlantillaID As Integer, _
                                      ByVal tnCampoID As Integer) As PlantillasCL_Det
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("from PlantillasCL_Det Where EmpresaID=? and PlantillaID=? and CampoID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaID).SetInt32(2, tnCampoID).UniqueResult()
    End Function

    ''' <summary>
    ''' Rows come back ordered by CampoID, so a plantilla's fields appear in their numbered order.
    ''' An unknown plantilla yields an empty list.
    ''' </summary>
    Public Function GetByPlantillaId(ByVal tnEmpresaID As Integer, ByVal tnPlantillaID As Integer) As List(Of PlantillasCL_Det)
        Dim lo_det As List(Of PlantillasCL_Det)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lo_det = session.CreateQuery("from PlantillasCL_Det Where EmpresaID=? and PlantillaID=? order by CampoID").SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaID).List(Of PlantillasCL_Det)()
        Return lo_det
    End Function

    ''' <summary>
    ''' Max over no rows is null, and the implicit conversion to Integer turns that into 0. A
    ''' plantilla with no fields therefore reports 0.
    ''' </summary>
    Public Overloads Function GetLastID(ByVal tnEmpresaID As Integer, ByVal tnPlantillaID As Integer) As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("Select Max(p.CampoID) from PlantillasCL_Det p Where p.EmpresaID=? and p.PlantillaID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaID).UniqueResult()
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of PlantillasCL_Det)
        Dim lo_det As List(Of PlantillasCL_Det)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Ordering by PlantillaID and then CampoID keeps the rows of each plantilla together and
        ' in field order.
        lo_det = session.CreateQuery("from PlantillasCL_Det where EmpresaID=? Order By PlantillaID, CampoID").SetInt32(0, tnEmpresaID).List(Of PlantillasCL_Det)()
        Return lo_det
    End Function

    ''' <summary>
    ''' Runs raw SQL, so entities already loaded in the session are not changed by it. The method
    ''' returns True whenever the statement does not throw, whatever the number of rows deleted.
    ''' </summary>
    Public Function DeleteByPlantillaID(ByVal tnEmpresaID As Integer, ByVal tnPlantillaID As Integer) As Boolean
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        session.CreateSQLQuery("delete from plantillascl_det where EmpresaID=? and PlantillaID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaID).ExecuteUpdate()
        Return True
    End Function

    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Same raw SQL delete, but it spans every plantilla of the empresa.
        session.CreateSQLQuery("delete from plantillascl_det where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()
        Return True
    End Function

    ''' <summary>
    ''' Counts only the fields of one plantilla within the empresa, since both EmpresaID and
    ''' PlantillaID are filtered. The HQL count is a long that is narrowed to Integer here.
    ''' </summary>
    Public Function GetCountCamposByEmpresa(ByVal tnEmpresaID As Integer, ByVal tnPlantillaID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ln_count = session.CreateQuery("Select Count(p.CampoID) from PlantillasCL_Det as p Where p.EmpresaID=? and p.PlantillaID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaID).UniqueResult()
        Return ln_count
    End Function

End Class
End Namespace
