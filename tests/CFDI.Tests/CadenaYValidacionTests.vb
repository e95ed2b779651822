Imports System.Xml
Imports MireRix_XML

Public Class CadenaYValidacionTests
    <Fact>
    Public Sub CadenaOriginalDeUnDocumentoImportado()
        Dim loEmp = NuevaEmpresaCFDI()
        ' Segundo concepto sin descuento en el encabezado y con retenciones de IVA e ISR.
        Dim loDoc = Importa(Solicitud(loEmp, "|1000.00|100.00|Pronto pago|900.00|144.00|0|0|0|1044.00|", "|1000.00|0||1000.00|152.00|0|10.00|5.00|1137.00|",
                                      "Tornillo|250.00|500.00|16|72.00", "Tornillo|250.00|500.00|16|80.00"))(0)
        Assert.Equal("", loDoc.Item2)
        ' GeneraCadenaOriginal takes the XML as text, not as an XmlDocument.
        Dim lcCadena = CFDIs.GeneraCadenaOriginal(loDoc.Item1.OuterXml)
        ' Values are joined by | between a leading and a trailing ||, and omitted attributes leave
        ' no empty field. The total retained is 10.00 + 5.00 = 15.00, and the 152.00 transfer is
        ' followed by its total, also 152.00.
        Assert.Equal("||3.0|A|2010-05-20T10:00:00|ingreso|Pago en una sola exhibición|Contado|1000.00|1137.00|" &
                     loEmp.RFC & "|" & loEmp.Nombre & "|Reforma|1|Centro|León|Guanajuato|México|37000|" &
                     "XAXX010101000|Público en general|Juárez|10|Centro|Frente al jardín|León|Guanajuato|México|37000|" &
                     "2|pza|P1|Tornillo|250.00|500.00|CP-123|" &
                     "1|srv|P2|Servicio|500.00|500.00|1|pza|PZ-1|Pieza|100.00|100.00|10473807000123|2010-05-01|NUEVO LAREDO|" &
                     "IVA|10.00|ISR|5.00|15.00|IVA|16|152.00|152.00||", lcCadena)

        ' Con descuento: el valor aparece tras el subtotal.
        lcCadena = CFDIs.GeneraCadenaOriginal(Importa(Solicitud(loEmp))(0).Item1.OuterXml)
        ' When a discount is present, 100.00 sits between the subtotal 1000.00 and the total
        ' 1044.00.
        Assert.StartsWith("||3.0|A|2010-05-20T10:00:00|ingreso|Pago en una sola exhibición|Contado|1000.00|100.00|1044.00|", lcCadena)
    End Sub

    <Fact>
    Public Sub CadenaOriginalDelTimbre()
        Dim lcXml = "<tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" version=""1.0"" UUID=""ad662d33-6934-459c-a128-bdf0393e0f44"" " &
                    "FechaTimbrado=""2011-02-01T10:00:00"" selloCFD=""  abc  def "" noCertificadoSAT=""20001000000100003992"" selloSAT=""xyz""/>"
        Assert.Equal("||1.0|ad662d33-6934-459c-a128-bdf0393e0f44|2011-02-01T10:00:00|abc def|20001000000100003992||", CFDIs.GeneraCadenaOriginalSAT(lcXml))
    End Sub

    <Fact>
    Public Sub ValidaComprobante()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim loBloques = Importa(Solicitud(loEmp))
        Dim loValidador As New CFDIs
        Assert.Equal("", loValidador.ValidaComprobante(loBloques(0).Item1))
        Assert.Equal("", loValidador.ValidaComprobante(loBloques(2).Item1))

        Dim loDoc = loBloques(0).Item1
        loDoc.DocumentElement.RemoveAttribute("formaDePago")
        Assert.Contains("formaDePago", loValidador.ValidaComprobante(loDoc))
        loDoc = loBloques(2).Item1
        loDoc.DocumentElement.SetAttribute("tipoDeComprobante", "donativo")
        Assert.Contains("Error al validar XML", loValidador.ValidaComprobante(loDoc))
        Assert.StartsWith("Error en formato de archivo XML.", loValidador.ValidaComprobante("esto no es XML"))
    End Sub
End Class
