Imports GarveTix.BOs
Imports GarveTix.DAL
Imports MireRix_XML

Public Class AsignaFolioTests
    ''' <summary>
    ''' Imports a request built for the company, takes the first block, fails the test if its error
    ''' text is not empty, and returns its document.
    ''' </summary>
    Private Function Documento(ByVal toEmp As Empresa, ParamArray tcCambios() As String) As Xml.XmlDocument
        Dim loBloque = Importa(Solicitud(toEmp, tcCambios))(0)
        Assert.Equal("", loBloque.Item2)
        Return loBloque.Item1
    End Function

    <Fact>
    Public Sub FoliosConsecutivosYFecha()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim lcErrores = ""
        Dim loDoc1 = Documento(loEmp), loDoc2 = Documento(loEmp)
        Assert.Equal(1D, CFDIs.AsignaFolio(loDoc1, loEmp.EmpresaID, 0, Folios_DAL.eTipo_CFD.Factura, lcErrores))
        Assert.Equal(2D, CFDIs.AsignaFolio(loDoc2, loEmp.EmpresaID, 0, Folios_DAL.eTipo_CFD.Factura, lcErrores))
        Assert.Equal("", lcErrores)
        Assert.Equal("2", loDoc2.DocumentElement.GetAttribute("folio"))
        Assert.Equal("A", loDoc2.DocumentElement.GetAttribute("serie"))
        Dim ldFecha = Date.Parse(loDoc2.DocumentElement.GetAttribute("fecha"))
        Assert.True(Math.Abs((ldFecha - Now).TotalMinutes) < 5)
    End Sub

    <Fact>
    Public Sub SerieAgotadaDejaElDocumentoIgual()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim loDoc = Documento(loEmp, "|PF1|A|", "|PF1|C|")
        Dim lcAntes = loDoc.OuterXml, lcErrores = ""
        Assert.Equal(0D, CFDIs.AsignaFolio(loDoc, loEmp.EmpresaID, 0, Folios_DAL.eTipo_CFD.Factura, lcErrores))
        Assert.Contains("No existen folios activos para la serie [C]", lcErrores)
        Assert.Equal(lcAntes, loDoc.OuterXml)
    End Sub

    <Fact>
    Public Sub SinSerieTomaLaDeLaSucursal()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim loDoc = Documento(loEmp, "|PF1|A|", "|PF1||")
        Assert.False(loDoc.DocumentElement.HasAttribute("serie"))
        Dim lcErrores = ""
        Assert.Equal(1D, CFDIs.AsignaFolio(loDoc, loEmp.EmpresaID, 1, Folios_DAL.eTipo_CFD.Factura, lcErrores))
        Assert.Equal("B", loDoc.DocumentElement.GetAttribute("serie"))
    End Sub

    <Fact>
    Public Sub LaFechaNoRetrocedeDeLaUltimaFactura()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim ldUltima = Today.AddDays(3).AddHours(9)
        Dim loDal As New Factura_DAL
        loDal.Save(New Factura With {.EmpresaID = loEmp.EmpresaID, .Serie = "Z", .Folio = 1, .FechaHora = ldUltima, .PreFactura = ""})
        ' The flush lets AsignaFolio's query see the factura just saved.
        loDal.FlushSession()
        Dim loDoc = Documento(loEmp), lcErrores = ""
        CFDIs.AsignaFolio(loDoc, loEmp.EmpresaID, 0, Folios_DAL.eTipo_CFD.Factura, lcErrores)
        Assert.Equal(ldUltima.ToString("yyyy-MM-ddTHH:mm:ss"), loDoc.DocumentElement.GetAttribute("fecha"))
    End Sub

    <Fact>
    Public Sub PeriodoDeFacturacionConfigurado()
        Dim loEmp = NuevaEmpresaCFDI()
        Dim loConf As New Configura_DAL
        loConf.setParametroNivelEmpresa(loEmp.EmpresaID, "Periodo de Facturación", "2010/3")
        loConf.FlushSession()
        ' Otro mes del mismo año: al último día del periodo, 20:01:21.
        Assert.Equal(#3/31/2010 8:01:21 PM#, CFDIs.ValidaFecha(loEmp.EmpresaID, #5/20/2010 10:00:00 AM#))
        ' Dentro del periodo, la fecha se queda.
        Assert.Equal(#3/15/2010 10:00:00 AM#, CFDIs.ValidaFecha(loEmp.EmpresaID, #3/15/2010 10:00:00 AM#))
        ' Una factura posterior al cierre del periodo gana, tres segundos después.
        loConf.Save(New Factura With {.EmpresaID = loEmp.EmpresaID, .Serie = "Z", .Folio = 1, .FechaHora = #4/2/2010 9:00:00 AM#, .PreFactura = ""})
        ' Without the flush, ValidaFecha would not see the April factura and would return the end
        ' of the period.
        loConf.FlushSession()
        Assert.Equal(#4/2/2010 9:00:03 AM#, CFDIs.ValidaFecha(loEmp.EmpresaID, #5/20/2010 10:00:00 AM#))
    End Sub
End Class
