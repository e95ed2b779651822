' Reads and deletes PFacturaDet lines. A line is identified by company, branch and folio, plus
' Renglon as the line number. Most methods use HQL with positional parameters. DeleteByID runs
' native SQL that removes every line of a folio in one statement. CotieneDetalles runs two raw SQL
' counts on the session's own connection to find out whether a line has matching rows in
' PFacturadetparte or PFacturadetaduanera.
Imports System.Data
Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class PFacturaDet_DAL
    Inherits DAL_Generic

#Region "Consultas"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer) As PFacturaDet
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Renglon completes the key. UniqueResult gives Nothing when nothing matches and throws on
        ' more than one match.
        Return session.CreateQuery("from PFacturaDet Where EmpresaID=? and SucursalID=? and Folio=? and Renglon=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetInt32(3, tnRenglon).UniqueResult()
    End Function

    Public Function GetByPFactura(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal) As List(Of PFacturaDet)
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Lines come back in Renglon order, and the list is empty when the folio has none.
        Return session.CreateQuery("from PFacturaDet Where EmpresaID=? and SucursalID=? and Folio=? Order By Renglon").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).List(Of PFacturaDet)()
    End Function

    Public Function GetByProducto(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tcProductoId As String) As PFacturaDet
        Dim sesion = NHSessionManager.Instance.GetSession(False)

        ' Expects at most one line per product in a folio. If the same ProductoID appears on two
        ' lines, UniqueResult throws.
        Return sesion.CreateQuery("from PFacturaDet where EmpresaID=? and SucursalID=? and Folio=? and  ProductoID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetString(3, tcProductoId).UniqueResult()
    End Function

    Public Function ExisteByClave(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tcProductoID As String) As Boolean
        Dim nRetVal As Integer = 0
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Counts the folio's lines that carry this product. Any count above zero means the product
        ' is already on that folio.
        nRetVal = session.CreateQuery("Select Count(fd.Folio) from PFacturaDet as fd Where fd.EmpresaID=? and fd.SucursalID=? and fd.Folio=? and fd.ProductoID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetString(3, tcProductoID).UniqueResult()

        If nRetVal > 0 Then
            Return True
        End If

        Return False
    End Function

    Public Function DeleteByID(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal) As Boolean
        Dim session = NHSessionManager.Instance.GetSession(False)

        Try
            ' Native SQL removes all lines of the folio at once without loading them as objects.
            session.CreateSQLQuery("Delete from pfacturadet Where EmpresaID=? and SucursalID=? and Folio=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).ExecuteUpdate()
        Catch ex As Exception
            ' Any exception becomes False and nothing is rethrown, so callers must check the
            ' returned value.
            Return False
        End Try

        Return True
    End Function

    Public Function CotieneDetalles(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer) As Boolean
        Dim lcSQL As String
        Dim oSession = NHSessionManager.Instance.GetSession(False)
        ' One command built on the session's connection serves both counts, and Using disposes it
        ' when the method exits.
        Using cmd As IDbCommand = oSession.Connection.CreateCommand()
        Dim resultado As Integer

        ' Joins each line to PFacturadetparte on folio, series, company and line number. The
        ' numeric arguments are concatenated directly into the SQL text.
        lcSQL = "SELECT COUNT(fd.Folio) FROM PFacturadet fd " + _
                "INNER JOIN PFacturadetparte fp ON fd.Folio = fp.Folio AND fd.Serie = fp.Serie" + _
                "	AND fd.EmpresaID = fp.EmpresaID AND fd.Renglon = fp.Renglon " + _
                "WHERE fd.EmpresaID = " & tnEmpresaID & _
                " AND fd.SucursalID = " & tnSucursalID & _
                " AND fd.Folio	= " & tnFolio & _
                " AND fd.Renglon = " & tnRenglon

        cmd.CommandText = lcSQL
        resultado = cmd.ExecuteScalar()

        lcSQL = "SELECT COUNT(fd.Folio) FROM PFacturadet fd " + _
                "INNER JOIN PFacturadetaduanera fa ON fd.Folio = fa.Folio AND fd.Serie = fa.Serie" + _
                "	AND fd.EmpresaID = fa.EmpresaID AND fd.Renglon = fa.Renglon " + _
                "WHERE fd.EmpresaID = " & tnEmpresaID & _
                " AND fd.SucursalID = " & tnSucursalID & _
                " AND fd.Folio	= " & tnFolio & _
                " AND fd.Renglon = " & tnRenglon

        ' Reuses the same command for the second join, against PFacturadetaduanera, with the same
        ' keys.
        cmd.CommandText = lcSQL
        ' Adds the second count to the first. For example, 2 rows from the first join and 0 from
        ' the second give 2, so the method returns True. Only 0 from both gives False.
        resultado += cmd.ExecuteScalar()

        If resultado > 0 Then
            Return True
        Else
            Return False
        End If
        End Using
    End Function

#End Region

End Class
End Namespace
