' Reads and deletes Factura_Addenda rows. Each row belongs to an invoice identified by EmpresaID,
' Serie and Folio and is told apart from the invoice's other rows by CampoID. Lists come back
' sorted by Orden. The delete methods run native SQL on the factura_addenda table instead of
' loading entities.
Imports GarveTix.BOs
Imports NHibernate
Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class Factura_Addenda_DAL
    Inherits DAL_Generic

    ''' <summary>
    ''' All four keys are needed to single out one row. UniqueResult throws on duplicates and
    ''' returns Nothing when no row matches.
    ''' </summary>
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal, ByVal tnCampoID As Integer) As Factura_Addenda
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Return session.CreateQuery("from Factura_Addenda Where EmpresaID=? and Serie=? and Folio=? and CampoID=?").
            SetInt32(0, tnEmpresaID).
            SetString(1, tcSerie).
            SetDecimal(2, tnFolio).
            SetInt32(3, tnCampoID).UniqueResult
    End Function
    ''' <summary>
    ''' Sorted by Folio and then Orden, without Serie. Rows from different series that share a Folio
    ''' number are therefore interleaved.
    ''' </summary>
    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Factura_Addenda)

        Dim session As ISession = NHSessionManager.Instance.GetSession

        Return session.CreateQuery("from Factura_Addenda where EmpresaID=? Order By Folio,Orden").
            SetInt32(0, tnEmpresaID).
            List(Of Factura_Addenda)()

    End Function
    ''' <summary>
    ''' Returns one invoice's rows in Orden sequence; the list is empty when the invoice has none.
    ''' </summary>
    Public Function GetByFacturaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As List(Of Factura_Addenda)

        Dim session As ISession = NHSessionManager.Instance.GetSession

        Return session.CreateQuery("from Factura_Addenda where EmpresaID=? and Serie=? and Folio=? Order By Orden").
            SetInt32(0, tnEmpresaID).
            SetString(1, tcSerie).
            SetDecimal(2, tnFolio).
            List(Of Factura_Addenda)()

    End Function
    ''' <summary>
    ''' Native SQL does not go through the session's entity tracking, so Factura_Addenda objects the
    ''' session already holds are not changed by it. It returns True whether or not any row matched.
    ''' </summary>
    Public Function DeleteByFacturaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Boolean
        Dim session As ISession = NHSessionManager.Instance.GetSession

        ' ExecuteUpdate sends the statement; its row count is discarded.
        session.CreateSQLQuery("delete from factura_addenda where EmpresaID=? and Serie=? and Folio=?").
            SetInt32(0, tnEmpresaID).
            SetString(1, tcSerie).
            SetDecimal(2, tnFolio).
            ExecuteUpdate()

        Return True
    End Function
    ''' <summary>
    ''' Deletes every addenda row of the company across all series and folios, and also returns True
    ''' regardless of the row count.
    ''' </summary>
    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim session As ISession = NHSessionManager.Instance.GetSession

        session.CreateSQLQuery("delete from factura_addenda where EmpresaID=?").
            SetInt32(0, tnEmpresaID).
            ExecuteUpdate()

        Return True
    End Function

End Class
End Namespace
