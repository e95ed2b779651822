Imports GarveTix.BOs
Imports GarveTix.DAL
Imports GarveTix.myShared.NH_DAL

''' <summary>
''' The tests in this class write, then call FlushSession and CloseSession before reading, so each
''' assert reads back what was flushed to the database rather than an object still held by the
''' writing session.
''' </summary>
Public Class SesionesTests
    <Fact>
    Public Sub SaveUpdateDeleteYGetAll()
        Dim loDal As New DAL_Generic
        Dim lnEmp = NuevaEmpresaID()
        loDal.Save(New CondicionPago With {.EmpresaID = lnEmp, .CondicionID = 1, .Nombre = "Contado"})
        loDal.FlushSession() : loDal.CloseSession()
        ' GetAll takes no filter, so the EmpresaID predicate narrows it to the row saved above;
        ' Single fails the test on zero or several matches.
        Dim loCond = loDal.GetAll(Of CondicionPago)().Single(Function(c) c.EmpresaID = lnEmp)
        loCond.Nombre = "Crédito"
        loDal.Update(loCond) : loDal.FlushSession() : loDal.CloseSession()
        ' The composite key (company, condition 1) must return the name changed through Update on
        ' an object loaded in an earlier, now closed session.
        Assert.Equal("Crédito", New CondicionPago_DAL().GetById(lnEmp, 1).Nombre)
        loDal.Delete(New CondicionPago_DAL().GetById(lnEmp, 1)) : loDal.FlushSession() : loDal.CloseSession()
        ' After Delete and flush, GetById for the missing key is expected to give Nothing rather
        ' than throw.
        Assert.Null(New CondicionPago_DAL().GetById(lnEmp, 1))
    End Sub

    <Fact>
    Public Sub TransactionBlockConfirmaSoloSiEsValido()
        ' The first block sets IsValid before it ends and the second never does. The final assert
        ' expects only the first row, so ending a block without IsValid must discard its writes.
        Dim loDal As New DAL_Generic
        Dim lnEmp = NuevaEmpresaID()
        Using loTb As New TransactionBlock
            loDal.Save(New CondicionPago With {.EmpresaID = lnEmp, .CondicionID = 1, .Nombre = "Confirmada"})
            loTb.IsValid = True
        End Using
        Using loTb As New TransactionBlock
            loDal.Save(New CondicionPago With {.EmpresaID = lnEmp, .CondicionID = 2, .Nombre = "Revertida"})
            ' The flush sends the insert inside the open block, yet the row must still be gone
            ' once the block ends without IsValid.
            loDal.FlushSession()
        End Using
        loDal.CloseSession()
        Dim loLeidas = loDal.GetAll(Of CondicionPago)().Where(Function(c) c.EmpresaID = lnEmp).ToList()
        Assert.Equal({"Confirmada"}, loLeidas.Select(Function(c) c.Nombre).ToArray())
    End Sub
End Class

Public Class EmpresasTests
    <Fact>
    Public Sub EmpresaYSucursales()
        Dim loEmp = NuevaEmpresa()
        ' ModalidadRetenciones is set on the loaded company and written back with Update. The
        ' assert further down reads it back through ModalidadRetenciones(EmpresaID) instead of the
        ' object.
        loEmp.ModalidadRetenciones = 2
        Dim loDal As New Empresa_DAL
        loDal.Update(loEmp)
        ' Branch 3 carries IVAZonaFrontera = True. GetCalculoZonaFrontera must give True for it
        ' and False for branch 0.
        loDal.Save(New Sucursal With {.EmpresaID = loEmp.EmpresaID, .SucursalID = 3, .Nombre = "Norte", .Status = 1, .IVAZonaFrontera = True})
        loDal.FlushSession() : loDal.CloseSession()

        Assert.Equal(loEmp.Nombre, loDal.GetById(loEmp.EmpresaID).Nombre)
        Assert.Equal(loEmp.EmpresaID, loDal.GetByRFC(loEmp.RFC).EmpresaID)
        Assert.Equal(loEmp.EmpresaID, loDal.GetByCodigo(loEmp.Codigo).EmpresaID)
        Assert.Contains(loDal.GetAllLikeNombre(loEmp.Nombre), Function(e) e.EmpresaID = loEmp.EmpresaID)
        ' The check is >= rather than =, which leaves room for companies with higher ids than this
        ' one.
        Assert.True(loDal.GetLastID() >= loEmp.EmpresaID)
        Assert.Equal(2, loDal.ModalidadRetenciones(loEmp.EmpresaID))
        ' Math.Abs lets the server clock run up to five minutes ahead of or behind the local Now.
        Assert.True(Math.Abs((loDal.GetServerDateTime() - Now).TotalMinutes) < 5)

        Dim loSuc As New Sucursal_DAL
        Assert.Equal("Norte", loSuc.GetById(loEmp.EmpresaID, 3).Nombre)
        ' The count expects 1 after saving branch 3, and GetLastID expects 3, the id just saved.
        Assert.Equal(1, loSuc.GetCountSucursalesByEmpresa(loEmp.EmpresaID))
        Assert.Equal(3, loSuc.GetLastID(loEmp.EmpresaID))
        Assert.True(loSuc.GetCalculoZonaFrontera(loEmp.EmpresaID, 3))
        Assert.False(loSuc.GetCalculoZonaFrontera(loEmp.EmpresaID, 0))
    End Sub
End Class

Public Class CertificadosTests
    <Fact>
    Public Sub ActivosSoloVigentesHoyConStatus()
        Dim loDal As New Certificados_DAL
        Dim lnEmp = NuevaEmpresaID()
        ' There are four certificates. Certificate 1 expired yesterday, 2 is current, 3 is current
        ' with nStatus 0, and 4 starts and ends today.
        loDal.Save(New Certificados With {.EmpresaID = lnEmp, .CertID = 1, .VigenciaInicio = Today.AddYears(-2), .VigenciaFin = Today.AddDays(-1), .nStatus = 1})
        loDal.Save(New Certificados With {.EmpresaID = lnEmp, .CertID = 2, .VigenciaInicio = Today.AddDays(-1), .VigenciaFin = Today.AddYears(1), .nStatus = 1})
        loDal.Save(New Certificados With {.EmpresaID = lnEmp, .CertID = 3, .VigenciaInicio = Today.AddDays(-1), .VigenciaFin = Today.AddYears(1), .nStatus = 0})
        loDal.Save(New Certificados With {.EmpresaID = lnEmp, .CertID = 4, .VigenciaInicio = Today, .VigenciaFin = Today, .nStatus = 1})
        loDal.FlushSession() : loDal.CloseSession()

        ' Only 2 and 4 count as active. The past VigenciaFin drops 1 and nStatus 0 drops 3, while
        ' 4 shows that a range both starting and ending today is active, so today is inclusive at
        ' both ends.
        Assert.Equal({2, 4}, loDal.GetActivesByEmpresa(lnEmp).Select(Function(c) c.CertID).ToArray())
        Assert.Equal(4, loDal.GetByEmpresa(lnEmp).Count)
        Assert.Equal(1, loDal.GetFirstCertIDByEmpresaID(lnEmp))
        Assert.Equal(4, loDal.GetLastCertIDByEmpresaID(lnEmp))
        ' Navigation ignores status: after 2 comes 3 although it is inactive, before 2 comes 1,
        ' and after the last id (4) the result is 0.
        Assert.Equal(3, loDal.GetNextCertIDByEmpresaID(lnEmp, 2))
        Assert.Equal(1, loDal.GetPreviousByEmpresaID(lnEmp, 2))
        Assert.Equal(0, loDal.GetNextCertIDByEmpresaID(lnEmp, 4))
    End Sub
End Class

Public Class FoliosTests
    <Fact>
    Public Sub IncrementaFolioBySerieEntregaConsecutivos()
        ' The asserts expect serie A of this company to hand out folios 1 and 2 and then run out.
        ' They also expect approval number 77 and year 2010, returned through the ByRef arguments.
        Dim loEmp = NuevaEmpresa("A", 2)
        Dim loDal As New Folios_DAL
        Dim lnAprob As Decimal, lnAno As Short, lcError As String = "", ldFecha As Date
        ' IncrementaFolioBySerie returns the folio and fills lnAprob, lnAno, lcError and ldFecha
        ' ByRef. ldFecha must be close to the current time.
        Assert.Equal(1D, loDal.IncrementaFolioBySerie(loEmp.EmpresaID, "A", lnAprob, lnAno, lcError, ldFecha))
        Assert.Equal(77D, lnAprob)
        Assert.Equal(2010S, lnAno)
        Assert.True(Math.Abs((ldFecha - Now).TotalMinutes) < 5)
        Assert.Equal(2D, loDal.IncrementaFolioBySerie(loEmp.EmpresaID, "A", lnAprob, lnAno, lcError, ldFecha))
        Assert.Equal("", lcError)

        ' Agotado: 0, el mensaje, y el rango queda como estaba.
        Assert.Equal(0D, loDal.IncrementaFolioBySerie(loEmp.EmpresaID, "A", lnAprob, lnAno, lcError, ldFecha))
        Assert.Contains("No existen folios activos para la serie [A]", lcError)
        ' On exhaustion the approval number is reset to 0, not left at the 77 of the earlier
        ' calls.
        Assert.Equal(0D, lnAprob)
        loDal.CloseSession()
        ' The key's third part is FolioInicial 1. The stored SiguienteFolio is 3, one past the
        ' last folio handed out, so the failed third call did not move it, and the exhausted range
        ' no longer shows as active.
        Assert.Equal(3D, loDal.GetById(loEmp.EmpresaID, "A", 1).SiguienteFolio)
        Assert.Empty(loDal.getActiveByEmpresa(loEmp.EmpresaID))

        lcError = ""
        ' A serie with no range returns 0, and the message names the serie in brackets.
        Assert.Equal(0D, loDal.IncrementaFolioBySerie(loEmp.EmpresaID, "ZZ", lnAprob, lnAno, lcError, ldFecha))
        Assert.Contains("[ZZ]", lcError)
    End Sub

    <Fact>
    Public Sub IncrementaFolioFueraDeRangoRevierteElIncremento()
        Dim loEmp = NuevaEmpresa("R", 10)
        Dim loDal As New Folios_DAL
        ' Un rango cuyo siguiente folio está por debajo del inicial: el folio calculado cae fuera.
        loDal.Save(New Folios With {.EmpresaID = loEmp.EmpresaID, .Serie = "B", .FolioInicial = 50, .FolioFinal = 60, .SiguienteFolio = 10, .nStatus = 1})
        loDal.FlushSession()
        Dim lnAprob As Decimal, lnAno As Short, lcError As String = "", ldFecha As Date
        ' SiguienteFolio 10 lies below the 50..60 range, so the call returns 0, the message names
        ' serie B, and the key 50 read after closing the session still shows 10 rather than 11.
        Assert.Equal(0D, loDal.IncrementaFolioBySerie(loEmp.EmpresaID, "B", lnAprob, lnAno, lcError, ldFecha))
        Assert.Contains("fuera del rango permitido [B]", lcError)
        loDal.CloseSession()
        Assert.Equal(10D, loDal.GetById(loEmp.EmpresaID, "B", 50).SiguienteFolio)
    End Sub

    <Fact>
    Public Sub IncrementaFolioBySucursalIDUsaLaSerieDeLaSucursal()
        Dim loEmp = NuevaEmpresa("S,control")
        Dim loDal As New Folios_DAL
        loDal.Save(New Folios With {.EmpresaID = loEmp.EmpresaID, .Serie = "S", .FolioInicial = 10, .FolioFinal = 20, .SiguienteFolio = 10, .nStatus = 1})
        ' Branch 1 takes its serie from "*" instead of a fixed name, while branch 0 is resolved
        ' through the company's own setup.
        loDal.Save(New Sucursal With {.EmpresaID = loEmp.EmpresaID, .SucursalID = 1, .Nombre = "Gen", .Status = 1, .SerieFactura = "*"})
        loDal.FlushSession()
        Dim lcSerie As String = "", lnAprob As Decimal, lnAno As Short, lcError As String = "", ldFecha As Date
        ' For branch 0 the call returns 10, the first folio of the S range, and reports serie "S"
        ' through the ByRef lcSerie.
        Assert.Equal(10D, loDal.IncrementaFolioBySucursalID(loEmp.EmpresaID, 0, Folios_DAL.eTipo_CFD.NotaCredito, lcSerie, lnAprob, lnAno, lcError, ldFecha))
        Assert.Equal("S", lcSerie)
        ' "*": la primera serie activa (en orden de serie), con o sin filtro de modalidad.
        Assert.Equal(1D, loDal.IncrementaFolioBySucursalID(loEmp.EmpresaID, 1, Folios_DAL.eTipo_CFD.Factura, lcSerie, lnAprob, lnAno, lcError, ldFecha, 1))
        Assert.Equal("S,control", lcSerie)
        ' Modalidad filter 4 leaves no active serie for branch 1, so the call returns 0 and the
        ' message names the branch.
        Assert.Equal(0D, loDal.IncrementaFolioBySucursalID(loEmp.EmpresaID, 1, Folios_DAL.eTipo_CFD.Factura, lcSerie, lnAprob, lnAno, lcError, ldFecha, 4))
        Assert.Contains("No existen series activas para la sucursal [1]", lcError)
        ' An unknown branch returns 0 with its id in brackets.
        Assert.Equal(0D, loDal.IncrementaFolioBySucursalID(loEmp.EmpresaID, 9, Folios_DAL.eTipo_CFD.Factura, lcSerie, lnAprob, lnAno, lcError, ldFecha))
        Assert.Contains("No existe la sucursal [9]", lcError)
    End Sub

    <Fact>
    Public Sub VerificacionesDeRangosContraFacturas()
        Dim loEmp = NuevaEmpresa("V")
        Dim loDal As New Folios_DAL
        ' Invoices of serie V with folios 5, 10 and 50 are what the range checks below count.
        For Each lnFolio In {5D, 10D, 50D}
            loDal.Save(New Factura With {.EmpresaID = loEmp.EmpresaID, .Serie = "V", .Folio = lnFolio, .FechaHora = Now})
        Next
        loDal.FlushSession()
        Dim lnCant As Integer
        ' With the pairs 1..100 and 20..100 the call returns True and counts 2, which matches
        ' folios 5 and 10 falling below 20. With 60..100 as the first pair it returns False and 0.
        Assert.True(loDal.VerificaDescobijoFoliosEnNuevoRango(loEmp.EmpresaID, "V", 1, 100, 20, 100, lnCant))
        Assert.Equal(2, lnCant)
        Assert.False(loDal.VerificaDescobijoFoliosEnNuevoRango(loEmp.EmpresaID, "V", 60, 100, 20, 100, lnCant))
        Assert.Equal(0, lnCant)
        ' 1..10 takes in folios 5 and 10, giving a count of 2, while 11..49 holds none, giving
        ' False.
        Assert.True(loDal.VerificaDescobijoFoliosBySerie(loEmp.EmpresaID, "V", 1, 10, lnCant))
        Assert.Equal(2, lnCant)
        Assert.False(loDal.VerificaDescobijoFoliosEnRango(loEmp.EmpresaID, "V", 11, 49, lnCant))
        ' VerificaFolios gives 1 for 0..150 even though all three folios lie inside it, so its
        ' result is not a count. It is 1 when folio 50 lies in range and 0 for 101..150.
        Assert.Equal(1, loDal.VerificaFolios(loEmp.EmpresaID, "V", 50, 150))
        Assert.Equal(0, loDal.VerificaFolios(loEmp.EmpresaID, "V", 101, 150))
        Assert.Equal(1, loDal.VerificaFolios(loEmp.EmpresaID, "V", 0, 150))
        Assert.Equal(3, loDal.GetCountFacturasByEmpresa(loEmp.EmpresaID))
    End Sub

    <Fact>
    Public Sub ContrasenaDeTimbradoIdaYVuelta()
        Dim loFolios As New Folios
        ' The stored TimbradoContrasena must differ from the plain text and must round-trip
        ' through getTimbradoContrasena, the non-ASCII é included.
        loFolios.setTimbradoContrasena("sécreto")
        Assert.NotEqual("sécreto", loFolios.TimbradoContrasena)
        Assert.Equal("sécreto", loFolios.getTimbradoContrasena())
        ' Los dos BOs comparten IV y llave.
        Dim loSinFolio As New Folios_SinFolio With {.TimbradoContrasena = loFolios.TimbradoContrasena}
        Assert.Equal("sécreto", loSinFolio.getTimbradoContrasena())
    End Sub

    <Fact>
    Public Sub FoliosSinFolio()
        Dim loEmp = NuevaEmpresa("T")
        Dim loDal As New Folios_SinFolio_DAL
        ' Serie T has a Folios_SinFolio range 101..200 with modalidad 0 and a Folios range
        ' 201..300 with modalidad 3.
        loDal.Save(New Folios_SinFolio With {.EmpresaID = loEmp.EmpresaID, .Serie = "T", .FolioInicial = 101, .FolioFinal = 200, .ModalidadComprobante = 0, .nStatus = 1})
        loDal.Save(New Folios With {.EmpresaID = loEmp.EmpresaID, .Serie = "T", .FolioInicial = 201, .FolioFinal = 300, .ModalidadComprobante = 3, .nStatus = 1})
        loDal.FlushSession() : loDal.CloseSession()
        Assert.Equal(101D, loDal.GetById(loEmp.EmpresaID, "T", 101).FolioInicial)
        ' GetBySerie returns a single row for T although both ranges share the serie.
        Assert.Single(loDal.GetBySerie(loEmp.EmpresaID, "T"))
        Assert.Equal(1, loDal.getCantRangosAdicionales(loEmp.EmpresaID, "T", 1))
        Assert.Equal(1, loDal.getModalidadBySerie(loEmp.EmpresaID, "T"))
        ' A serie with no range gives 255, while T gives 1.
        Assert.Equal(255, loDal.getModalidadBySerie(loEmp.EmpresaID, "NO"))
    End Sub
End Class

Public Class ConfiguraTests
    <Fact>
    Public Sub ParametrosPorNivelComoTextoYBytes()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New Configura_DAL
        ' The name carries the company id because the general and computer levels take no company,
        ' so the name alone keeps these rows apart from other companies' runs.
        Dim lcNombre = "Prueba " & lnEmp
        loDal.setParametroNivelGeneral(lcNombre, "general")
        loDal.setParametroNivelEmpresa(lnEmp, lcNombre, "empresa")
        loDal.setParametroNivelSucursal(lnEmp, 2, lcNombre, "sucursal")
        loDal.setParametroNivelEmpresaBytes(lnEmp, lcNombre & " b", {1, 2, 3})
        loDal.setParametroNivelEstaComputadora(lcNombre, "equipo")
        loDal.setParametroNivelEstaComputadoraBytes(lcNombre & " b", {4, 5})
        loDal.FlushSession() : loDal.CloseSession()

        Assert.Equal("general", loDal.getParametroNivelGeneral(lcNombre))
        Assert.Equal("empresa", loDal.getParametroNivelEmpresa(lnEmp, lcNombre))
        Assert.Equal("sucursal", loDal.getParametroNivelSucursal(lnEmp, 2, lcNombre))
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, loDal.getParametroNivelEmpresaBytes(lnEmp, lcNombre & " b"))
        Assert.Equal("equipo", loDal.getParametroNivelEstaComputadora(lcNombre))
        Assert.Equal({CByte(4), CByte(5)}, loDal.getParametroNivelEstaComputadoraBytes(lcNombre & " b"))
        ' Un valor de más de 2.3 MB se lee completo.
        Dim laGrande(2400000) As Byte : laGrande(2400000) = 7
        ' laGrande(2400000) declares 2,400,001 bytes. Setting the last one to 7 makes the
        ' comparison fail if the stored or read value is cut short.
        loDal.setParametroNivelEstaComputadoraBytes(lcNombre & " g", laGrande)
        Assert.Equal(laGrande, loDal.getParametroNivelEstaComputadoraBytes(lcNombre & " g"))

        ' Lo que no existe: texto vacío, Nothing en bytes de la base, arreglo vacío en el equipo.
        loDal.setParametroNivelGeneral(lcNombre, "otro") : loDal.FlushSession()
        ' Setting an existing general name again replaces its value instead of adding a second
        ' one.
        Assert.Equal("otro", loDal.getParametroNivelGeneral(lcNombre))
        Assert.Equal("", loDal.getParametroNivelSucursal(lnEmp, 5, lcNombre))
        Assert.Null(loDal.getParametroNivelGeneralBytes("No existe " & lnEmp))
        Assert.Empty(loDal.getParametroNivelEstaComputadoraBytes("No existe " & lnEmp))
        Assert.Equal("", loDal.getParametroNivelEstaComputadora("No existe " & lnEmp))
    End Sub
End Class
