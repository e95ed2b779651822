' Reads and deletes FacturaCL rows of an invoice, keyed by company, series and folio, with CampoID
' picking one row within the invoice. Each method takes its session from the shared
' NHSessionManager singleton. Lookups run HQL on the mapped entity, while deletes run raw SQL on
' factura_cl without loading any entity.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate

Namespace DAL
Public Class FacturaCL_DAL
    Inherits DAL_Generic
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal, ByVal tnCampoID As Integer) As FacturaCL
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' The ? placeholders are bound by zero-based position in the order they appear.
        ' UniqueResult returns Nothing when no row matches and throws when more than one does.
        Return oSession.CreateQuery("from FacturaCL Where EmpresaID=? and Serie=? and Folio=? and CampoID=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).SetInt32(3, tnCampoID).UniqueResult
    End Function
    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of FacturaCL)
        Dim coll As List(Of FacturaCL)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        coll = oSession.CreateQuery("from FacturaCL where EmpresaID=? Order By Folio").SetInt32(0, tnEmpresaID).List(Of FacturaCL)()
        Return coll
    End Function
    Public Function GetByFacturaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As List(Of FacturaCL)
        Dim coll As List(Of FacturaCL)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Returns every row of one invoice ordered by CampoID. An invoice without rows yields an
        ' empty list.
        coll = oSession.CreateQuery("from FacturaCL where EmpresaID=? and Serie=? and Folio=? Order By CampoID").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).List(Of FacturaCL)()
        Return coll
    End Function
    Public Function DeleteByFacturaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Removes all rows of the invoice in one statement. True is returned whatever the affected
        ' row count, and database errors surface as exceptions.
        oSession.CreateSQLQuery("delete from factura_cl where EmpresaID=? and Serie=? and Folio=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).ExecuteUpdate()
        Return True
    End Function
    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        oSession.CreateSQLQuery("delete from factura_cl where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()
        Return True
    End Function
End Class
End Namespace
