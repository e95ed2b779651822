Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports GarveTix.BOs
Imports GarveTix.DAL
Imports MireRix_XML

Public Class SelloTests
    ''' <summary>
    ''' The test certificate and private key are read once per class from the Data folder beside the
    ''' test binaries.
    ''' </summary>
    Private Shared ReadOnly paCer As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "prueba.cer"))
    Private Shared ReadOnly paKey As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "prueba.key"))
    ''' <summary>
    ''' Serial expected for that certificate, both as noCertificado and as the serial GeneraSello
    ''' returns.
    ''' </summary>
    Private Const SERIE As String = "20001000000100003992"

    Sub New()
        ' xUnit builds a new instance per test, so this turns the component back on after
        ' SinLicenciaNoSella locks it.
        Chilkat.Rsa.TestUnlocked = True
    End Sub

    ''' <summary>A company whose main branch holds the test certificate (CertID 1) with this password.</summary>
    Private Function EmpresaConCertificado(Optional ByVal tcPwd As String = "12345678a") As Empresa
        Dim loEmp = NuevaEmpresaCFDI()
        Dim loDal As New Certificados_DAL
        ' Valid from a year ago to a year ahead, so signing dates around today fall inside it.
        loDal.Save(New Certificados With {.EmpresaID = loEmp.EmpresaID, .CertID = 1, .VigenciaInicio = Today.AddYears(-1), .VigenciaFin = Today.AddYears(1),
            .nStatus = 1, .Certificado = paCer, .LlavePrivada = paKey, .LlavePrivadaPwd = tcPwd})
        Dim loMatriz = New Sucursal_DAL().GetById(loEmp.EmpresaID, 0)
        ' Branch 0 is the main branch; its CertID is what branches without their own certificate
        ' fall back on.
        loMatriz.CertID = 1
        loDal.Update(loMatriz)
        loDal.FlushSession() : loDal.CloseSession()
        Return loEmp
    End Function

    Private Function Verifica(ByVal tcTexto As String, ByVal tcSello As String, ByVal tcHash As String) As Boolean
        ' Only the certificate's public key is used, so a passing check ties the seal to the
        ' stored private key.
        Dim loRsa = CType(New X509Certificate2(paCer).PublicKey.Key, RSACryptoServiceProvider)
        ' The text is hashed as UTF-8, so accented input like 'ñandú' only verifies if it was
        ' signed as UTF-8 too.
        Return loRsa.VerifyData(Encoding.UTF8.GetBytes(tcTexto), tcHash, Convert.FromBase64String(tcSello))
    End Function

    <Fact>
    Public Sub SellaUnDocumentoImportadoConFolio()
        Dim loEmp = EmpresaConCertificado()
        Dim loDoc = Importa(Solicitud(loEmp))(0).Item1
        Dim lcErrores = "", lcCadena = "", lnCertID = 0
        ' The folio is assigned before sealing because it must appear in the signed chain, checked
        ' below.
        CFDIs.AsignaFolio(loDoc, loEmp.EmpresaID, 0, Folios_DAL.eTipo_CFD.Factura, lcErrores)
        ' It returns the seal, fills lcCadena with the signed chain and lnCertID with the
        ' certificate used, and writes sello, noCertificado and certificado onto the root.
        Dim lcSello = CFDIs.GeneraSello(loDoc, lcCadena, loEmp.RFC, 0, lnCertID, lcErrores)
        Assert.Equal("", lcErrores)
        Assert.Equal(1, lnCertID)
        Assert.Equal(lcSello, loDoc.DocumentElement.GetAttribute("sello"))
        Assert.Equal(SERIE, loDoc.DocumentElement.GetAttribute("noCertificado"))
        Assert.Equal(Convert.ToBase64String(paCer), loDoc.DocumentElement.GetAttribute("certificado"))
        Assert.Contains("|" & loDoc.DocumentElement.GetAttribute("folio") & "|", lcCadena)
        ' The imported document's seal verifies with SHA-1.
        Assert.True(Verifica(lcCadena, lcSello, "SHA1"))
        Assert.Equal("", New CFDIs().ValidaComprobante(loDoc))
    End Sub

    <Fact>
    Public Sub SelloDirecto()
        Dim lcSerie = "", lcError = ""
        ' This overload signs raw text with key bytes and password and takes the hash name as a
        ' string, here lowercase 'md5'.
        Dim lcSello = CFDIs.GeneraSello("||3.0|A|1|ñandú||", paKey, "12345678a", paCer, lcSerie, lcError, "md5")
        Assert.Equal("", lcError)
        Assert.Equal(SERIE, lcSerie)
        Assert.True(Verifica("||3.0|A|1|ñandú||", lcSello, "MD5"))
        ' Changing one field of the chain must make the same seal fail.
        Assert.False(Verifica("||3.0|A|2|ñandú||", lcSello, "MD5"))
    End Sub

    <Fact>
    Public Sub SinLicenciaNoSella()
        Chilkat.Rsa.TestUnlocked = False
        Dim lcSerie = "", lcError = ""
        ' With the component locked, an empty seal and a message in lcError come back instead of
        ' an exception.
        Assert.Equal("", CFDIs.GeneraSello("||x||", paKey, "12345678a", paCer, lcSerie, lcError, "sha-1"))
        Assert.Contains("Problemas al activar componente de encripción", lcError)
    End Sub

    <Fact>
    Public Sub CertificadoPorEmpresaYSucursal()
        Dim loEmp = EmpresaConCertificado()
        Dim lcB64 = "", lcSerie = "", lnCertID = 0, lcError = ""
        ' La sucursal 1 no tiene certificado propio: usa el de la matriz.
        Dim lcSello = CFDIs.GeneraSello("||uno||", loEmp.RFC, 1, lcB64, lcSerie, lnCertID, lcError, #2/1/2011#)
        Assert.Equal("", lcError)
        Assert.True(Verifica("||uno||", lcSello, "SHA1"))
        ' Antes de 2011 se firma con MD5.
        lcSello = CFDIs.GeneraSello("||uno||", loEmp.RFC, 1, lcB64, lcSerie, lnCertID, lcError, #12/31/2010#)
        Assert.True(Verifica("||uno||", lcSello, "MD5"))

        ' An unknown RFC gives an empty seal and this exact message.
        Assert.Equal("", CFDIs.GeneraSello("||uno||", "XXX010101XXX", 0, lcB64, lcSerie, lnCertID, lcError, Today))
        Assert.Equal("El RFC no existe o no está activo", lcError)

        Dim loDal As New Sucursal_DAL
        Dim loMatriz = loDal.GetById(loEmp.EmpresaID, 0)
        loMatriz.CertID = 0
        loDal.Update(loMatriz) : loDal.FlushSession()
        ' Cleared so the exact-match assertion below sees only this call's message.
        lcError = ""
        Assert.Equal("", CFDIs.GeneraSello("||uno||", loEmp.RFC, 1, lcB64, lcSerie, lnCertID, lcError, Today))
        ' With the main branch unassigned, branch 1 has no certificate to fall back on.
        Assert.Equal("No se ha asignado certificado a la sucursal matriz", lcError)
    End Sub

    <Fact>
    Public Sub ContrasenaIncorrectaConservaElMensaje()
        Dim loEmp = EmpresaConCertificado("otra")
        Dim lcB64 = "", lcSerie = "", lnCertID = 0, lcError = ""
        ' Por el camino MD5 (antes de 2011) y por el SHA-1.
        Assert.Equal("", CFDIs.GeneraSello("||uno||", loEmp.RFC, 0, lcB64, lcSerie, lnCertID, lcError, #12/31/2010#))
        Assert.Contains("Problemas al importar llave privada", lcError)
        lcError = ""
        Assert.Equal("", CFDIs.GeneraSello("||uno||", loEmp.RFC, 0, lcB64, lcSerie, lnCertID, lcError, Today))
        Assert.Contains("Problemas al importar llave privada", lcError)
    End Sub
End Class
