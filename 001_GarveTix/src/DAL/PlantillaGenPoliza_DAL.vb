' HQL queries over PlantillaGenPoliza records, keyed by company and PlantillaGenPolizaID. The
' methods fetch one record, list records for every company or for one, search by partial name, and
' return a count or the highest id per company. Each method takes its session from
' NHSessionManager and runs one query.
Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class PlantillaGenPoliza_DAL
    Inherits DAL_Generic

#Region "Consultas"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As PlantillaGenPoliza
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Nothing is returned when no record matches, and UniqueResult throws on more than one
        ' match.
        Return session.CreateQuery("from PlantillaGenPoliza Where EmpresaID=? and PlantillaGenPolizaID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult()
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object holding records from every company, sorted by Nombre.
    ''' </summary>
    Public Function GetAllPlantillaGenPolizas()
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of PlantillaGenPoliza)

        categoria = sesion.CreateQuery("from PlantillaGenPoliza Order By Nombre").List(Of PlantillaGenPoliza)()

        Return categoria
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of PlantillaGenPoliza)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of PlantillaGenPoliza)

        categoria = sesion.CreateQuery("from PlantillaGenPoliza where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of PlantillaGenPoliza)()

        Return categoria
    End Function

    Public Function GetCountPlantillaGenPolizasByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim nRetVal As Integer

        ' Counts the company's records. The 64-bit HQL count is narrowed to Integer.
        nRetVal = sesion.CreateQuery("Select Count(pro.PlantillaGenPolizaID) from PlantillaGenPoliza as pro Where pro.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()

        Return nRetVal
    End Function

    Public Function GetByDescriptionPartial(ByVal tnEmpresaID As Integer, ByVal tcBuscar As String) As List(Of PlantillaGenPoliza)
        Dim session = NHSessionManager.Instance.GetSession(False)
        ' Declared as the non-generic IList, so the generic list is converted back to List(Of
        ' PlantillaGenPoliza) on return.
        Dim categoria As IList

        ' Wraps the term in % wildcards so it matches anywhere in Nombre. For example, "caja"
        ' becomes "%caja%" and matches "Caja chica" wherever the database collation ignores case.
        tcBuscar = "%" & tcBuscar & "%"
        categoria = session.CreateQuery("from PlantillaGenPoliza pro Where pro.EmpresaID=? and pro.Nombre like ?").SetInt32(0, tnEmpresaID).SetString(1, tcBuscar).List(Of PlantillaGenPoliza)()

        Return categoria
    End Function

    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' With no records, Max is null and converts to 0 for the Integer return.
        Return session.CreateQuery("Select Max(p.PlantillaGenPolizaID) from PlantillaGenPoliza p Where p.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
    End Function

#End Region

End Class
End Namespace
