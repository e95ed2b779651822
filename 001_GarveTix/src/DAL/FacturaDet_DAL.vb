' Data access for invoice detail lines: HQL lookups by invoice, product or line, existence and
' count checks, and raw-SQL deletes on facturadet. CotieneDetalles goes below the mapping to the
' session's ADO.NET connection to count child rows in two related tables. Most methods identify a
' line by company, series, folio and Renglon. GetById, GetByProducto and GetLastID use the numeric
' FacturaID key instead.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate

Namespace DAL
Public Class FacturaDet_DAL
    Inherits DAL_Generic
    Public Function GetById(ByVal tnFacturaID As Integer, ByVal tnProductoId As Integer, ByVal tnFacturaDetId As Integer) As FacturaDet
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' UniqueResult gives Nothing when nothing matches and throws if the three IDs match more
        ' than one row.
        Return oSession.CreateQuery("from FacturaDet Where FacturaID=? and ProductoID=? and FacturaDetID=?").SetInt32(0, tnFacturaID).SetInt32(1, tnProductoId).SetInt32(2, tnFacturaDetId).UniqueResult
    End Function
    Public Function GetByFactura(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As List(Of FacturaDet)
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Ordering by Renglon returns the lines in line-number order.
        Return oSession.CreateQuery("from FacturaDet Where EmpresaID=? and Serie=? and Folio=? Order By Renglon").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).List(Of FacturaDet)()
    End Function
    Public Function GetByProducto(ByVal tnFacturaID As Integer, ByVal tnProductoId As Integer) As List(Of FacturaDet)
        Dim coll As List(Of FacturaDet)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        coll = oSession.CreateQuery("from FacturaDet where FacturaID=? and ProductoID=? Order By FacturaDetID").SetInt32(0, tnFacturaID).SetInt32(1, tnProductoId).List(Of FacturaDet)()
        Return coll
    End Function
    Public Function ExisteByClave(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal, ByVal tcProductoID As String) As Boolean
        Dim nCant As Integer = 0
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Counting returns a single scalar instead of loading rows. For example, two lines with
        ' the same product give 2, which still yields True.
        nCant = oSession.CreateQuery("Select Count(fd.Folio) from FacturaDet as fd Where fd.EmpresaID=? and fd.Serie=? and fd.Folio=? and fd.ProductoID=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).SetString(3, tcProductoID).UniqueResult()
        If nCant > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reports whether one detail line has any child rows by adding the counts from facturadetparte
    ''' and facturadetaduanera. For instance, 2 parts and 0 customs entries give 2, so the result is
    ''' True.
    ''' </summary>
    Public Function CotieneDetalles(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer) As Boolean
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' The command runs on the connection the session holds. Using disposes the command only,
        ' and the connection stays with the session.
        Using oCommand As IDbCommand = oSession.Connection.CreateCommand
        Dim oParam As IDbDataParameter = oCommand.CreateParameter()
        oParam.ParameterName = "@Serie"
        ' A null series is sent as an empty string so the parameter always carries a value. The
        ' same parameter serves both queries below.
        oParam.Value = If(tcSerie, String.Empty)
        oCommand.Parameters.Add(oParam)
        '----
        Dim lcCommand As String = "SELECT COUNT(fd.Folio) FROM facturadet fd " +
            "INNER JOIN facturadetparte fp ON fd.Folio = fp.Folio AND fd.Serie = fp.Serie" & vbTab & "AND fd.EmpresaID = fp.EmpresaID AND fd.Renglon = fp.Renglon" +
            " WHERE fd.EmpresaID = " & tnEmpresaID & " AND fd.Serie = @Serie AND fd.Folio" & vbTab & "= " & tnFolio & " AND fd.Renglon = " & tnRenglon
        ' The vbTab characters inside the text act as plain whitespace between SQL tokens.
        oCommand.CommandText = lcCommand
        nCant = oCommand.ExecuteScalar
        '----
        lcCommand = "SELECT COUNT(fd.Folio) FROM facturadet fd " +
            "INNER JOIN facturadetaduanera fa ON fd.Folio = fa.Folio AND fd.Serie = fa.Serie" & vbTab & "AND fd.EmpresaID = fa.EmpresaID AND fd.Renglon = fa.Renglon" +
            " WHERE fd.EmpresaID = " & tnEmpresaID & " AND fd.Serie = @Serie AND fd.Folio" & vbTab & "= " & tnFolio & " AND fd.Renglon = " & tnRenglon
        oCommand.CommandText = lcCommand
        ' Changing CommandText keeps the @Serie parameter already attached. The second count is
        ' added to the first.
        nCant = nCant + oCommand.ExecuteScalar
        '----
        If nCant > 0 Then
            Return True
        Else
            Return False
        End If
        End Using
    End Function
    ''' <summary>
    ''' Removes every detail line of the invoice in one statement. This statement touches only
    ''' facturadet, and it returns True whatever the row count.
    ''' </summary>
    Public Function DeleteByID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        oSession.CreateSQLQuery("Delete from facturadet Where EmpresaID=? and Serie=? and Folio=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).ExecuteUpdate()
        Return True
    End Function
    Public Function GetLastID(ByVal tnFacturaID As Integer) As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Highest FacturaDetID for the invoice. With no lines the aggregate is null, which
        ' converts to 0.
        Return oSession.CreateQuery("Select Max(fac.FacturaDetID) from facturadet fac Where fac.FacturaID=?").SetInt32(0, tnFacturaID).UniqueResult
    End Function
    Public Function GetCountFacturasDetByProducto(ByVal tnEmpresaID As Integer, ByVal tcProductoID As String) As Integer
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Counts detail lines that use the product across all invoices of the company, not just
        ' one invoice.
        nCant = oSession.CreateQuery("Select Count(fac.Folio) from FacturaDet as fac Where fac.EmpresaID=? and fac.ProductoID=?").
            SetInt32(0, tnEmpresaID).SetString(1, tcProductoID).UniqueResult
        Return nCant
    End Function
    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        oSession.CreateSQLQuery("delete from facturadet where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()
        Return True
    End Function
End Class
End Namespace
