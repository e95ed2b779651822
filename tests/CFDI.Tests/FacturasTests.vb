Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports GarveTix.DAL

Public Class FacturasTests
    ''' <summary>
    ''' NuevaFactura builds an invoice of serie F, client 1 and branch 0 with Total = folio × 10, so
    ''' folio 6 gives the 60 checked below. When tdCancelada is omitted, FechaCancelacion keeps
    ''' Date's default.
    ''' </summary>
    Private Function NuevaFactura(ByVal tnEmp As Integer, ByVal tnFolio As Decimal, ByVal tdFecha As Date, Optional ByVal tdCancelada As Date = Nothing) As Factura
        Return New Factura With {.EmpresaID = tnEmp, .Serie = "F", .Folio = tnFolio, .ClienteID = 1, .SucursalID = 0, .FechaHora = tdFecha,
            .FechaCancelacion = tdCancelada, .Total = tnFolio * 10, .ModalidadComprobante = 0}
    End Function

    <Fact>
    Public Sub FacturasConsultasYNavegacion()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New Factura_DAL
        ' Folio 5 is dated 5 March and folio 6 is dated 20 March and cancelled on 2 April. Folio 7
        ' is dated 1 April at 11:30 PM, which is what the monthly reports below split on.
        loDal.Save(NuevaFactura(lnEmp, 5, #3/5/2010 10:00:00 AM#))
        loDal.Save(NuevaFactura(lnEmp, 6, #3/20/2010#, #4/2/2010#))
        loDal.Save(NuevaFactura(lnEmp, 7, #4/1/2010 11:30:00 PM#))
        loDal.Save(New Cliente With {.EmpresaID = lnEmp, .ClienteID = 1, .Nombre = "C", .CuentaContable = "105-01"})
        loDal.Save(New Producto With {.EmpresaID = lnEmp, .ProductoID = "P1", .Descripcion = "Prod", .CuentaContable = "401"})
        ' The single detail line belongs to folio 5 and uses product P1. It links the client and
        ' product accounts that the vFacturaContable row reads.
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 5, .Renglon = 1, .ProductoID = "P1", .Importe = 50})
        loDal.FlushSession() : loDal.CloseSession()

        Assert.Equal(60D, loDal.GetById(lnEmp, "F", 6).Total)
        ' El mismo folio con otra escala es la misma factura, también en un HashSet.
        Assert.Contains(NuevaFactura(lnEmp, 6.00D, Nothing), New HashSet(Of Factura) From {loDal.GetById(lnEmp, "F", 6)})
        Assert.Equal(3, loDal.GetByCliente(lnEmp, 1).Count)
        ' The range 6..9 returns 6 and 7, so the lower bound is inclusive and missing folios 8 and
        ' 9 are simply absent.
        Assert.Equal({6D, 7D}, loDal.GetByRangoDeFolios(lnEmp, "F", 6, 9).Select(Function(f) f.Folio).ToArray())
        ' Mes del reporte a dos dígitos: "03" encuentra, "3" no.
        Assert.Equal({5D, 6D}, loDal.getByReporteMensual(lnEmp, "2010", "03").Select(Function(f) f.Folio).ToArray())
        Assert.Empty(loDal.getByReporteMensual(lnEmp, "2010", "3"))
        ' Emitidas o canceladas en el mes.
        Assert.Equal({6D, 7D}, loDal.getByReporteMensualCFDsEmitidos(lnEmp, "2010", "04").Select(Function(f) f.Folio).ToArray())
        ' GetLastDate keeps the time of day, 11:30 PM, not just the date.
        Assert.Equal(#4/1/2010 11:30:00 PM#, loDal.GetLastDate(lnEmp))
        Assert.Equal(7, loDal.GetLastFolio(lnEmp, "F"))
        Assert.Equal(3, loDal.GetCountFacturasByEmpresa(lnEmp))
        ' The range 1..6 counts folios 5 and 6, giving 2, so the upper bound 6 is inclusive.
        Assert.Equal(2, loDal.GetCantFoliosInRango(lnEmp, "F", 1, 6))
        Assert.Equal(3, loDal.getCantFacturasEnSerie(lnEmp, "F"))

        ' Navegación: en los extremos de la serie se queda en la misma factura.
        Assert.Equal(5D, loDal.GetFirstByEmpresaID(lnEmp, "F").Folio)
        Assert.Equal(7D, loDal.GetLastByEmpresaID(lnEmp, "F").Folio)
        Assert.Equal(7D, loDal.GetNextByEmpresaID(lnEmp, "F", 6).Folio)
        Assert.Equal(7D, loDal.GetNextByEmpresaID(lnEmp, "F", 7).Folio)
        Assert.Equal(5D, loDal.GetPreviousByEmpresaID(lnEmp, "F", 6).Folio)
        Assert.Equal(5D, loDal.GetPreviousByEmpresaID(lnEmp, "F", 5).Folio)
        ' A serie with no invoices gives Nothing instead of throwing.
        Assert.Null(loDal.GetFirstByEmpresaID(lnEmp, "X"))

        ' Single expects exactly one view row for the company, since only folio 5 has a detail
        ' line.
        Dim loVista = New DAL_Generic().GetAll(Of vFacturaContable)().Single(Function(v) v.EmpresaID = lnEmp)
        Assert.Equal("105-01", loVista.CteCuentaContable)
        Assert.Equal("401", loVista.ProdCuentaContable)
        Assert.Equal(50D, loVista.tot_Total)

        ' PreFactura se lee como "" donde la fila tiene NULL: la sesión se cierra antes del borrado nativo.
        loDal.CloseSession()
        ' DeleteByEmpresa returns True, and the count that follows confirms all three invoices are
        ' gone.
        Assert.True(loDal.DeleteByEmpresa(lnEmp))
        Assert.Equal(0, loDal.GetCountFacturasByEmpresa(lnEmp))
    End Sub

    <Fact>
    Public Sub RenglonesPartesAduanasAddendasYCamposLibres()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New DAL_Generic
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .Renglon = 1, .ProductoID = "P1"})
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .Renglon = 2, .ProductoID = "P2"})
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .Renglon = 3, .ProductoID = "P3"})
        loDal.Save(New FacturaDetParte With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .Renglon = 1, .RenglonParte = 1, .ParteID = "X"})
        loDal.Save(New FacturaDetAduanera With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .Renglon = 2, .Pedimento = "10 47 3807 0001234", .Aduana = 47, .Fecha = #1/2/2010#})
        loDal.Save(New Factura_Addenda With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .CampoID = "OC", .Orden = 1, .Valor = "123"})
        loDal.Save(New FacturaCL With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 1, .CampoID = 1, .Valor = "libre"})
        loDal.FlushSession() : loDal.CloseSession()

        Dim loDet As New FacturaDet_DAL
        Assert.Equal({"P1", "P2", "P3"}, loDet.GetByFactura(lnEmp, "F", 1).Select(Function(d) d.ProductoID).ToArray())
        Assert.True(loDet.ExisteByClave(lnEmp, "F", 1, "P2"))
        Assert.False(loDet.ExisteByClave(lnEmp, "F", 1, "P9"))
        ' CotieneDetalles is True for row 1, which has a part, and for row 2, which has a customs
        ' entry. It is False for row 3, which has neither.
        Assert.True(loDet.CotieneDetalles(lnEmp, "F", 1, 1))
        Assert.True(loDet.CotieneDetalles(lnEmp, "F", 1, 2))
        Assert.False(loDet.CotieneDetalles(lnEmp, "F", 1, 3))
        Assert.Equal("X", New FacturaDetParte_DAL().GetByFacturaDet(lnEmp, "F", 1, 1).Single().ParteID)
        Assert.Equal(47S, New FacturaDetAduanera_DAL().GetByFacturaDet(lnEmp, "F", 1, 2).Single().Aduana)
        Assert.Equal("123", New Factura_Addenda_DAL().GetByFacturaID(lnEmp, "F", 1).Single().Valor)
        Assert.Equal("libre", New FacturaCL_DAL().GetById(lnEmp, "F", 1, 1).Valor)

        ' The dependent rows are deleted by invoice key first. The re-check on row 1 then turns
        ' False, and only after that are the detail rows themselves removed.
        Assert.True(New FacturaDetParte_DAL().DeleteByID(lnEmp, "F", 1))
        Assert.True(New FacturaDetAduanera_DAL().DeleteByID(lnEmp, "F", 1))
        Assert.True(New Factura_Addenda_DAL().DeleteByFacturaID(lnEmp, "F", 1))
        Assert.True(New FacturaCL_DAL().DeleteByFacturaID(lnEmp, "F", 1))
        Assert.False(loDet.CotieneDetalles(lnEmp, "F", 1, 1))
        Assert.True(loDet.DeleteByID(lnEmp, "F", 1))
        Assert.Empty(loDet.GetByFactura(lnEmp, "F", 1))
        Assert.Empty(New FacturaCL_DAL().GetByFacturaID(lnEmp, "F", 1))
    End Sub

    <Fact>
    Public Sub IDsDeFacturaRenglonYAduana()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New Factura_DAL
        loDal.Save(NuevaFactura(lnEmp, 1, #1/1/2011#))
        loDal.FlushSession()
        ' GetLastID is read after the first flush, so it holds the first invoice's generated id,
        ' which the second must exceed.
        Dim lnPrimera = loDal.GetLastID(lnEmp)
        loDal.Save(NuevaFactura(lnEmp, 2, #1/2/2011#))
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 2, .Renglon = 1, .ProductoID = "7"})
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 2, .Renglon = 2, .ProductoID = "8"})
        loDal.Save(New FacturaDet With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 2, .Renglon = 3, .ProductoID = "7"})
        loDal.Save(New FacturaDetAduanera With {.EmpresaID = lnEmp, .Serie = "F", .Folio = 2, .Renglon = 3, .Pedimento = "10 47 3807 0001234", .Aduana = 47})
        loDal.FlushSession() : loDal.CloseSession()

        Dim lnSegunda = loDal.GetLastID(lnEmp)
        Assert.True(lnSegunda > lnPrimera)
        Dim loDet As New FacturaDet_DAL
        ' FacturaDet's GetLastID takes the invoice's generated id. The first invoice has no lines,
        ' so it gives 0.
        Assert.Equal(0, loDet.GetLastID(lnPrimera))
        Dim lnRenglon3 = loDet.GetLastID(lnSegunda)
        ' GetById takes the invoice id, product 7 and the line id. Row 3 matches, but product 8
        ' with the same line id gives Nothing, so the product must agree too.
        Assert.Equal(3, loDet.GetById(lnSegunda, 7, lnRenglon3).Renglon)
        Assert.Null(loDet.GetById(lnSegunda, 8, lnRenglon3))
        ' Product 7 appears on rows 1 and 3, both returned in row order.
        Assert.Equal({1, 3}, loDet.GetByProducto(lnSegunda, 7).Select(Function(d) d.Renglon).ToArray())
        ' The customs row's generated id comes from a native SQL query. UniqueResult relies on
        ' this company having exactly one such row.
        Dim lnAduanera As Integer = NHSessionManager.Instance.GetSession(False).CreateSQLQuery("select FacturaDetAduaneraID from facturadetaduanera where EmpresaID=?").SetInt32(0, lnEmp).UniqueResult()
        Assert.Equal(47S, New FacturaDetAduanera_DAL().GetById(lnRenglon3, lnAduanera).Aduana)
        ' With the wrong detail id the lookup gives Nothing, so GetById matches on both ids.
        Assert.Null(New FacturaDetAduanera_DAL().GetById(lnRenglon3 - 1, lnAduanera))
    End Sub

    <Fact>
    Public Sub PrefacturasConRenglonesYPartes()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New PFactura_DAL
        loDal.Save(New PFactura With {.EmpresaID = lnEmp, .SucursalID = 1, .Folio = 3, .Nombre = "Mensual", .ClienteID = 2, .Serie = "P", .FechaAlta = #1/1/2011#})
        loDal.Save(New PFacturaDet With {.EmpresaID = lnEmp, .SucursalID = 1, .Folio = 3, .Renglon = 1, .Serie = "P", .ProductoID = "P1"})
        loDal.Save(New PFacturaDet With {.EmpresaID = lnEmp, .SucursalID = 1, .Folio = 3, .Renglon = 2, .Serie = "P", .ProductoID = "P2"})
        loDal.Save(New PFacturaDetParte With {.EmpresaID = lnEmp, .SucursalID = 1, .Folio = 3, .Renglon = 1, .RenglonParte = 1, .Serie = "P", .ParteID = "10"})
        loDal.Save(New PFacturaDetParte With {.EmpresaID = lnEmp, .SucursalID = 1, .Folio = 3, .Renglon = 1, .RenglonParte = 2, .Serie = "P", .ParteID = "2"})
        loDal.FlushSession() : loDal.CloseSession()

        Assert.Equal("Mensual", loDal.GetByNombrePlantilla(lnEmp, 1, "Mensual").Nombre)
        Assert.Equal(#1/1/2011#, loDal.GetById(lnEmp, 1, 3).FechaAlta.Value)
        Assert.Equal(3D, loDal.GetLastFolio(lnEmp, 1))
        Assert.Equal(1, loDal.GetCountPFacturasByCliente(lnEmp, 2))

        Dim loDet As New PFacturaDet_DAL
        Assert.Equal(2, loDet.GetByPFactura(lnEmp, 1, 3).Count)
        Assert.True(loDet.ExisteByClave(lnEmp, 1, 3, "P2"))
        ' Row 1 has two parts and row 2 has none, so CotieneDetalles is True only for row 1.
        Assert.True(loDet.CotieneDetalles(lnEmp, 1, 3, 1))
        Assert.False(loDet.CotieneDetalles(lnEmp, 1, 3, 2))

        Dim loParte As New PFacturaDetParte_DAL
        ' ParteID se ordena como texto: "10" antes que "2".
        Assert.Equal({"10", "2"}, loParte.GetByRenglon(lnEmp, 1, 3, 1).Select(Function(p) p.ParteID).ToArray())
        Assert.True(loParte.ExisteByClave(lnEmp, 1, 3, 1, "2"))
        ' Parts are deleted before the detail rows, after which neither the rows nor part "2"
        ' remain.
        Assert.True(loParte.DeleteByID(lnEmp, 1, 3))
        Assert.True(loDet.DeleteByID(lnEmp, 1, 3))
        Assert.Empty(loDet.GetByPFactura(lnEmp, 1, 3))
        Assert.False(loParte.ExisteByClave(lnEmp, 1, 3, 1, "2"))
    End Sub
End Class

Public Class PlantillasTests
    <Fact>
    Public Sub PlantillasYCampos()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New PlantillasCL_DAL
        loDal.Save(New PlantillasCL With {.EmpresaID = lnEmp, .PlantillaID = 2, .Nombre = "Obra", .Activo = 1})
        loDal.Save(New PlantillasCL_Det With {.EmpresaID = lnEmp, .PlantillaID = 2, .CampoID = 1, .Nombre = "Contrato"})
        loDal.Save(New PlantillasCL_Det With {.EmpresaID = lnEmp, .PlantillaID = 2, .CampoID = 2, .Nombre = "Avance"})
        loDal.FlushSession() : loDal.CloseSession()

        Assert.Equal("Obra", loDal.GetById(lnEmp, 2).Nombre)
        Assert.Equal(2, loDal.GetLastID(lnEmp))
        Dim loDet As New PlantillasCL_Det_DAL
        ' Fields come back in CampoID order: Contrato (1) before Avance (2), not alphabetically.
        Assert.Equal({"Contrato", "Avance"}, loDet.GetByPlantillaId(lnEmp, 2).Select(Function(d) d.Nombre).ToArray())
        Assert.Equal(2, loDet.GetLastID(lnEmp, 2))
        ' Deleting the fields leaves a count of 0, and only then is the company's template
        ' removed.
        Assert.True(loDet.DeleteByPlantillaID(lnEmp, 2))
        Assert.Equal(0, loDet.GetCountCamposByEmpresa(lnEmp, 2))
        Assert.True(loDal.DeleteByEmpresa(lnEmp))
        Assert.Empty(loDal.GetByEmpresa(lnEmp))
    End Sub

    <Fact>
    Public Sub PolizaPorSecciones()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New PlantillaGenPoliza_DAL
        loDal.Save(New PlantillaGenPoliza With {.EmpresaID = lnEmp, .PlantillaGenPolizaID = "ventas", .Nombre = "Ventas",
            .Contenido = "@@ Encabezado @@" & vbCrLf & "linea 1" & vbCrLf & "linea 2" & vbCrLf & "@@Detalle@@" & vbCr & "a" & vbLf & "b" & vbCrLf})
        loDal.FlushSession() : loDal.CloseSession()

        ' "Ven%" acts as a LIKE pattern on the name. The id saved as "ventas" reads back
        ' upper-cased.
        Dim loPoliza = loDal.GetByDescriptionPartial(lnEmp, "Ven%").Single()
        Assert.Equal("VENTAS", loPoliza.PlantillaGenPolizaID)
        Dim loSecciones = loPoliza.getPlantillaGenPolizaSecciones()
        ' Markers with or without inner spaces give trimmed keys, kept in file order.
        Assert.Equal({"Encabezado", "Detalle"}, loSecciones.AllKeys)
        ' The text of a section excludes its marker and the CRLF just before the next marker.
        Assert.Equal("linea 1" & vbCrLf & "linea 2", loSecciones("Encabezado"))
        ' CR y CRLF cortan renglones; un LF solo se queda dentro; el CRLF final deja el último en blanco.
        Assert.Equal("a" & vbLf & "b" & vbCrLf, loSecciones("Detalle"))
    End Sub
End Class

Public Class LicenciasYBitacoraTests
    <Fact>
    Public Sub LicenciasYBitacoraDeTimbrado()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New Licencias_DAL
        loDal.Save(New Licencias With {.EmpresaID = lnEmp, .LicenciaID = 3, .RFC = "AAA", .Serie = "A", .FolioInicial = 1001, .Folios = 500, .FechaEmision = #1/1/2011#})
        loDal.Save(New LogTimbrado With {.LogId = lnEmp * 10 + 1, .EmpresaID = lnEmp, .Serie = "A", .Folio = 1, .FechaHora = #1/2/2011#, .TipoResultado = LogTimbrado.eTipoResultado.Error})
        loDal.Save(New LogTimbrado With {.LogId = lnEmp * 10 + 2, .EmpresaID = lnEmp, .Serie = "A", .Folio = 1, .FechaHora = #1/1/2011#, .TipoResultado = LogTimbrado.eTipoResultado.Exito})
        loDal.FlushSession() : loDal.CloseSession()

        ' Descripcion joins the id, RFC, serie and range. FolioInicial 1001 plus 500 folios ends
        ' at 1,500, and both bounds are written with thousands separators.
        Assert.Equal("3 - AAA | A 1,001-1,500", loDal.GetById(lnEmp, 3).Descripcion)
        Assert.Equal(3, loDal.GetLastIDByEmpresaID(lnEmp))
        Dim loLog As New LogTimbrado_DAL
        ' Entry 2, dated 1 January, comes before entry 1, dated 2 January, so logs are ordered by
        ' FechaHora and not by LogId.
        Assert.Equal({lnEmp * 10 + 2, lnEmp * 10 + 1}, loLog.getByEmpresaSerieYFolio(lnEmp, "A", 1).Select(Function(l) l.LogId).ToArray())
        ' Filtering by Error leaves only entry 1.
        Assert.Equal(lnEmp * 10 + 1, loLog.getByEmpresaSerieFolioYTipoResultado(lnEmp, "A", 1, LogTimbrado.eTipoResultado.Error).Single().LogId)
        Assert.Equal(#1/2/2011#, loLog.GetById(lnEmp * 10 + 1).FechaHora)
    End Sub
End Class
