Imports System.IO
Imports System.Text
Imports MireRix_XML

Public Class ImportaTests
    <Fact>
    Public Sub DosFacturasYUnaCancelacion()
        Dim loEmp = NuevaEmpresaCFDI()
        ' Each tuple is one document block: Item1 the XML, Item2 the error text (empty when clean)
        ' and Item3, as used below, totals keyed by name.
        Dim loBloques = Importa(Solicitud(loEmp))
        ' Three blocks in order, EF invoice, its cancellation, EFS invoice; the indexes below rely
        ' on that order.
        Assert.Equal(3, loBloques.Count)
        Assert.All(loBloques, Sub(b) Assert.Equal("", b.Item2))

        Dim loEF = loBloques(0).Item1
        Assert.Equal("3.0", Attr(loEF, "/cfdi:Comprobante/@version"))
        Assert.Equal("A", Attr(loEF, "/cfdi:Comprobante/@serie"))
        ' The trims turn 1044.00 into 1044. and then 1044, so trailing decimal zeros don't matter.
        Assert.Equal("1044", Attr(loEF, "/cfdi:Comprobante/@total").TrimEnd("0"c).TrimEnd("."c))
        ' Nothing is sealed at import, so the certificate reads empty until GeneraSello fills it.
        Assert.Equal("", Attr(loEF, "/cfdi:Comprobante/@certificado"))
        Assert.Null(loEF.SelectSingleNode("/cfdi:Comprobante/@Moneda", Cfdi))
        Assert.Equal(loEmp.RFC, Attr(loEF, "/cfdi:Comprobante/cfdi:Emisor/@rfc"))
        Assert.Equal("Reforma", Attr(loEF, "/cfdi:Comprobante/cfdi:Emisor/cfdi:DomicilioFiscal/@calle"))
        Assert.Equal("Juárez", Attr(loEF, "/cfdi:Comprobante/cfdi:Receptor/cfdi:Domicilio/@calle"))
        Assert.Equal("CP-123", Attr(loEF, "//cfdi:Concepto[1]/cfdi:CuentaPredial/@numero"))
        Assert.Equal("NUEVO LAREDO", Attr(loEF, "//cfdi:Concepto[2]/cfdi:Parte/cfdi:InformacionAduanera/@aduana"))
        Assert.Equal("144", Attr(loEF, "//cfdi:Impuestos/@totalImpuestosTrasladados").TrimEnd("0"c).TrimEnd("."c))
        Assert.Equal("IVA", Attr(loEF, "//cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado/@impuesto"))

        ' La cancelación que sigue a una factura es su propio bloque.
        Dim loCA = loBloques(1).Item1
        ' A cancellation's root is Cancelacion, not cfdi:Comprobante, so its folio is read as a
        ' plain attribute.
        Assert.Equal("Cancelacion", loCA.DocumentElement.Name)
        Assert.Equal("15", loCA.DocumentElement.GetAttribute("folio"))

        Dim loEFS = loBloques(2).Item1
        Assert.Equal("Peso", Attr(loEFS, "/cfdi:Comprobante/@Moneda"))
        Assert.Equal("Hidalgo", Attr(loEFS, "/cfdi:Comprobante/cfdi:Emisor/cfdi:ExpedidoEn/@calle"))
        Assert.Equal("Consultoría", Attr(loEFS, "//cfdi:Concepto/@descripcion"))
    End Sub
End Class

Public Class ImportaReglasTests
    ''' <summary>
    ''' Default header amounts, 900.00 + 144.00 = 1044.00; tests below pass it with an altered copy
    ''' to Solicitud as a find-and-replace pair.
    ''' </summary>
    Private Const EF As String = "|900.00|144.00|0|0|0|1044.00|"

    <Fact>
    Public Sub ImportesEIVAContraElEncabezado()
        Dim loEmp = NuevaEmpresaCFDI()
        ' Only the total moves to 1050.00 while 900.00 + 144.00 still make 1044.00, so the header
        ' total disagrees.
        Assert.Contains("El campo 'Total' de la factura no concuerda", Importa(Solicitud(loEmp, EF, "|900.00|144.00|0|0|0|1050.00|", "|CP-123|", "||"))(0).Item2)
        ' IVA 150.00 with total 1050.00 keeps the header self-consistent but no longer matches the
        ' lines' 144.00.
        Assert.Contains("No cuadra el IVA de las partidas", Importa(Solicitud(loEmp, EF, "|900.00|150.00|0|0|0|1050.00|"))(0).Item2)
        Assert.Contains("El Importe de un Concepto es inválido", Importa(Solicitud(loEmp, "Servicio|500.00|500.00", "Servicio|500.00|510.00"))(0).Item2)

        ' Dentro de la tolerancia configurada, la diferencia de IVA se prorratea entre las partidas.
        Dim loConf As New GarveTix.DAL.Configura_DAL
        loConf.setParametroNivelEmpresa(loEmp.EmpresaID, "Tolerancia Diferencia IVA", "0.01")
        loConf.FlushSession()
        ' 144.004 is 0.004 off the lines' 144.00, inside the 0.01 tolerance, so it imports cleanly
        ' and keeps 144.004.
        Dim loBloque = Importa(Solicitud(loEmp, EF, "|900.00|144.004|0|0|0|1044.004|"))(0)
        Assert.Equal("", loBloque.Item2)
        Assert.Equal("144.004", Attr(loBloque.Item1, "//cfdi:Traslado/@importe").TrimEnd("0"c))
        Assert.Equal("144.004", loBloque.Item3("Tot_IVA_TrasladadoInterior"))

        ' La tasa cero guarda su base y su importe de IVA (cero), no la base dos veces.
        loBloque = Importa(Solicitud(loEmp, EF, "|1000.00|72.00|0|0|0|1072.00|", "|100.00|Pronto pago|", "|0.00||", "DF|P2|1|srv|Servicio|500.00|500.00|16|72.00", "DF|P2|1|srv|Servicio|500.00|500.00|0|0.00"))(0)
        Assert.Equal("", loBloque.Item2)
        Assert.Equal("500", loBloque.Item3("Tot_IVA_TrasladadoCeroBase"))
        Assert.Equal("0", loBloque.Item3("Tot_IVA_TrasladadoCero"))
    End Sub

    <Fact>
    Public Sub ErrorDeEncabezadoAntesDeUnaCuentaPredial()
        Dim loEmp = NuevaEmpresaCFDI()
        ' The EF record lacks the payment form while a DF line carries predial account CP-9; the
        ' header error must surface as itself, not as a generic read failure.
        Dim lcErrores = Importa(Archivo("EF|2.0.2|{RFC}|0|PF-12|A||||Contado|100.00|||100.00|16.00|0|0|0|116.00|Efectivo|ingreso||1||0|||||" & vbLf &
            "RE|PEPJ800101AB1|Juan|Hidalgo|5|2|Centro|León||León|Guanajuato|México|37000" & vbLf &
            "DF|1|2|pza|Tornillo|25.00|50.00|16|8.00|0|0|CP-9|S" & vbLf & "DF|2|2|pza|Clavo|25.00|50.00|16|8.00|0|0||S" & vbLf & "FN|", loEmp))(0).Item2
        Assert.Contains("El campo 'Forma de pago' no fué especificado en el registro EF", lcErrores)
        Assert.DoesNotContain("Error al leer el archivo", lcErrores)
    End Sub

    <Fact>
    Public Sub EncabezadoInvalidoDejaElDocumentoVacio()
        Dim loEmp = NuevaEmpresaCFDI()
        ' A wrong format version stops at the header, leaving Item1 an XmlDocument with no root
        ' rather than Nothing.
        Dim loBloque = Importa(Solicitud(loEmp, "EF|2.0.2|", "EF|2.0.1|"))(0)
        Assert.Contains("La versión del formato del archivo no es la requerida.  Versión requerida:2.0.2", loBloque.Item2)
        Assert.Null(loBloque.Item1.DocumentElement)
        loBloque = Importa(Solicitud(loEmp, "{RFC}|0|PF1", "ZZZ999999ZZZ|0|PF1"))(0)
        Assert.Contains("El RFC del Emisor [ZZZ999999ZZZ] no esta registrado en el sistema", loBloque.Item2)
    End Sub

    <Fact>
    Public Sub RegistrosFueraDeOrdenOInvalidos()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim lcIA = "IA|10473807000123|2010/05/01|Nuevo Laredo-2"
        ' Putting an RE record right before the IA record places customs data after the receptor,
        ' which is rejected as out of order.
        Assert.Contains("Registro de información aduanera fuera de orden", Importa(Solicitud(loEmp, lcIA, "RE|XAXX010101000|X|||||||||México|" & vbLf & lcIA))(0).Item2)
        Dim loBloque = Importa(Solicitud(loEmp, lcIA, "XX|1"))(0)
        ' An unknown record type yields no document at all, unlike the bad header above.
        Assert.Null(loBloque.Item1)
        Assert.Contains("Se encontró un registro inválido [XX]", loBloque.Item2)
    End Sub

    <Fact>
    Public Sub ArchivosDosYWindows()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim lcTexto = TextoSolicitud()
        ' The same text in code page 437 and in the system default code page must decode 'Público'
        ' alike.
        For Each loCaso In {Tuple.Create("_DOS.TXT", Encoding.GetEncoding(437)), Tuple.Create("_WIN.TXT", Encoding.Default)}
            Dim loBloque = Importa(Archivo(lcTexto, loEmp, loCaso.Item1, loCaso.Item2))(0)
            Assert.Equal("", loBloque.Item2)
            Assert.Equal("Público en general", Attr(loBloque.Item1, "//cfdi:Receptor/@nombre"))
        Next
    End Sub
End Class

Public Class ImportaFinDeArchivoTests
    <Fact>
    Public Sub UnaCancelacionEnLaUltimaLinea()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim lcTexto = TextoSolicitud()
        ' Cutting before EFS leaves the cancellation on the last line, which must still become its
        ' own block.
        Dim loBloques = Importa(Archivo(lcTexto.Substring(0, lcTexto.IndexOf("EFS|")), loEmp))
        Assert.Equal(2, loBloques.Count)
        Assert.Equal("15", loBloques(1).Item1.DocumentElement.GetAttribute("folio"))
    End Sub
End Class
