' HQL queries over PFactura headers, scoped by company and optionally by branch or client. The
' methods fetch one header by its key or by name, list headers, and return the highest folio or a
' count. Each method takes its session from NHSessionManager and runs one query with positional
' parameters bound in marker order.
Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class PFactura_DAL
    Inherits DAL_Generic

#Region "Consultas"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal) As PFactura
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' The key is company, branch and folio. Nothing is returned when no header matches.
        Return session.CreateQuery("from PFactura Where EmpresaID=? and SucursalID=? and Folio=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).UniqueResult()
    End Function

    Public Function GetBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As List(Of PFactura)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of PFactura)

        ' This list is sorted by Nombre, unlike the company and client lists, which are sorted by
        ' Folio.
        categoria = sesion.CreateQuery("from PFactura where EmpresaID=? and SucursalID=? Order By Nombre").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).List(Of PFactura)()

        Return categoria
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of PFactura)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of PFactura)

        ' Covers every branch of the company, so folios from different branches appear together.
        categoria = sesion.CreateQuery("from PFactura where EmpresaID=? Order By Folio").SetInt32(0, tnEmpresaID).List(Of PFactura)()

        Return categoria
    End Function

    Public Function GetByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteId As Integer) As List(Of PFactura)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of PFactura)

        ' Client ids are compared within the company, so the same ClienteID under another company
        ' is not matched.
        categoria = sesion.CreateQuery("from PFactura where EmpresaID=? and ClienteID=? Order By Folio").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteId).List(Of PFactura)()

        Return categoria
    End Function

    Public Function GetByNombrePlantilla(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tcNombre As String) As PFactura
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Looks up by exact Nombre within the company and branch. Two headers with the same name
        ' there make UniqueResult throw.
        Return session.CreateQuery("from PFactura where EmpresaID=? and SucursalID=? and Nombre=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetString(2, tcNombre).UniqueResult()
    End Function

    Public Function GetLastFolio(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Decimal
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' With no headers for the company and branch, Max is null and converts to a Decimal 0, so
        ' an empty branch reports 0.
        Return session.CreateQuery("Select Max(fac.Folio) from PFactura fac Where fac.EmpresaID=? and fac.SucursalID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).UniqueResult()
    End Function

    Public Function GetCountPFacturasByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim nRetVal As Integer

        ' Counts headers across all branches of the company. The 64-bit count is narrowed to
        ' Integer.
        nRetVal = sesion.CreateQuery("Select Count(fac.Folio) from PFactura as fac Where fac.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()

        Return nRetVal
    End Function

    Public Function GetCountPFacturasBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Integer
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim nRetVal As Integer

        ' Same count, limited to a single branch.
        nRetVal = sesion.CreateQuery("Select Count(fac.Folio) from PFactura as fac Where fac.EmpresaID=? and fac.SucursalID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).UniqueResult()

        Return nRetVal
    End Function

    Public Function GetCountPFacturasByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteID As Integer) As Integer
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim nRetVal As Integer

        ' Same count, limited to one client within the company.
        nRetVal = sesion.CreateQuery("Select Count(fac.Folio) from PFactura as fac Where fac.EmpresaID=? and fac.ClienteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteID).UniqueResult()

        Return nRetVal
    End Function

#End Region

End Class
End Namespace
