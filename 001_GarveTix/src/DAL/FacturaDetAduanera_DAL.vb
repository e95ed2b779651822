' Reads and deletes customs entries attached to invoice detail lines. Lookups run HQL on
' FacturaDetAduanera, either by the detail ID pair or by company, series, folio and Renglon.
' Deletes run raw SQL on facturadetaduanera through the session from the shared NHSessionManager.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate

Namespace DAL
Public Class FacturaDetAduanera_DAL
    Inherits DAL_Generic
    Public Function GetById(ByVal tnFacturaDetID As Integer, ByVal tnFacturaDetAduaneraId As Integer) As FacturaDetAduanera
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        Return oSession.CreateQuery("from FacturaDetAduanera Where FacturaDetID=?  and FacturaDetAduaneraID=?").SetInt32(0, tnFacturaDetID).SetInt32(1, tnFacturaDetAduaneraId).UniqueResult
    End Function
    Public Function GetByFacturaDet(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer) As List(Of FacturaDetAduanera)
        Dim coll As List(Of FacturaDetAduanera)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Entries of one detail line come back ordered by Pedimento. A line without customs data
        ' gives an empty list.
        coll = oSession.CreateQuery("from FacturaDetAduanera Where EmpresaID=? and Serie=? and Folio=? and Renglon=? Order By Pedimento").
            SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).SetInt32(3, tnRenglon).List(Of FacturaDetAduanera)()
        Return coll
    End Function
    ''' <summary>
    ''' It takes no line or entry ID, so it clears the customs entries of every line of the invoice
    ''' at once. It returns True whatever the row count.
    ''' </summary>
    Public Function DeleteByID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        oSession.CreateSQLQuery("Delete from facturadetaduanera Where EmpresaID=? and Serie=? and Folio=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).ExecuteUpdate()
        Return True
    End Function
    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        oSession.CreateSQLQuery("delete from facturadetaduanera where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()
        Return True
    End Function
End Class
End Namespace
