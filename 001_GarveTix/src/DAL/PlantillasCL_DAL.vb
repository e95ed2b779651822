' Reads and deletes PlantillasCL templates, keyed by company and PlantillaID. Lookups and lists
' use HQL. Deletion and the highest-id query use native SQL against the plantillascl table. Each
' method takes its session from NHSessionManager.
Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class PlantillasCL_DAL
    Inherits DAL_Generic

#Region "Consultas"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnPlantillaID As Integer) As PlantillasCL
        Dim session = NHSessionManager.Instance.GetSession(False)

        Return session.CreateQuery("from PlantillasCL Where EmpresaID=? and PlantillaID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaID).UniqueResult()
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of PlantillasCL)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of PlantillasCL)

        ' Lists the company's templates sorted by Nombre, or an empty list when it has none.
        categoria = sesion.CreateQuery("from PlantillasCL where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of PlantillasCL)()

        Return categoria
    End Function

    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Removes every template of the company in one native statement. Database errors propagate
        ' as exceptions, so the True below is reached only on success.
        session.CreateSQLQuery("delete from plantillascl where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()

        Return True
    End Function

    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim session = NHSessionManager.Instance.GetSession(False)
        Dim nRetval As Object

        ' AddScalar types the aliased column "maximo" as Int32, since native SQL gives NHibernate
        ' no mapping for it. With no rows the maximum is null, so UniqueResult returns Nothing.
        nRetval = session.CreateSQLQuery("Select Max(p.PlantillaID) maximo from plantillascl p Where p.EmpresaID=?").AddScalar("maximo", NHibernate.NHibernateUtil.Int32).SetInt32(0, tnEmpresaID).UniqueResult()

        ' Turns the no-rows case into 0. For example, a company with templates 1 and 4 returns 4,
        ' and one with no templates returns 0.
        If nRetval Is Nothing Then
            Return 0
        End If

        Return nRetval
    End Function

#End Region

End Class
End Namespace
