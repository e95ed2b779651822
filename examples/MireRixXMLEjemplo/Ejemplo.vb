Imports System.IO
Imports System.Xml
Imports GarveTix.BOs
Imports GarveTix.DAL
Imports MireRix_XML

''' <summary>
''' Reads a request file against the database of GarveTixEjemplo and, for each block, prints its
''' errors, or assigns serie, folio and date, seals and validates it and prints the XML and its
''' original string. The first time, the certificate shipped beside the program (ejemplo.cer,
''' ejemplo.key, password "ejemplo") is registered for the emitting company.
''' </summary>
Module Ejemplo
    Function Main(ByVal tcArgs() As String) As Integer
        If tcArgs.Length < 1 Then
            Console.WriteLine("Uso: MireRixXMLEjemplo.exe archivo_de_solicitud_UTF8.TXT")
            Return 1
        End If

        Dim loReader As StreamReader = Nothing
        Dim lcLinea As String = Nothing
        Dim lnBloque As Integer = 0
        Do
            Dim lcErrores As String = "", laCamposLibres As String() = Nothing, llSimplificado As Boolean = False
            Dim loPares As Specialized.NameValueCollection = Nothing
            Dim loConceptos As List(Of ComprobanteConceptoExt_cfdv3) = Nothing
            Dim loXml As XmlDocument = CFDIs.doImportaArchivoSolicitud(tcArgs(0), laCamposLibres, loPares, loConceptos, lcErrores, loReader, lcLinea, llSimplificado)
            lnBloque += 1
            Console.WriteLine("--- Bloque " & lnBloque)
            If lcErrores.Length > 0 Then
                Console.WriteLine("Errores: " & lcErrores)
            ElseIf loXml.DocumentElement.Name = "Cancelacion" Then
                Console.WriteLine(loXml.OuterXml)
            Else
                Dim loEmpresa As Empresa = New Empresa_DAL().GetByRFC(loPares("RFCEmisor"))
                Dim lnSucursalID As Integer = CInt(loPares("SucursalID"))
                RegistraCertificado(loEmpresa)
                Dim lnFolio = CFDIs.AsignaFolio(loXml, loEmpresa.EmpresaID, lnSucursalID, Folios_DAL.eTipo_CFD.Factura, lcErrores)
                Console.WriteLine("Folio: " & lnFolio & " " & lcErrores)
                Dim lcCadena As String = "", lnCertID As Integer = 0
                lcErrores = ""
                CFDIs.GeneraSello(loXml, lcCadena, loEmpresa.RFC, lnSucursalID, lnCertID, lcErrores)
                Console.WriteLine("Sello: " & If(lcErrores.Length > 0, lcErrores.Trim, "generado"))
                Dim lcValidacion = New CFDIs().ValidaComprobante(loXml)
                Console.WriteLine("Validación: " & If(lcValidacion.Length > 0, lcValidacion, "correcta"))
                Console.WriteLine(loXml.OuterXml)
                Console.WriteLine("Cadena original: " & lcCadena)
            End If
        Loop While loReader IsNot Nothing
        Return 0
    End Function

    ''' <summary>Registers ejemplo.cer and ejemplo.key for the company's main branch when it has no certificate.</summary>
    Private Sub RegistraCertificado(ByVal toEmpresa As Empresa)
        Dim loCertDal As New Certificados_DAL
        If loCertDal.GetActivesByEmpresa(toEmpresa.EmpresaID).Count > 0 Then Return
        Dim lcDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim lnCertID As Integer = loCertDal.GetLastCertIDByEmpresaID(toEmpresa.EmpresaID) + 1
        loCertDal.Save(New Certificados With {.EmpresaID = toEmpresa.EmpresaID, .CertID = lnCertID, .VigenciaInicio = Today, .VigenciaFin = Today.AddYears(4),
            .nStatus = 1, .Certificado = File.ReadAllBytes(Path.Combine(lcDir, "ejemplo.cer")),
            .LlavePrivada = File.ReadAllBytes(Path.Combine(lcDir, "ejemplo.key")), .LlavePrivadaPwd = "ejemplo"})
        Dim loMatriz As Sucursal = New Sucursal_DAL().GetById(toEmpresa.EmpresaID, 0)
        loMatriz.CertID = lnCertID
        loCertDal.Update(loMatriz)
        loCertDal.FlushSession()
    End Sub
End Module
