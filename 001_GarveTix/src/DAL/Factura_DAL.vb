' Data access for invoice headers (Factura), keyed by company, series and folio. Besides plain
' lookups and lists, it offers monthly report queries that switch date functions by database type,
' folio-range checks, and counts per company, branch, client, payment method and template. It also
' moves to the first, last, next or previous folio within a series. Navigation takes two steps: an
' aggregate query finds the target folio, then a second query loads that invoice. All methods
' share the session from the NHSessionManager singleton.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate

Namespace DAL
Public Class Factura_DAL
    Inherits DAL_Generic
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Factura
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' UniqueResult yields Nothing when the key matches no invoice.
        Return oSession.CreateQuery("from Factura Where EmpresaID=? and Serie=? and Folio=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).UniqueResult
    End Function
    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Factura)
        Dim coll As List(Of Factura)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        coll = oSession.CreateQuery("from Factura where EmpresaID=? Order By Folio").SetInt32(0, tnEmpresaID).List(Of Factura)()
        Return coll
    End Function
    Public Function GetByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteId As Integer) As List(Of Factura)
        Dim coll As List(Of Factura)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        coll = oSession.CreateQuery("from Factura where EmpresaID=? and ClienteID=? Order By Folio").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteId).List(Of Factura)()
        Return coll
    End Function
    Public Function getByReporteMensual(ByVal tnEmpresaID As Integer, ByVal tcAnio As String, ByVal tcMes As String) As List(Of Factura)
        Dim coll As List(Of Factura)
        Dim Filtro As String
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' The server type string picks the date functions. The SQLite branch extracts year and
        ' month with strftime, while other servers use Year and Month.
        Dim cDBType As String = NHSessionManager.Instance.getDBServerType()
        If cDBType = "SQLite" Then
            ' strftime returns text: a four-digit year and a zero-padded month. So tcMes must be
            ' given as two digits, for example '03', or no row matches.
            Filtro = "from Factura where EmpresaID=? and strftime('%Y',FechaHora)=? and strftime('%m',FechaHora)=? Order By Serie, Folio"
            coll = oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcAnio).SetString(2, tcMes).List(Of Factura)()
        Else
            ' The year and month are still bound as strings here, just as in the SQLite branch.
            Filtro = "from Factura where EmpresaID=? and Year(FechaHora)=? and Month(FechaHora)=? Order By Serie, Folio"
            coll = oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcAnio).SetString(2, tcMes).List(Of Factura)()
        End If
        Return coll
    End Function
    ''' <summary>
    ''' Lists invoices of mode 0 that were issued or cancelled in the given month. An invoice issued
    ''' in one month and cancelled in a later one therefore appears in both months' results.
    ''' </summary>
    Public Function getByReporteMensualCFDsEmitidos(ByVal tnEmpresaID As Integer, ByVal tcAnio As String, ByVal tcMes As String) As List(Of Factura)
        Dim coll As List(Of Factura)
        Dim Filtro As String
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        Dim cDBType As String = NHSessionManager.Instance.getDBServerType()
        If cDBType = "SQLite" Then
            ' Year and month are each bound twice: positions 1 and 2 for FechaHora, and 3 and 4
            ' for FechaCancelacion. An invoice without a cancellation date can match only through
            ' FechaHora.
            Filtro = "from Factura where EmpresaID=? and ModalidadComprobante=0 and ((strftime('%Y',FechaHora)=? and strftime('%m',FechaHora)=?) or " &
                "(strftime('%Y',FechaCancelacion)=? and strftime('%m',FechaCancelacion)=?)) Order By Serie, Folio"
            coll = oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcAnio).SetString(2, tcMes).SetString(3, tcAnio).SetString(4, tcMes).List(Of Factura)()
        Else
            Filtro = "from Factura where EmpresaID=? and ModalidadComprobante=0 and ((Year(FechaHora)=? and Month(FechaHora)=?) or (Year(FechaCancelacion)=? and Month(FechaCancelacion)=?) ) Order By Serie, Folio"
            coll = oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcAnio).SetString(2, tcMes).SetString(3, tcAnio).SetString(4, tcMes).List(Of Factura)()
        End If
        Return coll
    End Function
    Public Function GetByRangoDeFolios(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolioDesde As Decimal, ByVal tnFolioHasta As Decimal) As List(Of Factura)
        Dim coll As List(Of Factura)
        '----
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Both bounds are inclusive, so a range of 10 to 12 returns up to three invoices of that
        ' series, ordered by folio.
        coll = oSession.CreateQuery("from Factura where EmpresaID=? and Serie=? and Folio>=? and Folio<=? Order By Folio").
            SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolioDesde).SetDecimal(3, tnFolioHasta).List(Of Factura)()
        Return coll
    End Function
    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        oSession.CreateSQLQuery("delete from factura where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()
        Return True
    End Function
    Public Function VerificaFoliosInRango(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolioInicial As Decimal, ByVal tnFolioFinal As Decimal) As List(Of Factura)
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' This is the same inclusive range test as GetByRangoDeFolios, written with between and
        ' without ordering.
        Dim Filtro As String = "from Factura as f where f.EmpresaID=? and f.Serie=? and (f.Folio between ? and ?)"
        Return oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolioInicial).SetDecimal(3, tnFolioFinal).List(Of Factura)()
    End Function
    Public Function GetCantFoliosInRango(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolioInicial As Decimal, ByVal tnFolioFinal As Decimal) As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        Dim Filtro As String = "Select Count(f.Serie) from Factura as f where f.EmpresaID=? and f.Serie=? and (f.Folio between ? and ?)"
        ' Counts the invoices in the range instead of loading them, and the count is narrowed to
        ' Integer on return.
        Return oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolioInicial).SetDecimal(3, tnFolioFinal).UniqueResult
    End Function
    Public Function getCantFacturasEnSerie(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As Integer
        Dim Filtro As String
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Count(*) counts every invoice row of the series, whatever its folio.
        Filtro = "Select Count(*) from Factura as f where f.EmpresaID=? and f.Serie=?"
        Return oSession.CreateQuery(Filtro).SetInt32(0, tnEmpresaID).SetString(1, tcSerie).UniqueResult
    End Function
    Public Function GetLastDate(ByVal tnEmpresaID As Integer) As Date
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Returns the latest FechaHora of the company. With no invoices, the null result converts
        ' to the default Date value.
        Return oSession.CreateQuery("Select Max(f.FechaHora) from Factura f Where f.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult
    End Function
    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Returns the largest FacturaID of the company, or 0 when it has none.
        Return oSession.CreateQuery("Select Max(fac.FacturaID) from Factura fac Where fac.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult
    End Function
    Public Function GetFirstByEmpresaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As Factura
        Dim nMinimo As Decimal
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' The first step finds the smallest folio. With an empty series the null converts to 0,
        ' and the second query then looks for folio 0.
        nMinimo = oSession.CreateQuery("Select Min(f.Folio) from Factura f Where f.EmpresaID=? and f.Serie=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).UniqueResult
        Return oSession.CreateQuery("from Factura Where EmpresaID=? and Serie=? and Folio=? ").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, nMinimo).UniqueResult(Of Factura)()
    End Function
    Public Function GetLastByEmpresaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As Factura
        Dim nMaximo As Decimal
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Follows the same two-step pattern as GetFirstByEmpresaID, using the largest folio.
        nMaximo = oSession.CreateQuery("Select MAX(f.Folio) from Factura f Where f.EmpresaID=? and f.Serie=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).UniqueResult
        Return oSession.CreateQuery("from Factura Where EmpresaID=? and Serie=? and Folio=? ").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, nMaximo).UniqueResult(Of Factura)()
    End Function
    Public Function GetNextByEmpresaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Factura
        Dim nMinimo As Decimal
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Finds the nearest folio above tnFolio. For example, folios 5, 8 and 9 with tnFolio 5
        ' give 8.
        nMinimo = oSession.CreateQuery("Select MIN(f.Folio) from Factura as f Where f.EmpresaID=? and f.Serie=? and f.Folio>?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).UniqueResult
        ' When no higher folio exists, the aggregate is null and converts to 0. The lookup then
        ' stays on tnFolio, so at the end of the series the current invoice comes back.
        If nMinimo = 0 Then
            nMinimo = tnFolio
        End If
        Return oSession.CreateQuery("from Factura Where EmpresaID=? and Serie=? and Folio=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, nMinimo).UniqueResult(Of Factura)()
    End Function
    Public Function GetPreviousByEmpresaID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Factura
        Dim nMaximo As Decimal
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Mirrors GetNextByEmpresaID by finding the nearest folio below tnFolio. With folios 5, 8
        ' and 9 and tnFolio 9, it gives 8.
        nMaximo = oSession.CreateQuery("Select MAX(f.Folio) from Factura as f Where f.EmpresaID=? and f.Serie=? and f.Folio<?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).UniqueResult
        ' At the start of the series, the lookup falls back to tnFolio itself.
        If nMaximo = 0 Then
            nMaximo = tnFolio
        End If
        Return oSession.CreateQuery("from Factura Where EmpresaID=? and Serie=? and Folio=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, nMaximo).UniqueResult(Of Factura)()
    End Function
    Public Function GetLastFolio(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Folio is bound as a decimal elsewhere, but the maximum is returned as Integer. An empty
        ' series gives 0.
        Return oSession.CreateQuery("Select Max(f.Folio) from Factura f Where f.EmpresaID=? and f.Serie=?").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).UniqueResult
    End Function
    Public Function GetCountFacturasByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' This and the count methods below differ only in the extra filter column. Each returns
        ' how many invoices of the company carry that value.
        nCant = oSession.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult
        Return nCant
    End Function
    Public Function GetCountFacturasBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Integer
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        nCant = oSession.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=? and fac.SucursalID=?").
            SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).UniqueResult
        Return nCant
    End Function
    Public Function GetCountFacturasByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteID As Integer) As Integer
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        nCant = oSession.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=? and fac.ClienteID=?").
            SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteID).UniqueResult
        Return nCant
    End Function
    Public Function GetCountFacturasByMetodoPago(ByVal tnEmpresaID As Integer, ByVal tnMetodoID As Integer) As Integer
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        ' Compares MetodoPago against the numeric method ID passed in.
        nCant = oSession.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=? and fac.MetodoPago=?").
            SetInt32(0, tnEmpresaID).SetInt32(1, tnMetodoID).UniqueResult
        Return nCant
    End Function
    Public Function GetCountFacturasByPlantillaCLID(ByVal tnEmpresaID As Integer, ByVal tnPlantillaCLID As Integer) As Integer
        Dim nCant As Integer
        Dim oSession As ISession = NHSessionManager.Instance.GetSession(False)
        nCant = oSession.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=? and fac.PlantillaCLID=?").
            SetInt32(0, tnEmpresaID).SetInt32(1, tnPlantillaCLID).UniqueResult
        Return nCant
    End Function
End Class
End Namespace
