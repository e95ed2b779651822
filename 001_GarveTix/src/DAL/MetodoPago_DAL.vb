' HQL queries over MetodoPago records, keyed by company and method id. The methods fetch one
' record, list records by company or for all companies, and return the highest id or the count for
' a company. Each method takes its session from NHSessionManager and runs a single query.
Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class MetodoPago_DAL
    Inherits DAL_Generic

#Region "Consultas"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As MetodoPago
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' UniqueResult returns Nothing when no row matches and throws when more than one row does.
        Return session.CreateQuery("from MetodoPago Where EmpresaID=? and MetodoID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult()
    End Function

    ''' <summary>
    ''' Has no As clause, so the result is returned as Object. The list covers every company, sorted
    ''' by Nombre.
    ''' </summary>
    Public Function GetAllMetodos()
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of MetodoPago)

        categoria = sesion.CreateQuery("from MetodoPago Order By Nombre").List(Of MetodoPago)()

        Return categoria
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of MetodoPago)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of MetodoPago)

        categoria = sesion.CreateQuery("from MetodoPago where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of MetodoPago)()

        Return categoria
    End Function

    ''' <summary>
    ''' Max over no rows gives Nothing, which converts to 0 for the Integer return. A company with
    ''' no methods therefore yields 0.
    ''' </summary>
    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim session = NHSessionManager.Instance.GetSession(False)

        Return session.CreateQuery("Select Max(m.MetodoID) from MetodoPago m Where m.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
    End Function

    Public Function GetCountMetodosPagoByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim nRetVal As Integer

        ' HQL count produces a 64-bit value that is implicitly narrowed to Integer here.
        nRetVal = sesion.CreateQuery("Select Count(met.MetodoID) from MetodoPago as met Where met.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()

        Return nRetVal
    End Function

#End Region

End Class
End Namespace
