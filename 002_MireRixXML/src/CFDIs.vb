' Converts pipe-delimited request files into CFDI 3.0 XML, gives each document its folio and date,
' builds its original string with an XSLT stylesheet, signs it with the issuer's certificate
' through Chilkat RSA, and validates XML against the cfdv3 and TimbreFiscalDigital schemas.
' doImportaArchivoSolicitud reads one document per call from a shared reader, checks every record,
' and serializes the result through getXmlFromCfdi with placeholder seal attributes. AsignaFolio
' then writes serie, folio and fecha, taking the date from ValidaFecha. GeneraSello needs that
' fecha attribute, and EFS headers leave it unset, so folio assignment comes before sealing.
' Validation returns its message, while import, numbering and sealing append their messages to
' ByRef error strings.
Imports GarveTix
Imports GarveTix.DAL
Imports GarveTix.BOs
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Xml.Xsl
Imports Chilkat
Imports MireRix_XML.MyUtil
Imports MireRix_XML.Cfdv3.ComprobanteTipoDeComprobante
Imports MireRix_XML.Cfdv3

''' <summary>
''' Joins instance validation, which keeps the last schema error in a field, with shared helpers
''' that keep no instance state.
''' </summary>
Public Class CFDIs
    ''' <summary>
    ''' Field 1 of an EF or EFS record must equal this text exactly, or the import stops. The CFDI
    ''' produced always carries version 3.0, whatever this format version is.
    ''' </summary>
    Const EXPECTED_FORMAT_VERSION As String = "2.0.2"

    ''' <summary>
    ''' Holds the result of the latest ValidaComprobante call. It is empty when the XML loaded and
    ''' validated without events, and otherwise holds a message. ValidationFalseHandler overwrites
    ''' it, so when several events occur only the last one survives. All calls on the same instance
    ''' share it.
    ''' </summary>
    Dim pcXMLInvalidError As String

#Region "Validadores XML"
    ''' <summary>
    ''' The document is turned back into text and parsed again by the string overload, so validation
    ''' works on a fresh copy and the caller's document is not given a schema set.
    ''' </summary>
    Public Function ValidaComprobante(ByVal toXML As XmlDocument) As String
        Return ValidaComprobante(myUtil.XMLDocument2String(toXML))
    End Function

    Public Function ValidaComprobante(ByVal tcXML As String) As String
        ' Schema paths are built from the application folder, not the current directory, so they
        ' still resolve while GeneraCadenaOriginal has the current directory switched.
        Dim lcCFDv3XsdFileName As String = My.Application.Info.DirectoryPath & "\Schemas\cfdv3\cfdv3.xsd"
        Dim lcTFDXsdFileName As String = My.Application.Info.DirectoryPath & "\Schemas\cfdv3\TimbreFiscalDigital.xsd"

        ' Cleared first so that a message left by an earlier call on this instance is not returned
        ' for a valid document.
        pcXMLInvalidError = ""

        '1) Se convierte el objeto a un XML de los objetos Cfdv3
        Dim loXmlDoc As New XmlDocument
        ' With no resolver, LoadXml does not fetch external entities or DTDs that the text refers
        ' to.
        loXmlDoc.XmlResolver = Nothing
        Try
            ' A parse failure returns at once with the format message, so schema validation only
            ' runs on well-formed text.
            loXmlDoc.LoadXml(tcXML)
        Catch xmlEx As XmlException
            pcXMLInvalidError = "Error en formato de archivo XML. " & GetExceptionMessage(xmlEx)
            Return pcXMLInvalidError
        End Try

        '2) Se carga el XML generado en el validador del CFDIs Cfdv3
        ' Set a callback to be notified of validation errors.
        Dim loSchemas As New XmlSchemaSet
        ' Both schemas go into one set, registered under their target namespaces, so elements of
        ' either namespace in the same document are checked in a single pass.
        loSchemas.Add("http://www.sat.gob.mx/cfd/3", lcCFDv3XsdFileName)
        loSchemas.Add("http://www.sat.gob.mx/TimbreFiscalDigital", lcTFDXsdFileName)
        loXmlDoc.Schemas = loSchemas

        ' Because a handler is supplied, Validate reports each error or warning to it instead of
        ' throwing. The method then returns whatever the handler stored, so an empty string means
        ' no event was raised.
        loXmlDoc.Validate(AddressOf ValidationFalseHandler)

        Return pcXMLInvalidError
    End Function

    Private Sub ValidationFalseHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        ' Runs once per validation event. The assignment replaces the text instead of appending to
        ' it, so the returned message describes only the last event, including the nested
        ' exception text.
        pcXMLInvalidError = "Error al validar XML. Mensaje:[" & e.Message & "] Gravedad: [" & e.Severity & "] " & vbCrLf & "Excepción:" & vbCrLf & myUtil.GetExceptionMessage(e.Exception)
    End Sub
#End Region

#Region "Cadena Original y Sellado"
    ''' <summary>
    ''' Applies cadenaoriginal_3_0.xslt to the CFDI text and returns the output as a string. An
    ''' empty string means the transform produced nothing, which GeneraSello treats as failure.
    ''' Exceptions from loading or transforming propagate, after the Finally block has closed the
    ''' stylesheet and restored the directory.
    ''' </summary>
    Public Shared Function GeneraCadenaOriginal(ByVal tcXML As String) As String
        Dim lcCadena As String = ""
        ' The trailing backslash makes this a folder path for the current-directory switch below.
        Dim lcDirectorioXSLT As String = My.Application.Info.DirectoryPath & "\Schemas\CadenaOriginal\"
        Dim lcDirectorioOriginal As String = ""
        Dim loTrans As New XslCompiledTransform
        Dim loXmlReader As XmlReader
        Dim loXmlDoc As XmlDocument
        Dim loXsltReader As TextReader = Nothing

        ' Create the Stream for writing the File
        Dim loMStream As New MemoryStream()

        'Se cambia el directorio default al de los archivos XSLT
        lcDirectorioOriginal = My.Computer.FileSystem.CurrentDirectory
        ' The current directory is switched so that the stylesheet, opened by bare file name, is
        ' found in the XSLT folder. The current directory belongs to the whole process, which is
        ' why the Finally block restores it even when the transform throws.
        My.Computer.FileSystem.CurrentDirectory = lcDirectorioXSLT
        Try

        loXsltReader = New StreamReader("cadenaoriginal_3_0.xslt")
        ' A reader built on a TextReader has no base URI, so any relative path the stylesheet
        ' loads is resolved against the current directory set above.
        loXmlReader = New XmlTextReader(loXsltReader)
        loTrans.Load(loXmlReader)

        loXmlDoc = New XmlDocument
        loXmlDoc.XmlResolver = Nothing
        loXmlDoc.LoadXml(tcXML)
        ' Runs without an argument list and writes the output bytes into loMStream, using the
        ' stylesheet's own output settings.
        loTrans.Transform(loXmlDoc, Nothing, loMStream)

        ' Read Stream and create a byte Array
        Dim lnStreamLen As Integer = CInt(loMStream.Length)
        ' For an empty result lnStreamLen is 0, the upper bound is -1 and the array is empty, so
        ' GetString gives an empty string and the checks below do nothing.
        Dim laRet(lnStreamLen - 1) As Byte
        Dim Utf8Conv As New UTF8Encoding

        ' The transform leaves the stream positioned at its end, so it is rewound before the
        ' single Read of the whole length.
        loMStream.Position = 0
        loMStream.Read(laRet, 0, loMStream.Length)

        lcCadena = Utf8Conv.GetString(laRet)

        ' This step and the identical one after it remove at most two leading characters that are
        ' not '|'. For example, 'ab||x|' becomes 'b||x|' and then '||x|'. Text that already starts
        ' with '|' passes both steps unchanged, and text with three leading non-pipe characters
        ' keeps the third.
        If lcCadena.Length > 0 AndAlso lcCadena.Substring(0, 1) <> "|" Then
            lcCadena = lcCadena.Substring(1)
        End If

        If lcCadena.Length > 0 AndAlso lcCadena.Substring(0, 1) <> "|" Then
            lcCadena = lcCadena.Substring(1)
        End If

        Finally
        ' Also after an error: the XSLT file is closed and the directory restored.
        If Not loXsltReader Is Nothing Then loXsltReader.Close()
        'Se regresa el directorio default a su ubicación original
        My.Computer.FileSystem.CurrentDirectory = lcDirectorioOriginal
        End Try

        ' Empty only when the transform wrote nothing, or wrote nothing beyond the stripped
        ' characters.
        Return lcCadena
    End Function

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>   Solicita Cadena Original de SAT. </summary>
    '''
    ''' <remarks>   2011-01-04 </remarks>
    '''
    ''' <param name="tcXML">   [Input] Archivo XML. </param>
    '''
    ''' <returns>   Producto de la transformación </returns>
    '''-------------------------------------------------------------------------------------------------

    Public Shared Function GeneraCadenaOriginalSAT(ByVal tcXML As String) As String
        ' Same flow as GeneraCadenaOriginal except for the stylesheet: the result is
        ' cadenaoriginal_TFD_1_0.xslt applied to the given XML. Empty output behaves the same way,
        ' and up to two leading non-'|' characters are stripped in the same way.
        Dim lcCadena As String = ""
        Dim lcDirectorioXSLT As String = My.Application.Info.DirectoryPath & "\Schemas\CadenaOriginal\"
        Dim lcDirectorioOriginal As String = ""
        Dim loTrans As New XslCompiledTransform
        Dim loXmlReader As XmlReader
        Dim loXmlDoc As XmlDocument
        Dim loXsltReader As TextReader = Nothing

        ' Create the Stream for writing the File
        Dim loMStream As New MemoryStream()

        'Se cambia el directorio default al de los archivos XSLT
        lcDirectorioOriginal = My.Computer.FileSystem.CurrentDirectory
        ' The process-wide current directory is changed here and restored in the Finally block
        ' below, even on failure.
        My.Computer.FileSystem.CurrentDirectory = lcDirectorioXSLT
        Try

        loXsltReader = New StreamReader("cadenaoriginal_TFD_1_0.xslt")
        loXmlReader = New XmlTextReader(loXsltReader)
        loTrans.Load(loXmlReader)

        loXmlDoc = New XmlDocument
        loXmlDoc.XmlResolver = Nothing
        loXmlDoc.LoadXml(tcXML)
        loTrans.Transform(loXmlDoc, Nothing, loMStream)

        ' Read Stream and create a byte Array
        Dim lnStreamLen As Integer = CInt(loMStream.Length)
        ' An empty transform output gives a zero-length array here and an empty string returned.
        Dim laRet(lnStreamLen - 1) As Byte
        Dim Utf8Conv As New UTF8Encoding

        loMStream.Position = 0
        loMStream.Read(laRet, 0, loMStream.Length)

        lcCadena = Utf8Conv.GetString(laRet)

        If lcCadena.Length > 0 AndAlso lcCadena.Substring(0, 1) <> "|" Then
            lcCadena = lcCadena.Substring(1)
        End If

        If lcCadena.Length > 0 AndAlso lcCadena.Substring(0, 1) <> "|" Then
            lcCadena = lcCadena.Substring(1)
        End If

        Finally
        ' Also after an error: the XSLT file is closed and the directory restored.
        If Not loXsltReader Is Nothing Then loXsltReader.Close()
        'Se regresa el directorio default a su ubicación original
        My.Computer.FileSystem.CurrentDirectory = lcDirectorioOriginal
        End Try

        Return lcCadena
    End Function

    ''' <summary>
    ''' Seals a CFDI document in place. It builds the original string, signs it, and writes sello,
    ''' noCertificado and certificado onto the root element. The original string and the certificate
    ''' id reach the caller through the ByRef parameters.
    ''' </summary>
    Public Shared Function GeneraSello(ByVal toXML As System.Xml.XmlDocument, ByRef tcCadenaOriginal As String, ByVal tcRFCEmisor As String, ByVal tnSucursalID As Integer, ByRef tnCertID As Integer, ByRef tcError As String) As String
        Dim lcSello As String = ""
        Dim lcCertificadoBase64 As String = ""
        Dim lcCertificadoSerie As String = ""

        '1) Se procede a tomar el archivo XML y a generar la cadena original
        If tcError Is Nothing Then
            ' A Nothing buffer is turned into an empty string so that callers can test
            ' tcError.Length after the call.
            tcError = ""
        End If

        ' The document is serialized to text and passed through the 3.0 stylesheet. The seal
        ' attributes still hold the values set by the import ('0', twenty zeros and an empty
        ' certificate) at this point.
        tcCadenaOriginal = GeneraCadenaOriginal(myUtil.XMLDocument2String(toXML))
        ' An empty original string stops the sealing before any database or key work, and the
        ' document is left untouched.
        If tcCadenaOriginal.Length = 0 Then
            tcError &= "Error: No se pudo generar la cadena original."
            Return ""
        End If

        '2) Se procede a tomar el archivo XML y la cadena original para generar el sello
        Dim ldFecha As Date = toXML.DocumentElement.GetAttribute("fecha")
        ' tnCertID and tcError pass through ByRef. The base64 certificate and the serial number
        ' come back in the two local variables written to the document next.
        lcSello = GeneraSello(tcCadenaOriginal, tcRFCEmisor, tnSucursalID, lcCertificadoBase64, lcCertificadoSerie, tnCertID, tcError, ldFecha)
        ' Attributes(name) returns an existing attribute node, so the root must already carry
        ' sello, noCertificado and certificado, as documents from getXmlFromCfdi do. When signing
        ' failed, lcSello is empty and that empty value is written.
        toXML.DocumentElement.Attributes("sello").Value = lcSello
        toXML.DocumentElement.Attributes("noCertificado").Value = lcCertificadoSerie
        toXML.DocumentElement.Attributes("certificado").Value = lcCertificadoBase64

        Return lcSello
    End Function

    ''' <summary>
    ''' Resolves which certificate signs for an issuer RFC and branch. The company must exist and be
    ''' active, then the branch, then a certificate, falling back to branch 0 when the branch has
    ''' none. The first failing step appends a message and the method returns an empty string.
    ''' </summary>
    Public Shared Function GeneraSello(ByVal tcTextoASellar As String, ByVal tcRFCEmisor As String, ByVal tnSucursalID As Integer, ByRef tcCertificadoBase64 As String, ByRef tcCertificadoSerie As String, ByRef tnCertID As Integer, ByRef tcError As String, ByVal tdFecha As Date) As String
        Dim loEmpDAL As New Empresa_DAL
        Dim loSucDAL As New Sucursal_DAL
        Dim loCertDAL As New Certificados_DAL

        If tcError Is Nothing Then
            tcError = ""
        End If

        '2) Se procede a cargar la llave privada y verificar que algorimo de
        '  cifrado se utilizará
        Dim loEmpresa As Empresa = loEmpDAL.GetByRFC(tcRFCEmisor)
        ' A status of 0 counts as inactive, and any other status passes.
        If loEmpresa Is Nothing OrElse loEmpresa.Status = 0 Then
            tcError &= "El RFC no existe o no está activo"
            Return ""
        End If

        Dim loSucursal As Sucursal = loSucDAL.GetById(loEmpresa.EmpresaID, tnSucursalID)
        If loSucursal Is Nothing OrElse loSucursal.Status = 0 Then
            tcError &= "La sucursal no existe o no está activo"
            Return ""
        End If

        ' Only a branch other than 0 falls back. Example: branch 3 with CertID 0 is replaced by
        ' branch 0, and branch 0's CertID is used. Branch 0 without a certificate goes straight to
        ' the error below.
        If loSucursal.CertID <= 0 And loSucursal.SucursalID > 0 Then
            'Se busca en la matriz
            loSucursal = loSucDAL.GetById(loEmpresa.EmpresaID, 0)
            If loSucursal Is Nothing OrElse loSucursal.Status = 0 Then
                tcError &= "No esta registrada o se encuentra inactiva la sucursal matriz!"
                Return ""
            End If
        End If

        If loSucursal.CertID <= 0 Then
            tcError &= "No se ha asignado certificado a la sucursal matriz"
            Return ""
        End If

        ' The certificate is looked up by company and by the CertID of whichever branch was kept:
        ' the requested branch or branch 0.
        Dim loCertificado As Certificados = loCertDAL.GetById(loEmpresa.EmpresaID, loSucursal.CertID)
        If loCertificado Is Nothing OrElse loCertificado.nStatus = 0 Then
            tcError &= "No se encontró el registro del certificado asignado a la sucursal"
            Return ""
        End If

        ' The certificate id and the base64 certificate are set before signing, so the caller
        ' receives them even when signing then fails.
        tnCertID = loCertificado.CertID
        tcCertificadoBase64 = loCertificado.getCertificadoString()
        ' The literal is converted to a Date with the current culture. A fecha of 2010-12-31
        ' 23:59:59 is earlier and picks md5. A fecha of 2011-01-01 00:00:00 is not earlier and
        ' picks sha-1.
        If tdFecha < CType("2011/1/1 00:00:00", Date) Then
            'Usa MD5 para firmar
            Return GeneraSello(tcTextoASellar, loCertificado.getLlavePrivadaBytes(), loCertificado.getLlavePrivadaPwd(), loCertificado.getCertificadoBytes(), tcCertificadoSerie, tcError, "md5")
        Else
            'A partir del 1o de enero del 2011 se debe usar SHA-1 para firmar
            Return GeneraSello(tcTextoASellar, loCertificado.getLlavePrivadaBytes(), loCertificado.getLlavePrivadaPwd(), loCertificado.getCertificadoBytes(), tcCertificadoSerie, tcError, "sha-1")
        End If
    End Function
    ''' <summary>
    ''' Signs tcTextoASellar with the RSA key taken from an encrypted PKCS#8 blob and its password,
    ''' using the named hash, and returns the signature as base64 text. The certificate bytes are
    ''' used only to get the serial number returned in tcCertificadoSerie.
    ''' </summary>
    Public Shared Function GeneraSello(ByVal tcTextoASellar As String, ByRef tabPKCS8Encrypted() As Byte, ByRef tcPwd As String, ByRef tabCertif() As Byte, ByRef tcCertificadoSerie As String, ByRef tcError As String, ByVal tcAlgoritmoHash As String) As String
        Dim lcRet As String = ""
        Dim loPrivKey As New PrivateKey
        Dim loCert As New Cert
        Dim loRsa As New Chilkat.Rsa

        If tcError Is Nothing Then
            tcError = ""
        End If

        'Se procede a generar la llave privada sobre la cual se genera el
        'sello digital
        loPrivKey.LoadPkcs8Encrypted(tabPKCS8Encrypted, tcPwd)

        'Se procede a cargar el certificado probado ante el SAT
        loCert.LoadFromBinary(tabCertif)
        ' Serial numbers longer than 20 characters are cut down to the characters at odd indexes
        ' 1, 3, 5 and so on. A 40-character serial becomes the 20 characters at indexes 1 through
        ' 39. A serial of 20 characters or fewer is kept as the certificate reports it.
        tcCertificadoSerie = loCert.SerialNumber
        If tcCertificadoSerie.Length > 20 Then
            Dim lcTemp As String = tcCertificadoSerie

            tcCertificadoSerie = ""
            For I As Integer = 1 To lcTemp.Length - 1 Step 2
                tcCertificadoSerie = tcCertificadoSerie & lcTemp.Substring(I, 1)
            Next
        End If

        '4) Se procede a calcular el sello digital
        Dim lcKey As String = loPrivKey.GetXml()

        ' Three nested steps must all succeed: unlock the component, import the key, sign. Each
        ' failure appends its own message and leaves lcRet empty, and the calling overloads pass
        ' that empty string back as the seal.
        If loRsa.UnlockComponent("CHILKAT_UNLOCK_CODE") Then
            If loRsa.ImportPrivateKey(lcKey) Then
                ' With big-endian byte order, UTF-8 text bytes and base64 output, the seal is the
                ' base64 form of the RSA signature over the UTF-8 bytes of the original string.
                loRsa.LittleEndian = False
                loRsa.Charset = "utf-8"
                loRsa.EncodingMode = "base64"
                ' tcAlgoritmoHash is the name chosen by the date rule in the overload above, 'md5'
                ' or 'sha-1'. An empty return is treated as a signing failure.
                lcRet = loRsa.SignStringENC(tcTextoASellar, tcAlgoritmoHash)
                If lcRet.Length = 0 Then
                    tcError &= "Problemas al generar sello" & vbCrLf
                End If
            Else
                tcError &= "Problemas al importar llave privada" & vbCrLf
            End If
        Else
            tcError &= "Problemas al activar componente de encripción" & vbCrLf
        End If

        Return lcRet
    End Function
#End Region

#Region "Establece el Folio al XML"
    ''' <summary>
    ''' Draws the next folio and writes serie, folio and fecha onto the root element. It returns the
    ''' folio, or 0 when none was obtained. On 0 the document is left unchanged and tcErrores holds
    ''' whatever the folio calls appended.
    ''' </summary>
    Public Shared Function AsignaFolio(ByVal toXML As XmlDocument, ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnTipo_Operacion As Folios_DAL.eTipo_CFD, ByRef tcErrores As String) As System.Decimal
        Dim loFoliosDal As New Folios_DAL
        Dim ldFecha As DateTime
        Dim lcSerie As String = Nothing
        Dim lnFolio As Decimal = 0
        Dim lnAnoAprobacion As Short = 0
        Dim lnNumeroAprobacion As Decimal = 0

        ' A serie attribute, even an empty one, selects counting by serie, and no attribute at all
        ' selects counting by branch and operation type. A request-file serie field holding a
        ' single space produces such an empty attribute.
        If Not toXML.DocumentElement.Attributes("serie") Is Nothing Then
            lcSerie = toXML.DocumentElement.Attributes("serie").Value
        End If

        If lcSerie IsNot Nothing Then
            ' ldFecha starts at its default value. ValidaFecha receives whatever the folio call
            ' leaves in it, together with the approval values.
            lnFolio = loFoliosDal.IncrementaFolioBySerie(tnEmpresaID, lcSerie, lnNumeroAprobacion, lnAnoAprobacion, tcErrores, ldFecha)
        Else
            ' The branch path passes lcSerie too, and the serie written below is whatever lcSerie
            ' holds after this call.
            lnFolio = loFoliosDal.IncrementaFolioBySucursalID(tnEmpresaID, tnSucursalID, tnTipo_Operacion, lcSerie, lnNumeroAprobacion, lnAnoAprobacion, tcErrores, ldFecha, Folios_DAL.ModalidadComprobante.CFDI)
        End If

        If lnFolio > 0 Then
            ldFecha = ValidaFecha(tnEmpresaID, ldFecha)
            ' A non-blank serie is written back. A blank one removes any existing attribute, so
            ' the document carries no serie even when the folio was drawn by an empty serie.
            If lcSerie.Trim.Length > 0 Then
                toXML.DocumentElement.SetAttribute("serie", lcSerie)
            ElseIf Not toXML.DocumentElement.Attributes("serie") Is Nothing Then
                toXML.DocumentElement.RemoveAttribute("serie")
            End If
            ' The folio is printed as a whole number with no grouping, for example 1250 becomes
            ' '1250'.
            toXML.DocumentElement.SetAttribute("folio", lnFolio.ToString("###################0"))
            ' Written in the form 2011-03-31T20:01:24. GeneraSello later reads this attribute back
            ' to choose the hash algorithm.
            toXML.DocumentElement.SetAttribute("fecha", ldFecha.ToString("yyyy-MM-ddTHH:mm:ss"))
            Return lnFolio
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns the date to stamp on the next invoice. It is never earlier than the company's last
    ''' invoice date from GetLastDate. When a billing period "year/month" is configured and the
    ''' date's year or month differs, the date is moved to the end of that period. An unconfigured or
    ''' unparsable period skips that adjustment.
    ''' </summary>
    Public Shared Function ValidaFecha(ByVal tnEmpresaID As Integer, ByVal tdFecha As DateTime) As DateTime
        Dim loConfiguraDAL As New Configura_DAL
        Dim lcPeriodo As String = ""
        Dim lcAno As String = "", lcMes As String = ""
        Dim loFacturasDal As Factura_DAL
        Dim ldMaxFecha As DateTime
        Dim ldFechaBase As DateTime
        Dim lbNormal As Boolean = True

        ' The setting is read as 'year/month'. For '2011' the split has one part and the month
        ' stays empty. An empty or non-numeric part makes Val return 0 and selects the first,
        ' empty branch below, which leaves the date alone.
        lcPeriodo = loConfiguraDAL.getParametroNivelEmpresa(tnEmpresaID, "Periodo de Facturación")
        lcAno = lcPeriodo.Split("/")(0)
        If lcPeriodo.Split("/").Length > 1 Then
            lcMes = lcPeriodo.Split("/")(1)
        End If

        loFacturasDal = New Factura_DAL
        lbNormal = True
        ' Read before the branches because both the period adjustment and the final comparison use
        ' it.
        ldMaxFecha = loFacturasDal.GetLastDate(tnEmpresaID)

        ' Or evaluates both sides. A period of '2011/0' gives month 0, so only the final
        ' comparison with ldMaxFecha applies.
        If Val(lcAno) <= 0 Or Val(lcMes) <= 0 Then

        ElseIf tdFecha.Year <> Val(lcAno) Or tdFecha.Month <> Val(lcMes) Then
            tdFecha = ldMaxFecha
            ' The period end is assembled as text in year/month/day order and converted with the
            ' current culture before the month arithmetic.
            ldFechaBase = CType(lcAno & "/" & lcMes & "/1 20:01:21", DateTime).AddMonths(1).AddDays(-1)
            If tdFecha < ldFechaBase Then tdFecha = ldFechaBase
            lbNormal = False

        Else
            'Se queda la fecha

        End If

        ' In the adjusted case, if ldMaxFecha is 2011-04-10 10:00:00, the date equals it and falls
        ' into this else branch. Because the hour is before 23, three seconds are added, giving
        ' 10:00:03. In the normal case an equal or earlier date becomes ldMaxFecha without the
        ' extra seconds.
        If tdFecha > ldMaxFecha Then
            'Todo continua bien, se queda la fecha porque es mayor a la ultima general por empresa
        Else
            'Se pone como fecha la fecha mas grande
            tdFecha = ldMaxFecha

            If Not lbNormal Then
                ' From 23:00 on no seconds are added, so the result stays exactly ldMaxFecha.
                If tdFecha.Hour < 23 Then
                    tdFecha = tdFecha.AddSeconds(3)
                End If
            End If
        End If

        Return tdFecha
    End Function
#End Region

#Region "Convierte Archivo de Solictud a XML"
    ''' <summary>
    ''' Reads one document's worth of lines from a pipe-delimited request file and converts them
    ''' into a CFDI XmlDocument, or into a cancellation document for a CA record. Repeated calls
    ''' with the same toReader and tcLineToProcess walk through a file holding several documents,
    ''' because each call stops at the next header and hands it back. Records are checked field by
    ''' field, messages accumulate in tcErrores, and the XML is built only when no message was
    ''' recorded.
    ''' </summary>
    Public Shared Function doImportaArchivoSolicitud(ByVal tcNombreArchivo As String, ByRef tcCampoLibre() As String, ByRef toKeyValuePairs As System.Collections.Specialized.NameValueCollection, ByRef toConceptosExtendidos As List(Of ComprobanteConceptoExt_cfdv3), ByRef tcErrores As String, ByRef toReader As StreamReader, ByRef tcLineToProcess As String, ByRef tfSimplificado As Boolean) As XmlDocument
        ' Starts as a document with no root. Early exits return it in that state, while the
        ' exception path and an unknown record type return Nothing. Only an error-free EF, EFS or
        ' CA pass gives it a root element. tcErrores must be a string, not Nothing, because its
        ' Length is read.
        Dim Loxmldoc As XmlDocument = New XmlDocument
        ' Parallel accumulators for acumulable concepts. lnTasasIVA holds each distinct IVA rate,
        ' and lnBasesIVA and lnImportesIVA hold the summed amount and IVA at the same index.
        ' lnTasaIEPS and lnIEPS do the same for IEPS rates above zero.
        Dim lnImportesIVA() As Decimal = New Decimal() {}
        Dim lnTasasIVA() As Decimal = New Decimal() {}
        Dim lnBasesIVA() As Decimal = New Decimal() {}
        Dim lnTasaIEPS() As Decimal = New Decimal() {}
        Dim lnIEPS() As Decimal = New Decimal() {}
        Dim lbFacEnCero As Boolean
        Dim lbRegistroFin As Boolean
        Dim loEmpresaDal As New Empresa_DAL
        Dim loEmp As Empresa = Nothing
        Dim loSucursalDal As New Sucursal_DAL
        Dim loSucursal As Sucursal = Nothing
        ' Default tolerance between the total and subtotal minus discount plus taxes. It is
        ' replaced per company as soon as the header's RFC resolves.
        Dim lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total As Decimal = 0.001
        Dim lcTipoEncabezado As String = ""
        Dim loConfiguraDal As New Configura_DAL
        ' Tolerance between header IVA and the summed concept IVA. It is overwritten from the
        ' company setting and never allowed below cnDecimalTolerance.
        Dim lnDiferenciaMaxPermDiferenciaIVA As Decimal = 0.00001

        Const cnDecimalTolerance As Decimal = 0.00001 'se considera que 0.00001>=0.00000 y que es menor que 0.000010 Esto es importante cuando se realizan comparaciones
        ' entre decimales para garantizar que si la diferencia es mayor a la permitida si se detecte cuando hay facturas mal hechas
        Static s_lnLineNumber As Integer


        Try
            Dim lcActualLine As String = ""
            Dim laVals() As String = Nothing
            Dim loLineas As New ArrayList
            Dim lcTipoArchivoSol As String

            ' The general default encoding applies unless the trimmed name ends in _DOS.TXT,
            ' _WIN.TXT or _UTF8.TXT, compared without case. Names shorter than 8 characters skip
            ' the suffix test.
            lcTipoArchivoSol = loConfiguraDal.getParametroNivelGeneral("Archivo Solicitud Default Encoding")
            If tcNombreArchivo.Trim.Length >= 8 Then
                If tcNombreArchivo.Trim.ToUpper.EndsWith("_DOS.TXT") Then
                    lcTipoArchivoSol = "DOS"
                ElseIf tcNombreArchivo.Trim.ToUpper.EndsWith("_WIN.TXT") Then
                    lcTipoArchivoSol = "Windows"
                ElseIf tcNombreArchivo.Trim.ToUpper.EndsWith("_UTF8.TXT") Then
                    lcTipoArchivoSol = "UTF8"
                End If
            End If

            Dim lioFileReader As StreamReader
            ' A reader is opened only on the first call for a file, and later calls continue from
            ' where the previous call stopped. DOS uses code page 437, UTF8 uses UTF-8, and
            ' anything else uses the system default code page. The True argument lets a byte-order
            ' mark override the chosen encoding.
            If toReader Is Nothing Then
                'Dependiendo de como se diga que es
                Select Case lcTipoArchivoSol
                    Case "DOS"
                        lioFileReader = New StreamReader(tcNombreArchivo, System.Text.Encoding.GetEncoding(437), True)
                    Case "UTF8"
                        lioFileReader = New StreamReader(tcNombreArchivo, System.Text.Encoding.UTF8, True)
                    Case "Windows"
                        lioFileReader = New StreamReader(tcNombreArchivo, System.Text.Encoding.Default, True)
                    Case Else
                        lioFileReader = New StreamReader(tcNombreArchivo, System.Text.Encoding.Default, True)
                End Select
                toReader = lioFileReader
                s_lnLineNumber = 0
            Else
                lioFileReader = toReader
            End If

            Dim lbLeerEncabezado As Boolean = False
            ' A header handed back by the previous call is processed first and counts as this
            ' document's header, so the next header read ends the document.
            If Not tcLineToProcess Is Nothing AndAlso tcLineToProcess.Trim.Length > 0 Then
                If tcLineToProcess.Substring(0, 3) = "EF|" OrElse tcLineToProcess.Substring(0, 4) = "EFS|" OrElse tcLineToProcess.Substring(0, 3) = "CA|" Then
                    lbLeerEncabezado = True
                End If
                loLineas.Add(tcLineToProcess)
            End If

            ' Cleared so that the caller gets Nothing back unless another header is found, which
            ' tells it that no document follows.
            tcLineToProcess = Nothing
            Do
                lcActualLine = lioFileReader.ReadLine()
                'Convierto  UTF8 si es ncesario
                If lcActualLine Is Nothing Then
                    Exit Do
                Else
                    Select Case lcTipoArchivoSol
                        Case "DOS"
                            ' Each decoded line is encoded back into bytes with the source
                            ' encoding, converted to UTF-8 bytes and decoded as UTF-8. Lines from
                            ' UTF8 files are kept as read.
                            lcActualLine = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding(437), System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(437).GetBytes(lcActualLine)))
                        Case "UTF8"

                        Case "Windows"
                            lcActualLine = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(lcActualLine)))
                        Case Else
                            lcActualLine = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(lcActualLine)))
                    End Select
                End If

                ' The first header line seen is kept as this document's header. A second one is
                ' stored in tcLineToProcess and ends the reading, leaving it for the next call.
                ' Lines before the first header are still collected, and they later fail as
                ' unknown records unless they can be ignored.
                If (lcActualLine.Length >= 3 AndAlso lcActualLine.Substring(0, 3) = "EF|") OrElse ((lcActualLine.Length >= 4 AndAlso lcActualLine.Substring(0, 4) = "EFS|")) OrElse (lcActualLine.Length >= 3 AndAlso lcActualLine.Substring(0, 3) = "CA|") Then
                    If lbLeerEncabezado Then
                        tcLineToProcess = lcActualLine
                        lcActualLine = Nothing
                        Exit Do
                    Else
                        lbLeerEncabezado = True
                        loLineas.Add(lcActualLine)
                    End If
                Else
                    loLineas.Add(lcActualLine)
                End If
            Loop While Not lcActualLine Is Nothing


            ' When the file is exhausted and no header waits for the next call, the reader is closed
            ' and toReader is cleared.
            If lioFileReader.EndOfStream AndAlso tcLineToProcess Is Nothing Then
                lioFileReader.Close()
                toReader = Nothing
            End If

            laVals = Nothing
            ' No collected lines, from an empty file or a reader that is already used up, skips
            ' parsing and sets the 'no text' message.
            If loLineas.Count > 0 Then
                Dim loComprobante As New Comprobante
                Dim lcRFCEmisor As String = ""
                Dim lnSucursalID As Integer = 0
                Dim lnSubTotal As Decimal = 0, lnTotalDescuento As Decimal = 0, lnIVATrasladado As Decimal = 0
                Dim lnIEPSTrasladado As Decimal = 0, lnTotalImpuestosRetenidos As Decimal = 0, lnTotal As Decimal = 0
                Dim lnISR As Decimal = 0
                Dim lnImporteDescontado As Decimal = 0
                Dim lcFormaPago As String = ""
                Dim lnImprimir As Byte = 0
                Dim loReceptor As New ComprobanteReceptor
                Dim loDomReceptor As New t_Ubicacion
                Dim loConceptos As New List(Of ComprobanteConcepto)
                toConceptosExtendidos = New List(Of ComprobanteConceptoExt_cfdv3)
                Dim lbAcumulable As Boolean = False
                Dim lcTipoRegistro As String = ""
                Dim laPartidas() As Object = {}
                Dim lnIVATrasladadoPartidas As Decimal = 0, lnIEPSTrasladadoPartidas As Decimal = 0
                Dim lnImporteIVA As Decimal = 0
                Dim lnTasaIVAPartida As Decimal = 0
                Dim lnImporteIEPS As Decimal = 0
                Dim lnTasaIEPSPartida As Decimal = 0
                Dim lcTipoMoneda As String = "", lcTipoCambio As String = ""
                Dim lcTempEmail As String = "", lbSinIVA As Boolean = False
                Dim lcRegistroAnterior As String = ""
                Dim ldTipoCambio As Decimal = 1

                ' Each collected line is one record, and its first pipe-separated field selects
                ' the record type. The shared line counter advances per record, so messages name
                ' the file's line number.
                For Each lcLinea As String In loLineas
                    lcActualLine = lcLinea
                    s_lnLineNumber += 1

                    ' Split keeps empty fields, so 'DF|A1|2' gives three fields, and a record
                    ' ending in pipes still reaches the minimum field counts.
                    laVals = lcActualLine.Split("|")
                    lcTipoRegistro = laVals(0)
                    Select Case lcTipoRegistro
                        Case "EF"
                            lcTipoEncabezado = "EF"
                            If toKeyValuePairs Is Nothing Then toKeyValuePairs = New System.Collections.Specialized.NameValueCollection
                            ' EF needs at least 29 fields, indexes 0 to 28. Failures in the
                            ' version, RFC, branch and prefactura checks return at once. Later
                            ' field problems only append messages, so one pass reports them all.
                            If laVals.Length < 29 Then
                                tcErrores &= "El registro EF está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                If laVals(1) = EXPECTED_FORMAT_VERSION Then
                                    loComprobante.version = "3.0"
                                Else
                                    tcErrores &= "La versión del formato del archivo no es la requerida.  Versión requerida:" & EXPECTED_FORMAT_VERSION & ". Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            End If

                            If laVals(2).Length > 0 Then
                                lcRFCEmisor = laVals(2).Trim
                                loEmp = loEmpresaDal.GetByRFC(lcRFCEmisor)
                                If loEmp Is Nothing Then
                                    tcErrores &= "El RFC del Emisor [" & lcRFCEmisor & "] no esta registrado en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                ElseIf loEmp.Status <= 0 Then
                                    tcErrores &= "El RFC del Emisor [" & lcRFCEmisor & "] no está activo en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            Else
                                tcErrores &= "El campo 'RFC del Emisor' no fué especificado en el campo EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If
                            toKeyValuePairs.Set("RFCEmisor", lcRFCEmisor)

                            ' Company tolerances are loaded as soon as the RFC resolves, before
                            ' the total check on field 18 uses them.
                            lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total = getDiferencia_SubTotalMasImptos_vs_Total_Permitida(loEmp.EmpresaID)

                            ' Only the text TRUE, in any case, enables zero-amount invoices. Any
                            ' other value, including an empty one, leaves them disabled.
                            lbFacEnCero = (loConfiguraDal.getParametroNivelEmpresa(loEmp.EmpresaID, "Permitir CFDs en cero").ToUpper = "TRUE")
                            ' A value that does not parse leaves 0, and anything below 0.00001 is
                            ' raised to 0.00001. Example: a setting of 0.05 lets header IVA and
                            ' summed concept IVA differ by up to five cents.
                            Decimal.TryParse(loConfiguraDal.getParametroNivelEmpresa(loEmp.EmpresaID, "Tolerancia Diferencia IVA"), lnDiferenciaMaxPermDiferenciaIVA)
                            If lnDiferenciaMaxPermDiferenciaIVA < cnDecimalTolerance Then lnDiferenciaMaxPermDiferenciaIVA = cnDecimalTolerance

                            If laVals(3).Length > 0 Then
                                ' Non-numeric text parses to 0 and is looked up as branch 0. A
                                ' branch whose status is below zero is rejected, and status 0
                                ' passes here.
                                Integer.TryParse(laVals(3), lnSucursalID)
                                If lnSucursalID >= 0 Then
                                    loSucursal = loSucursalDal.GetById(loEmp.EmpresaID, lnSucursalID)
                                    If loSucursal Is Nothing Then
                                        tcErrores &= "La sucursal indicada en el registro EF (Encabezado de Factura) no está registrada en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        Return Loxmldoc
                                    ElseIf loSucursal.Status < 0 Then
                                        tcErrores &= "La sucursal indicada en el registro EF (Encabezado de Factura) no está activa en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        Return Loxmldoc
                                    End If
                                Else
                                    tcErrores &= "El campo Sucursal es negativo en el registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            Else
                                tcErrores &= "No se especificó el campo de sucursal en el registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If
                            toKeyValuePairs.Set("SucursalID", lnSucursalID.ToString("######0"))

                            If laVals(4).Trim.Length > 0 Then
                                ' The prefactura folio is stored under two keys with the same
                                ' value.
                                toKeyValuePairs.Set("Folio PreFactura", laVals(4).Trim)
                                toKeyValuePairs.Set("PreFactura", laVals(4).Trim)
                            Else
                                tcErrores &= "No se especificó el campo de Folio de Prefactura en el registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If

                            ' A field holding a single space gives an empty serie, which becomes
                            ' an empty serie attribute; AsignaFolio then counts by that empty
                            ' serie and removes the attribute. An empty field gives Nothing,
                            ' meaning no serie attribute, and folios come from the branch.
                            If laVals(5).Trim.Length > 0 Or laVals(5) = " " Then
                                loComprobante.serie = laVals(5).Trim
                            Else
                                loComprobante.serie = Nothing
                            End If

                            ' Taken from the file, but AsignaFolio later overwrites the folio
                            ' attribute.
                            loComprobante.folio = laVals(6).Trim

                            If laVals(7).Length > 0 AndAlso IsDate(laVals(7)) Then
                                loComprobante.fecha = laVals(7).Trim 'No importa que se asigna una fecha cualquiera porque se calcula mas adelante
                            Else
                                loComprobante.fecha = Nothing
                            End If

                            If laVals(8).Length > 0 Then
                                lcFormaPago = laVals(8).Trim
                                loComprobante.formaDePago = lcFormaPago
                            Else
                                tcErrores &= "El campo 'Forma de pago' no fué especificado en el registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals(9).Trim.Length > 0 Then
                                loComprobante.condicionesDePago = laVals(9).Trim
                            End If

                            If laVals(10).Length > 0 Then
                                Decimal.TryParse(laVals(10), lnSubTotal)
                                ' Text that does not parse becomes 0, so it is treated like zero.
                                ' Zero passes only when zero invoices are enabled, and a negative
                                ' value always fails.
                                If lnSubTotal > 0 OrElse (lnSubTotal = 0 AndAlso lbFacEnCero) Then
                                    loComprobante.subTotal = lnSubTotal
                                Else
                                    tcErrores &= "El campo 'Importe sin descontar' en el registro EF (Encabezado de Factura) es cero o inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El camnpo 'Importe sin descontar' no fué especificado en el registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals(11).Length > 0 Then
                                ' The header discount is taken here. Later additions to
                                ' lnTotalDescuento from non-acumulable lines do not change
                                ' loComprobante.descuento.
                                Decimal.TryParse(laVals(11), lnTotalDescuento)
                                loComprobante.descuento = lnTotalDescuento
                                If loComprobante.descuento < 0 Then
                                    tcErrores &= "El campo 'Descuento' es negativo en el registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                loComprobante.descuento = 0
                            End If
                            ' The Specified flag decides whether the serializer writes the
                            ' discount attribute, so a zero discount is left out of the XML.
                            loComprobante.descuentoSpecified = loComprobante.descuento > 0

                            ' The discount reason is kept only when a positive discount exists.
                            If loComprobante.descuento > 0 And laVals(12).Length > 0 Then
                                loComprobante.motivoDescuento = laVals(12)
                            End If

                            If laVals(13).Length > 0 Then
                                ' This amount is only checked; it is not stored in the CFDI.
                                Decimal.TryParse(laVals(13), lnImporteDescontado)
                                If lnImporteDescontado < 0 OrElse (lnImporteDescontado = 0 AndAlso Not lbFacEnCero) Then
                                    tcErrores &= "El campo 'Importe Descontado' es cero o negativo en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El campo 'Importe Descontado' no fué especificado en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals(14).Length > 0 Then
                                ' Header IVA is kept for two later checks: the total formula
                                ' below, and the comparison with the summed concept IVA after all
                                ' records are read.
                                Decimal.TryParse(laVals(14), lnIVATrasladado)
                                If lnIVATrasladado < 0 Then
                                    tcErrores &= "El campo 'IVA Trasladado' es inválido en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El campo 'IVA Trasladado' no existe en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If


                            ' IEPS, retained IVA and ISR are optional, and an empty field leaves
                            ' 0.
                            If laVals(15).Length > 0 Then
                                Decimal.TryParse(laVals(15), lnIEPSTrasladado)
                                If lnIEPSTrasladado < 0 Then
                                    tcErrores &= "El campo 'IEPS Trasladado es inválido en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            End If

                            If laVals(16).Length > 0 Then
                                Decimal.TryParse(laVals(16), lnTotalImpuestosRetenidos)
                                If lnTotalImpuestosRetenidos < 0 Then
                                    tcErrores &= "El campo 'IVA Retenido' es inválido en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            End If
                            If laVals(17).Length > 0 Then
                                Decimal.TryParse(laVals(17), lnISR)
                                If lnISR < 0 Then
                                    tcErrores &= "El campo 'ISR Retenido' es inválido en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            End If

                            If laVals(18).Length > 0 Then
                                Decimal.TryParse(laVals(18), lnTotal)
                                loComprobante.total = lnTotal
                                If loComprobante.total < 0 OrElse (loComprobante.total = 0 AndAlso Not lbFacEnCero) Then
                                    tcErrores &= "El campo 'Total' es cero o inválido en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' Example with the default tolerance of 0.001: subtotal 1000,
                                ' discount 100, IVA 144 and no IEPS or retentions give 1044. A
                                ' total of 1044.00 passes, and 1044.01 differs by 0.01 and fails.
                                If Math.Abs(loComprobante.total - (loComprobante.subTotal - loComprobante.descuento + lnIVATrasladado + lnIEPSTrasladado - lnTotalImpuestosRetenidos - lnISR)) > lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total Then
                                    tcErrores &= "El campo 'Total' de la factura no concuerda con la formula  subtotal - descuento + impuestos trasladados - impuestos retenidos. Total=[" & loComprobante.total.ToString("###,###,###,##0.00") & "] Resultado de la formula =[" & (loComprobante.subTotal - loComprobante.descuento + lnIVATrasladado + lnIEPSTrasladado - lnTotalImpuestosRetenidos - lnISR).ToString("###,###,###,##0.00") & "]. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El campo 'Total' no fué especificado en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals(19).Length > 0 Then
                                loComprobante.metodoDePago = laVals(19)
                            End If

                            If laVals(20).Length > 0 Then
                                ' Matched without case after trimming. Any word other than the
                                ' three types records an error, and the type is then left unset.
                                Select Case laVals(20).Trim.ToUpper
                                    Case "INGRESO"
                                        loComprobante.tipoDeComprobante = ingreso
                                    Case "EGRESO"
                                        loComprobante.tipoDeComprobante = egreso
                                    Case "TRASLADO"
                                        loComprobante.tipoDeComprobante = traslado
                                    Case Else
                                        tcErrores &= "El campo 'Tipo de comprobante' no es válido: solo se permiten los valore 'ingreso', 'egreso' y 'traslado' en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End Select
                            Else
                                tcErrores &= "El campo 'Tipo de comprobante' no fué especificado en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            ' Taken untrimmed, and a blank currency becomes 'Peso'.
                            lcTipoMoneda = laVals(21)
                            If lcTipoMoneda.Trim.Length = 0 Then
                                lcTipoMoneda = "Peso"
                            End If
                            loComprobante.Moneda = lcTipoMoneda
                            toKeyValuePairs.Set("Moneda", lcTipoMoneda)


                            If laVals(22).Length > 0 Then
                                ' Val reads the leading number and stops at the first character it
                                ' cannot use, so '13.5 USD' gives 13.5. An empty field keeps the
                                ' default of 1, and values at or below 0.000001 are rejected.
                                ldTipoCambio = Val(laVals(22).Trim)
                                If ldTipoCambio <= 0.000001 Then
                                    tcErrores &= "El campo 'Tipo de Cambio' es inválido en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            End If
                            ' Six decimals are always written, for example 13.5 becomes
                            ' '13.500000'.
                            loComprobante.TipoCambio = ldTipoCambio.ToString("############0.000000")
                            toKeyValuePairs.Set("TipoCambio", ldTipoCambio.ToString("############0.000000"))

                            ' Peso-like currencies (peso, pesos, mxn or blank) must use an
                            ' exchange rate of exactly 1.
                            If ldTipoCambio <> 1 AndAlso (lcTipoMoneda.Trim.ToLower = "peso" Or lcTipoMoneda.Trim.ToLower = "pesos" Or lcTipoMoneda.Trim.ToLower = "mxn" Or lcTipoMoneda.Trim = "") Then
                                tcErrores &= "El tipo de moneda es Peso(o MXN o Pesos)[" & lcTipoMoneda & "] y se especificó un tipo de cambio distinto de 1: [" & String.Format("{0:##0.000000}", ldTipoCambio) & "] en registro EF (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            ' For pesos at rate 1 both members are cleared, so the XML omits
                            ' Moneda and TipoCambio. The key-value pairs still carry the currency
                            ' text and '1.000000'.
                            If (loComprobante.Moneda.Trim = "" Or loComprobante.Moneda.Trim.ToUpper = "PESO" Or loComprobante.Moneda.Trim.ToUpper = "PESOS" Or loComprobante.Moneda.Trim.ToUpper = "MXN") AndAlso ldTipoCambio = 1 Then
                                loComprobante.Moneda = Nothing
                                loComprobante.TipoCambio = Nothing
                            End If
                            lcTempEmail = laVals(23).Trim
                            toKeyValuePairs.Set("eMail EnviarA", lcTempEmail)

                            lnImprimir = 0
                            ' A print flag that does not parse or is above 255 leaves 0.
                            Byte.TryParse(laVals(24).Trim, lnImprimir)
                            toKeyValuePairs.Set("Imprimir", lnImprimir.ToString("###0"))

                            ' Fields from position 30 on are free fields, with '\' turned into a
                            ' line break. 32 fields fill entries 0 and 1. 29 or 30 fields give an
                            ' empty array.
                            ReDim tcCampoLibre(Math.Max(laVals.Length - 30, 0) - 1)
                            If laVals.Length > 30 Then
                                Dim lnIndex As Byte = 0
                                For lnPos As Byte = 30 To laVals.Length - 1
                                    tcCampoLibre(lnIndex) = laVals(lnPos).Replace("\", vbCr & vbLf)
                                    lnIndex += 1
                                Next
                            End If

                            'Crear el nodo de Emisor
                            If tcErrores.Length = 0 Then
                                Dim loEmisor As New ComprobanteEmisor
                                Dim loDomFiscal As New t_UbicacionFiscal

                                loEmisor.nombre = loEmp.Nombre
                                loEmisor.rfc = loEmp.RFC

                                'Se busca la sucursal matriz
                                Dim loSucursalMatriz As Sucursal = loSucursalDal.GetById(loEmp.EmpresaID, 0)
                                If loSucursalMatriz IsNot Nothing AndAlso loSucursalMatriz.Status > 0 Then
                                    With loSucursalMatriz
                                        loDomFiscal.calle = .Calle
                                        If .NoExterior.Trim.Length > 0 Then loDomFiscal.noExterior = .NoExterior
                                        If .NoInterior.Trim.Length > 0 Then loDomFiscal.noInterior = .NoInterior
                                        If .Colonia.Trim.Length > 0 Then loDomFiscal.colonia = .Colonia
                                        If .Localidad.Trim.Length > 0 Then loDomFiscal.localidad = .Localidad
                                        loDomFiscal.codigoPostal = .CP
                                        loDomFiscal.municipio = .Municipio
                                        loDomFiscal.estado = .Estado
                                        loDomFiscal.pais = .Pais
                                        If .Referencias.Trim.Length > 0 Then loDomFiscal.referencia = .Referencias
                                        loEmisor.DomicilioFiscal = loDomFiscal

                                        ' ExpedidoEn is added only for a branch other than 0,
                                        ' using the branch checked earlier, so branch-0 invoices
                                        ' carry only the fiscal address. A branch without a
                                        ' country returns at once.
                                        If lnSucursalID > 0 Then
                                            Dim loLugarExpedicion As t_Ubicacion = New t_Ubicacion()
                                            If loSucursal.Calle.Length > 0 Then loLugarExpedicion.calle = loSucursal.Calle.Trim
                                            If loSucursal.NoExterior.Length > 0 Then loLugarExpedicion.noExterior = loSucursal.NoExterior.Trim
                                            If loSucursal.NoInterior.Length > 0 Then loLugarExpedicion.noInterior = loSucursal.NoInterior.Trim
                                            If loSucursal.Colonia.Length > 0 Then loLugarExpedicion.colonia = loSucursal.Colonia.Trim
                                            If loSucursal.Localidad.Length > 0 Then loLugarExpedicion.localidad = loSucursal.Localidad.Trim
                                            If loSucursal.Referencias.Length > 0 Then loLugarExpedicion.referencia = loSucursal.Referencias.Trim
                                            If loSucursal.Municipio.Length > 0 Then loLugarExpedicion.municipio = loSucursal.Municipio.Trim
                                            If loSucursal.Estado.Length > 0 Then loLugarExpedicion.estado = loSucursal.Estado.Trim

                                            If loSucursal.Pais.Length > 0 Then
                                                loLugarExpedicion.pais = loSucursal.Pais.Trim
                                            Else
                                                tcErrores &= "El Pais de Lugar de Expedicion no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                            End If

                                            If loSucursal.CP.Length > 0 Then
                                                loLugarExpedicion.codigoPostal = loSucursal.CP.Trim
                                            End If

                                            If tcErrores.Length = 0 Then
                                                loEmisor.ExpedidoEn = loLugarExpedicion
                                            Else
                                                Return Loxmldoc
                                            End If
                                        End If
                                    End With
                                Else
                                    tcErrores &= "La Sucursal matriz relacionada al RFC " & lcRFCEmisor & " no existe o ha sido inhabilitada. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' When branch 0 is missing or inactive, Emisor stays unset and the
                                ' message recorded above blocks the XML.
                                If tcErrores.Length = 0 Then
                                    loComprobante.Emisor = loEmisor
                                End If
                            End If
                        ' Simplified header with 14 fields including the type: version, RFC,
                        ' branch, prefactura folio, serie, subtotal, discount, reason, discounted
                        ' amount, IVA, IEPS, total and type. Payment form, currency and rate are
                        ' fixed, there are no retentions, and folio and date are left to
                        ' AsignaFolio. tfSimplificado tells the caller which form was read.
                        Case "EFS"
                            lcTipoEncabezado = "EFS"
                            tfSimplificado = True
                            If toKeyValuePairs Is Nothing Then toKeyValuePairs = New System.Collections.Specialized.NameValueCollection

                            If laVals.Length < 14 Then
                                tcErrores &= "El registro EFS está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                If laVals(1) = EXPECTED_FORMAT_VERSION Then
                                    loComprobante.version = "3.0"
                                Else
                                    tcErrores &= "La versión del formato del archivo no es la requerida.  Versión requerida:" & EXPECTED_FORMAT_VERSION & ". Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            End If

                            If laVals(2).Length > 0 Then
                                lcRFCEmisor = laVals(2).Trim
                                loEmp = loEmpresaDal.GetByRFC(lcRFCEmisor)
                                If loEmp Is Nothing Then
                                    tcErrores &= "El RFC del Emisor [" & lcRFCEmisor & "] no esta registrado en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                ElseIf loEmp.Status <= 0 Then
                                    tcErrores &= "El RFC del Emisor [" & lcRFCEmisor & "] no está activo en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            Else
                                tcErrores &= "El campo 'RFC del Emisor' no fué especificado en el campo EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If
                            toKeyValuePairs.Set("RFCEmisor", lcRFCEmisor)

                            lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total = getDiferencia_SubTotalMasImptos_vs_Total_Permitida(loEmp.EmpresaID)

                            lbFacEnCero = (loConfiguraDal.getParametroNivelEmpresa(loEmp.EmpresaID, "Permitir CFDs en cero").ToUpper = "TRUE")
                            Decimal.TryParse(loConfiguraDal.getParametroNivelEmpresa(loEmp.EmpresaID, "Tolerancia Diferencia IVA"), lnDiferenciaMaxPermDiferenciaIVA)
                            If lnDiferenciaMaxPermDiferenciaIVA < cnDecimalTolerance Then lnDiferenciaMaxPermDiferenciaIVA = cnDecimalTolerance

                            If laVals(3).Length > 0 Then
                                Integer.TryParse(laVals(3), lnSucursalID)
                                If lnSucursalID >= 0 Then
                                    loSucursal = loSucursalDal.GetById(loEmp.EmpresaID, lnSucursalID)
                                    If loSucursal Is Nothing Then
                                        tcErrores &= "La sucursal indicada en el registro EFS (Encabezado de Factura) no está registrada en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        Return Loxmldoc
                                    ElseIf loSucursal.Status < 0 Then
                                        tcErrores &= "La sucursal indicada en el registro EFS (Encabezado de Factura) no está activa en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        Return Loxmldoc
                                    End If
                                Else
                                    tcErrores &= "El campo Sucursal es negativo en el registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            Else
                                tcErrores &= "No se especificó el campo de sucursal en el registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If
                            toKeyValuePairs.Set("SucursalID", lnSucursalID.ToString("######0"))

                            If laVals(4).Trim.Length > 0 Then
                                ' Unlike EF, only the 'Folio PreFactura' key is set here.
                                toKeyValuePairs.Set("Folio PreFactura", laVals(4).Trim)
                            Else
                                tcErrores &= "No se especificó el campo de Folio de Prefactura en el registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If

                            If laVals(5).Trim.Length > 0 Or laVals(5) = " " Then
                                loComprobante.serie = laVals(5).Trim
                            Else
                                loComprobante.serie = Nothing
                            End If

                            loComprobante.folio = Nothing
                            loComprobante.fecha = Nothing
                            lcFormaPago = "Pago en una sola exhibición"
                            loComprobante.formaDePago = "Pago en una sola exhibición"


                            loComprobante.condicionesDePago = Nothing

                            If laVals(6).Length > 0 Then
                                Decimal.TryParse(laVals(6), lnSubTotal)
                                ' Unlike EF, zero is never accepted here, even when zero invoices
                                ' are enabled. The same holds for the discounted amount and the
                                ' total below.
                                If lnSubTotal > 0 Then
                                    loComprobante.subTotal = lnSubTotal
                                Else
                                    tcErrores &= "El campo 'Importe sin descontar' en el registro EFS (Encabezado de Factura) es cero o inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El camnpo 'Importe sin descontar' no fué especificado en el registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals(7).Length > 0 Then
                                Decimal.TryParse(laVals(7), lnTotalDescuento)
                                loComprobante.descuento = lnTotalDescuento
                                If loComprobante.descuento < 0 Then
                                    tcErrores &= "El campo 'Descuento' es negativo en el registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                loComprobante.descuento = 0
                            End If
                            loComprobante.descuentoSpecified = loComprobante.descuento > 0

                            If loComprobante.descuento > 0 And laVals(8).Length > 0 Then
                                loComprobante.motivoDescuento = laVals(8)
                            End If

                            If laVals(9).Length > 0 Then
                                Decimal.TryParse(laVals(9), lnImporteDescontado)
                                If lnImporteDescontado <= 0 Then
                                    tcErrores &= "El campo 'Importe Descontado' es cero o negativo en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El campo 'Importe Descontado' no fué especificado en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals(10).Length > 0 Then
                                Decimal.TryParse(laVals(10), lnIVATrasladado)
                                If lnIVATrasladado < 0 Then
                                    tcErrores &= "El campo 'IVA Trasladado' es inválido en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El campo 'IVA Trasladado' no existe en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If


                            If laVals(11).Length > 0 Then
                                Decimal.TryParse(laVals(11), lnIEPSTrasladado)
                                If lnIEPSTrasladado < 0 Then
                                    tcErrores &= "El campo 'IEPS Trasladado es inválido en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            End If

                            ' Retentions are zeroed, so the total formula below reduces to
                            ' subtotal minus discount plus IVA and IEPS.
                            lnTotalImpuestosRetenidos = 0
                            lnISR = 0
                            If laVals(12).Length > 0 Then
                                Decimal.TryParse(laVals(12), lnTotal)
                                loComprobante.total = lnTotal
                                If loComprobante.total <= 0 Then
                                    tcErrores &= "El campo 'Total' es cero o inválido en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If Math.Abs(loComprobante.total - (loComprobante.subTotal - loComprobante.descuento + lnIVATrasladado + lnIEPSTrasladado - lnTotalImpuestosRetenidos - lnISR)) > lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total Then
                                    tcErrores &= "El campo 'Total' de la factura no concuerda con la formula  subtotal - descuento + impuestos trasladados - impuestos retenidos. Total=[" & loComprobante.total.ToString("###,###,###,##0.00") & "] Resultado de la formula =[" & (loComprobante.subTotal - loComprobante.descuento + lnIVATrasladado + lnIEPSTrasladado - lnTotalImpuestosRetenidos - lnISR).ToString("###,###,###,##0.00") & "]. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                            Else
                                tcErrores &= "El campo 'Total' no fué especificado en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If
                            loComprobante.metodoDePago = Nothing

                            If laVals(13).Length > 0 Then
                                Select Case laVals(13).Trim.ToUpper
                                    Case "INGRESO"
                                        loComprobante.tipoDeComprobante = Cfdv3.ComprobanteTipoDeComprobante.ingreso
                                    Case "EGRESO"
                                        loComprobante.tipoDeComprobante = egreso
                                    Case "TRASLADO"
                                        loComprobante.tipoDeComprobante = traslado
                                    Case Else
                                        tcErrores &= "El campo 'Tipo de comprobante' no es válido: solo se permiten los valore 'ingreso', 'egreso' y 'traslado' en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End Select
                            Else
                                tcErrores &= "El campo 'Tipo de comprobante' no fué especificado en registro EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            loComprobante.Moneda = "Peso"
                            toKeyValuePairs.Set("Moneda", "Peso")

                            ' TipoCambio stays '1' instead of being cleared as in EF, so this
                            ' document carries Moneda 'Peso' and TipoCambio '1'.
                            loComprobante.TipoCambio = "1"
                            toKeyValuePairs.Set("TipoCambio", "1")

                            toKeyValuePairs.Set("eMail EnviarA", "")

                            lnImprimir = 0
                            toKeyValuePairs.Set("Imprimir", lnImprimir.ToString("###0"))

                            ' Free fields start at index 14. With exactly 14 fields the bound is
                            ' -1 and the array is empty.
                            ReDim tcCampoLibre(laVals.Length - 14 - 1)
                            If laVals.Length > 14 Then
                                Dim lnIndex As Byte = 0
                                For lnPos As Byte = 14 To laVals.Length - 1
                                    tcCampoLibre(lnIndex) = laVals(lnPos).Replace("\", vbCr & vbLf)
                                    lnIndex += 1
                                Next
                            End If

                            'Crear el nodo de Emisor
                            If tcErrores.Length = 0 Then
                                Dim loEmisor As New ComprobanteEmisor
                                Dim loDomFiscal As New t_UbicacionFiscal

                                loEmisor.nombre = loEmp.Nombre
                                loEmisor.rfc = loEmp.RFC

                                'Se busca la sucursal matriz
                                Dim loSucursalMatriz As Sucursal = loSucursalDal.GetById(loEmp.EmpresaID, 0)
                                If loSucursalMatriz IsNot Nothing AndAlso loSucursalMatriz.Status > 0 Then
                                    With loSucursalMatriz
                                        loDomFiscal.calle = .Calle
                                        If .NoExterior.Trim.Length > 0 Then loDomFiscal.noExterior = .NoExterior
                                        If .NoInterior.Trim.Length > 0 Then loDomFiscal.noInterior = .NoInterior
                                        If .Colonia.Trim.Length > 0 Then loDomFiscal.colonia = .Colonia
                                        If .Localidad.Trim.Length > 0 Then loDomFiscal.localidad = .Localidad
                                        loDomFiscal.codigoPostal = .CP
                                        loDomFiscal.municipio = .Municipio
                                        loDomFiscal.estado = .Estado
                                        loDomFiscal.pais = .Pais
                                        If .Referencias.Trim.Length > 0 Then loDomFiscal.referencia = .Referencias
                                        loEmisor.DomicilioFiscal = loDomFiscal

                                        If lnSucursalID > 0 Then
                                            Dim loLugarExpedicion As t_Ubicacion = New t_Ubicacion()
                                            If loSucursal.Calle.Length > 0 Then loLugarExpedicion.calle = loSucursal.Calle.Trim
                                            If loSucursal.NoExterior.Length > 0 Then loLugarExpedicion.noExterior = loSucursal.NoExterior.Trim
                                            If loSucursal.NoInterior.Length > 0 Then loLugarExpedicion.noInterior = loSucursal.NoInterior.Trim
                                            If loSucursal.Colonia.Length > 0 Then loLugarExpedicion.colonia = loSucursal.Colonia.Trim
                                            If loSucursal.Localidad.Length > 0 Then loLugarExpedicion.localidad = loSucursal.Localidad.Trim
                                            If loSucursal.Referencias.Length > 0 Then loLugarExpedicion.referencia = loSucursal.Referencias.Trim
                                            If loSucursal.Municipio.Length > 0 Then loLugarExpedicion.municipio = loSucursal.Municipio.Trim
                                            If loSucursal.Estado.Length > 0 Then loLugarExpedicion.estado = loSucursal.Estado.Trim

                                            If loSucursal.Pais.Length > 0 Then
                                                loLugarExpedicion.pais = loSucursal.Pais.Trim
                                            Else
                                                tcErrores &= "El Pais de Lugar de Expedicion no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                            End If

                                            If loSucursal.CP.Length > 0 Then
                                                loLugarExpedicion.codigoPostal = loSucursal.CP.Trim
                                            End If

                                            If tcErrores.Length = 0 Then
                                                loEmisor.ExpedidoEn = loLugarExpedicion
                                            Else
                                                Return Loxmldoc
                                            End If
                                        End If
                                    End With
                                Else
                                    tcErrores &= "La Sucursal matriz relacionada al RFC " & lcRFCEmisor & " no existe o ha sido inhabilitada. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If tcErrores.Length = 0 Then
                                    loComprobante.Emisor = loEmisor
                                End If
                            End If

                        ' RE and RES share one 13-field layout: RFC, name, street, outer number,
                        ' inner number, colonia, locality, reference, municipality, state, country
                        ' and postal code. Only the RFC and the country are required. A second RE
                        ' in the same document reuses the same objects, so empty fields keep the
                        ' earlier values.
                        Case "RE", "RES"
                            If laVals.Length < 13 Then
                                tcErrores &= "El registro RE está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                If laVals(1).Length > 0 Then
                                    loReceptor.rfc = laVals(1).Trim
                                Else
                                    tcErrores &= "El RFC del Receptor no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                                If laVals(2).Length > 0 Then
                                    loReceptor.nombre = laVals(2).Trim
                                End If
                                If laVals(3).Length > 0 Then
                                    loDomReceptor.calle = laVals(3).Trim
                                End If
                                If laVals(4).Length > 0 Then
                                    loDomReceptor.noExterior = laVals(4).Trim
                                End If
                                If laVals(5).Length > 0 Then
                                    loDomReceptor.noInterior = laVals(5).Trim
                                End If
                                If laVals(6).Length > 0 Then
                                    loDomReceptor.colonia = laVals(6).Trim
                                End If
                                If laVals(7).Length > 0 Then
                                    loDomReceptor.localidad = laVals(7).Trim
                                End If
                                If laVals(8).Length > 0 Then
                                    loDomReceptor.referencia = laVals(8).Trim
                                End If
                                If laVals(9).Length > 0 Then
                                    loDomReceptor.municipio = laVals(9).Trim
                                End If
                                If laVals(10).Length > 0 Then
                                    loDomReceptor.estado = laVals(10).Trim
                                End If
                                If laVals(11).Length > 0 Then
                                    loDomReceptor.pais = laVals(11).Trim
                                Else
                                    tcErrores &= "El campo Pais del domicilio del receptor no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                                If laVals(12).Length > 0 Then
                                    loDomReceptor.codigoPostal = laVals(12).Trim
                                End If
                                loReceptor.Domicilio = loDomReceptor
                                loComprobante.Receptor = loReceptor

                            End If

                        ' Detail record with 13 fields: id, quantity, unit, description, unit
                        ' value, amount, IVA rate, IVA amount, IEPS rate, IEPS amount, cuenta
                        ' predial and acumulable flag.
                        Case "DF"
                            If laVals.Length < 13 Then
                                tcErrores &= "El registro DF está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                ' Before a new concept starts, the items gathered for the previous
                                ' one (parts, customs data, cuenta predial) are attached to it:
                                ' always to its extended entry, and to the CFDI list only when it
                                ' was acumulable. After any error the items are dropped, since the
                                ' previous concept may never have been added.
                                If Not laPartidas Is Nothing AndAlso laPartidas.Length > 0 AndAlso tcErrores.Length = 0 Then
                                    'Se guarda el detalle que se haya creado
                                    If lbAcumulable Then
                                        loConceptos(loConceptos.Count - 1).Items = laPartidas
                                    End If
                                    toConceptosExtendidos(toConceptosExtendidos.Count - 1).ComprobanteConcepto.Items = laPartidas
                                End If

                                ' ReDim to -1 gives an empty item array for the new concept.
                                ReDim laPartidas(-1)

                                Dim loConcepto As New ComprobanteConcepto
                                If laVals(1).Length > 0 Then
                                    loConcepto.noIdentificacion = laVals(1).Trim
                                End If

                                If laVals(2).Length > 0 Then
                                    ' Parses with the current culture directly into the concept.
                                    ' Non-numeric text gives 0, which is not negative and so is
                                    ' accepted.
                                    Decimal.TryParse(laVals(2), loConcepto.cantidad)
                                    If loConcepto.cantidad < 0 Then
                                        tcErrores &= "La Cantidad de un Concepto es invalido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "La Cantidad de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(3).Length > 0 Then
                                    loConcepto.unidad = laVals(3).Trim
                                End If

                                ' The description is always set, and each backslash becomes a line
                                ' break.
                                loConcepto.descripcion = laVals(4).Trim.Replace("\", vbCrLf)

                                If laVals(5).Length > 0 Then
                                    Decimal.TryParse(laVals(5), loConcepto.valorUnitario)
                                    If loConcepto.valorUnitario < 0 Then
                                        tcErrores &= "El Valor Unitario de un Concepto es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Valor Unitario de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If


                                If laVals(6).Length > 0 Then
                                    Decimal.TryParse(laVals(6), loConcepto.importe)
                                    If loConcepto.importe < 0 Then
                                        tcErrores &= "El Importe de un Concepto es inválido (Negativo). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    ElseIf Math.Abs(loConcepto.importe - (loConcepto.valorUnitario * loConcepto.cantidad)) > 0.019999 Then
                                        tcErrores &= "El Importe de un Concepto es inválido (No cuadra con la cantidad y precio unitario especificados).  Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Importe de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If
                                ' An empty rate field marks the concept as having no IVA and
                                ' parses as rate 0, which is valid. Rates are percentages compared
                                ' with 0, IVA_FRONTERA and IVA_INTERIOR.
                                lbSinIVA = laVals(7) = ""
                                Decimal.TryParse(laVals(7), lnTasaIVAPartida)
                                If lnTasaIVAPartida <> 0 And lnTasaIVAPartida <> IVA_FRONTERA And lnTasaIVAPartida <> IVA_INTERIOR Then
                                    tcErrores &= "La tasa de IVA de un concepto no es valida. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lnImporteIVA = 0
                                If laVals(8).Length > 0 Then
                                    Decimal.TryParse(laVals(8), lnImporteIVA)
                                    If lnImporteIVA < 0 Then
                                        tcErrores &= "Importe del IVA es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                    ' With a positive rate and a positive amount, a zero IVA
                                    ' amount is rejected. The IVA amount is not recomputed from
                                    ' rate times amount.
                                    If lnTasaIVAPartida > 0 And loConcepto.importe > 0 And lnImporteIVA = 0 Then
                                        tcErrores &= "Si la Tasa de IVA y el importe son mayores que cero, el importe del IVA no puede ser cero. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Importe de IVA de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' A rate of 0, including an empty rate, combined with any nonzero
                                ' IVA amount is rejected.
                                If lnTasaIVAPartida = 0 And lnImporteIVA <> 0 Then
                                    tcErrores &= "Se declaró un IVA Tasa 0 o Excento pero el Importe del IVA es mayor que cero. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lnTasaIEPSPartida = 0
                                ' An empty or non-numeric IEPS rate parses as 0 and means no IEPS
                                ' rate.
                                Decimal.TryParse(laVals(9), lnTasaIEPSPartida)
                                If lnTasaIEPSPartida < 0 Then
                                    tcErrores &= "El campo 'Tasa IEPS' de un registro DF (Detalle de Factura) es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lnImporteIEPS = 0
                                If laVals(10).Length > 0 Then
                                    Decimal.TryParse(laVals(10), lnImporteIEPS)
                                    If lnTasaIEPSPartida > 0 AndAlso lnImporteIEPS <= 0 Then
                                        tcErrores &= "Si la Tasa de IEPS es mayor a cero, el importe del IEPS no puede ser cero o inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    ElseIf lnImporteIEPS < 0 Then
                                        tcErrores &= "El campo 'Importe IEPS' es inválido en registro DF (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Importe de IEPS de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(11).Length > 0 Then
                                    Dim loCtaPredi As New ComprobanteConceptoCuentaPredial
                                    loCtaPredi.numero = laVals(11).Trim
                                    ' A cuenta predial replaces the item array with a single
                                    ' element. Parts and customs records that follow are appended
                                    ' after it.
                                    ReDim laPartidas(0)   'Agrega soporte para dos items uno tipo ComprobanteConceptoCuentaPredial y otro tipo ComprobanteConceptoInformacionAduanera()
                                    laPartidas(0) = loCtaPredi
                                End If

                                lbAcumulable = False
                                If laVals(12).Length > 0 Then
                                    Select Case laVals(12).ToUpper
                                        Case "S"
                                            lbAcumulable = True
                                        Case "N"
                                            lbAcumulable = False
                                        Case Else
                                            tcErrores &= "El campo 'Acumulable' es inválido en el registro DF (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End Select
                                Else
                                    tcErrores &= "El campo 'Acumulable' no fué definido en el registro DF (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' A concept with zero unit value and zero amount is treated as
                                ' non-acumulable whatever its flag says, so it joins neither the
                                ' CFDI concepts nor the tax sums.
                                If lbAcumulable AndAlso loConcepto.valorUnitario = 0 AndAlso loConcepto.importe = 0 Then
                                    lbAcumulable = False
                                End If

                                ' Only acumulable concepts need a description; non-acumulable ones
                                ' may be blank.
                                If (lbAcumulable And loConcepto.descripcion.Trim.Length = 0) Then
                                    tcErrores &= "La Descripcion de un Concepto acumulable no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                'Consolidar IVA, se acumula el IVA trasladado según la seccion de '(Da igual a ESTA tasa:. ' si no hay una tasa igual, crea la tasa y calcula la base y el iva trasladado
                                'Actualizar Condensadores de IVA Trasladado e IEPS
                                If lbAcumulable Then
                                    If Not lnTasasIVA.Contains(lnTasaIVAPartida) Then
                                        ' The order of these resizes matters. lnBasesIVA is grown from
                                        ' the old UBound of lnTasasIVA before that array grows.
                                        ' lnImportesIVA is then sized to the new UBound. The
                                        ' three arrays stay parallel by index: rate, base sum, IVA
                                        ' sum.
                                        ReDim Preserve lnBasesIVA(UBound(lnTasasIVA) + 1)
                                        ReDim Preserve lnTasasIVA(UBound(lnTasasIVA) + 1)
                                        ReDim Preserve lnImportesIVA(UBound(lnTasasIVA))
                                        lnTasasIVA(UBound(lnTasasIVA)) = lnTasaIVAPartida
                                        ' A fourth distinct rate is an error. With only 0, 11 and
                                        ' 16 accepted, this happens only after an invalid rate has
                                        ' already been reported.
                                        If lnTasasIVA.Length > 3 Then
                                            tcErrores &= "Se está manejando mas de tres tasas de IVA en el mismo comprobante en registro DF (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        End If
                                    End If

                                    ' Array.IndexOf finds this rate's slot, new or existing, so
                                    ' amounts at the same rate add up. Example: two concepts at 16
                                    ' with amounts 100 and 50 and IVA 16 and 8 leave base 150 and
                                    ' IVA 24 at that index.
                                    lnBasesIVA(Array.IndexOf(lnTasasIVA, lnTasaIVAPartida)) += loConcepto.importe
                                    lnImportesIVA(Array.IndexOf(lnTasasIVA, lnTasaIVAPartida)) += lnImporteIVA
                                End If

                                ' Only IEPS rates above zero are tracked. The two arrays grow
                                ' together and have no limit on the number of rates.
                                If lbAcumulable AndAlso lnTasaIEPSPartida > 0 Then
                                    If Not lnTasaIEPS.Contains(lnTasaIEPSPartida) Then
                                        ReDim Preserve lnTasaIEPS(UBound(lnTasaIEPS) + 1)
                                        ReDim Preserve lnIEPS(UBound(lnTasaIEPS))
                                        lnTasaIEPS(UBound(lnTasaIEPS)) = lnTasaIEPSPartida
                                    End If
                                    lnIEPS(Array.IndexOf(lnTasaIEPS, lnTasaIEPSPartida)) += lnImporteIEPS

                                End If

                                ' Concepts are recorded only while no error exists. After the
                                ' first error, later lines are still checked but not added, and
                                ' the running IVA and IEPS totals stop growing.
                                If tcErrores.Length = 0 Then
                                    If lbAcumulable Then
                                        loConceptos.Add(loConcepto)
                                        lnIVATrasladadoPartidas += lnImporteIVA
                                        lnIEPSTrasladadoPartidas += lnImporteIEPS
                                    Else
                                        ' Non-acumulable amounts go into lnTotalDescuento.
                                        ' loComprobante.descuento was already set from the header,
                                        ' so this sum does not reach the XML.
                                        lnTotalDescuento += loConcepto.importe
                                    End If
                                    ' Each error-free concept, acumulable or not, goes into the
                                    ' extended list with its rates, tax amounts and no-IVA flag.
                                    ' Only acumulable ones reach the CFDI.
                                    toConceptosExtendidos.Add(New ComprobanteConceptoExt_cfdv3(loConcepto, lbAcumulable, lnTasaIVAPartida, lnTasaIEPSPartida, lnImporteIVA, lnImporteIEPS, lbSinIVA))
                                End If
                            End If
                        ' Simplified detail with 11 fields: id, quantity, unit, description,
                        ' amount, IVA rate, IVA amount, acumulable flag, IEPS rate and IEPS
                        ' amount. It has no unit-value or cuenta predial field, and the unit value
                        ' is derived from amount and quantity.
                        Case "DFS"
                            If laVals.Length < 11 Then
                                tcErrores &= "El registro DFS está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                If Not laPartidas Is Nothing AndAlso laPartidas.Length > 0 AndAlso tcErrores.Length = 0 Then
                                    'Se guarda el detalle que se haya creado
                                    If lbAcumulable Then
                                        loConceptos(loConceptos.Count - 1).Items = laPartidas
                                    End If
                                    toConceptosExtendidos(toConceptosExtendidos.Count - 1).ComprobanteConcepto.Items = laPartidas
                                End If

                                ReDim laPartidas(-1)

                                Dim loConcepto As New ComprobanteConcepto
                                If laVals(1).Length > 0 Then
                                    loConcepto.noIdentificacion = laVals(1).Trim
                                End If

                                If laVals(2).Length > 0 Then
                                    Decimal.TryParse(laVals(2), loConcepto.cantidad)
                                    If loConcepto.cantidad < 0 Then
                                        tcErrores &= "La Cantidad de un Concepto es invalido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "La Cantidad de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(3).Length > 0 Then
                                    loConcepto.unidad = laVals(3).Trim
                                End If

                                loConcepto.descripcion = laVals(4).Trim.Replace("\", vbCrLf)

                                If laVals(5).Length > 0 Then
                                    Decimal.TryParse(laVals(5), loConcepto.importe)
                                    If loConcepto.importe < 0 Then
                                        tcErrores &= "El Importe de un Concepto es invalido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Importe de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' Example: amount 100 and quantity 3 give 33.333333. A quantity of
                                ' 1 or less, including 0 or 0.5, copies the amount as the unit
                                ' value.
                                If loConcepto.cantidad > 1 Then
                                    loConcepto.valorUnitario = Math.Round(loConcepto.importe / loConcepto.cantidad, 6)
                                Else
                                    loConcepto.valorUnitario = loConcepto.importe
                                End If


                                ' Unlike DF, the field is trimmed here, so a field of spaces also
                                ' counts as having no IVA.
                                lbSinIVA = laVals(6).Trim = "" 'Se asume que si no se incluye asinIVA, esta definido o el IVA 0 es el default y significa que si tiene IVA
                                lnTasaIVAPartida = 0
                                Decimal.TryParse(laVals(6), lnTasaIVAPartida)
                                If lnTasaIVAPartida <> 0 And lnTasaIVAPartida <> IVA_FRONTERA And lnTasaIVAPartida <> IVA_INTERIOR Then
                                    tcErrores &= "La tasa de IVA de un concepto no es valida. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lnImporteIVA = 0
                                If laVals(7).Length > 0 Then
                                    Decimal.TryParse(laVals(7), lnImporteIVA)
                                    If lnImporteIVA < 0 Then
                                        tcErrores &= "Importe del IVA es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                    If lnTasaIVAPartida > 0 And loConcepto.importe > 0 And lnImporteIVA = 0 Then
                                        tcErrores &= "Si la Tasa de IVA y el importe son mayores que cero, el importe del IVA no puede ser cero. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Importe de IVA de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If lnTasaIVAPartida = 0 And lnImporteIVA <> 0 Then
                                    tcErrores &= "Se declaró un IVA Tasa 0 o Excento pero el Importe del IVA es mayor que cero. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lbAcumulable = False
                                If laVals(8).Length > 0 Then
                                    Select Case laVals(8).ToUpper
                                        Case "S"
                                            lbAcumulable = True
                                        Case "N"
                                            lbAcumulable = False
                                        Case Else
                                            tcErrores &= "El campo 'Acumulable' es inválido en el registro DFS (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End Select
                                Else
                                    tcErrores &= "El campo 'Acumulable' no fué definido en el registro DFS (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lnTasaIEPSPartida = 0
                                Decimal.TryParse(laVals(9), lnTasaIEPSPartida)
                                If lnTasaIEPSPartida < 0 Then
                                    tcErrores &= "El campo 'Tasa IEPS' de un registro DFS (Detalle de Factura) es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                lnImporteIEPS = 0
                                If laVals(10).Length > 0 Then
                                    Decimal.TryParse(laVals(10), lnImporteIEPS)
                                    If lnTasaIEPSPartida > 0 AndAlso lnImporteIEPS <= 0 Then
                                        tcErrores &= "Si la Tasa de IEPS es mayor a cero, el importe del IEPS no puede ser cero o inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    ElseIf lnImporteIEPS < 0 Then
                                        tcErrores &= "El campo 'Importe IEPS' es inválido en registro DFS (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El Importe de IEPS de un Concepto no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' As in DF, a concept with zero unit value and zero amount drops
                                ' out of the acumulable set.
                                If lbAcumulable AndAlso loConcepto.valorUnitario = 0 AndAlso loConcepto.importe = 0 Then
                                    lbAcumulable = False
                                End If

                                If (lbAcumulable And loConcepto.descripcion.Trim.Length = 0) Then
                                    tcErrores &= "La Descripcion de un Concepto acumulable no existe. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                'Consolidar IVA, se acumula el IVA trasladado según la seccion de '(Da igual a ESTA tasa:. ' si no hay una tasa igual, crea la tasa y calcula la base y el iva trasladado
                                'Actualizar Condensadores de IVA Trasladado e IEPS
                                If lbAcumulable Then
                                    If Not lnTasasIVA.Contains(lnTasaIVAPartida) Then
                                        ReDim Preserve lnBasesIVA(UBound(lnTasasIVA) + 1)
                                        ReDim Preserve lnTasasIVA(UBound(lnTasasIVA) + 1)
                                        ReDim Preserve lnImportesIVA(UBound(lnTasasIVA))
                                        lnTasasIVA(UBound(lnTasasIVA)) = lnTasaIVAPartida
                                        If lnTasasIVA.Length > 3 Then
                                            tcErrores &= "Se está manejando mas de tres tasas de IVA en el mismo comprobante en registro DF (Detalle de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        End If
                                    End If

                                    lnBasesIVA(Array.IndexOf(lnTasasIVA, lnTasaIVAPartida)) += loConcepto.importe
                                    lnImportesIVA(Array.IndexOf(lnTasasIVA, lnTasaIVAPartida)) += lnImporteIVA
                                End If

                                If lbAcumulable AndAlso lnTasaIEPSPartida > 0 Then
                                    If Not lnTasaIEPS.Contains(lnTasaIEPSPartida) Then
                                        ReDim Preserve lnTasaIEPS(UBound(lnTasaIEPS) + 1)
                                        ReDim Preserve lnIEPS(UBound(lnTasaIEPS))
                                        lnTasaIEPS(UBound(lnTasaIEPS)) = lnTasaIEPSPartida
                                    End If
                                    lnIEPS(Array.IndexOf(lnTasaIEPS, lnTasaIEPSPartida)) += lnImporteIEPS

                                End If

                                If tcErrores.Length = 0 Then
                                    If lbAcumulable Then
                                        loConceptos.Add(loConcepto)
                                        lnIVATrasladadoPartidas += lnImporteIVA
                                        lnIEPSTrasladadoPartidas += lnImporteIEPS
                                    Else
                                        lnTotalDescuento += loConcepto.importe
                                    End If
                                    toConceptosExtendidos.Add(New ComprobanteConceptoExt_cfdv3(loConcepto, lbAcumulable, lnTasaIVAPartida, lnTasaIEPSPartida, lnImporteIVA, lnImporteIEPS, lbSinIVA))
                                End If
                            End If
                        ' A part of the current concept, with 7 fields: id, quantity, unit,
                        ' description, unit value and amount. It is appended to laPartidas and
                        ' attached to the concept when the next DF or DFS arrives, or after the
                        ' last record.
                        Case "PA"
                            Dim loConceptoParte As New ComprobanteConceptoParte

                            If laVals.Length < 7 Then
                                tcErrores &= "El registro PA está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                If laVals(1).Length > 0 Then
                                    loConceptoParte.noIdentificacion = laVals(1).Trim
                                End If
                                If laVals(2).Length > 0 Then
                                    Decimal.TryParse(laVals(2), loConceptoParte.cantidad)
                                    ' Only a zero quantity, including non-numeric text that parses
                                    ' to 0, is rejected here.
                                    If loConceptoParte.cantidad = 0 Then
                                        tcErrores &= "El campo 'Cantidad' de un registro de tipo 'Parte' es cero o inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                Else
                                    tcErrores &= "El campo 'Cantidad' de un registro de tipo 'Parte' está vacío. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(3).Length > 0 Then
                                    loConceptoParte.unidad = laVals(3).Trim
                                End If

                                If laVals(4).Length > 0 Then
                                    loConceptoParte.descripcion = laVals(4).Trim.Replace("\", vbCrLf)
                                Else
                                    tcErrores &= "El campo 'Descripcion' de un registro de tipo 'Parte' está vacío. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(5).Length > 0 Then
                                    Decimal.TryParse(laVals(5), loConceptoParte.valorUnitario)
                                    If loConceptoParte.valorUnitario < 0 Then
                                        tcErrores &= "El campo 'Valor Unitario' de un registro de tipo 'Parte' es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                End If
                                ' The unit value and the amount are written to the XML only when
                                ' they are positive.
                                loConceptoParte.valorUnitarioSpecified = loConceptoParte.valorUnitario > 0

                                If laVals(6).Length > 0 Then
                                    Decimal.TryParse(laVals(6), loConceptoParte.importe)
                                    If loConceptoParte.importe < 0 Then
                                        tcErrores &= "El campo 'Importe' de un registro de tipo 'Parte' es inválido. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    ElseIf loConceptoParte.importe > 0 AndAlso loConceptoParte.valorUnitario > 0 AndAlso loConceptoParte.importe <> (loConceptoParte.cantidad * loConceptoParte.valorUnitario) Then
                                        tcErrores &= "Se especificó un Valor unitario [" & loConceptoParte.valorUnitario.ToString("###,###,###,##0.000000") & "] e importe [" & loConceptoParte.importe.ToString("###,###,###,##0.000000") & "] que no son coherentes con el campo Cantidad [" & loConceptoParte.cantidad.ToString("###,###,###,##0.000000") & "] en registro PA (Parte). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                End If
                                loConceptoParte.importeSpecified = loConceptoParte.importe > 0

                                If tcErrores.Length = 0 Then
                                    ' The item array grows by one, so parts accumulate in file
                                    ' order.
                                    ReDim Preserve laPartidas(UBound(laPartidas) + 1)
                                    laPartidas(UBound(laPartidas)) = loConceptoParte
                                End If
                            End If
                        Case "IA"
                            Dim loInfAduanera As New t_InformacionAduanera
                            Dim lcPedimento As String = "", lcAduana As String = ""
                            Dim lnLen As Integer = 0

                            If laVals.Length < 4 Then
                                tcErrores &= "El registro IA está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                If laVals(1).Length > 0 Then
                                    lcPedimento = laVals(1).Trim
                                    ' The pedimento must be 14 or 15 characters of the digits 0 to
                                    ' 9. The first non-digit is reported once and ends the scan.
                                    If lcPedimento.Length < 14 Or lcPedimento.Length > 15 Then
                                        tcErrores &= "El campo 'Pedimento' tiene longitud inválida, debe medir 14 o 15 caracteres en registro IA (Informacion Aduanera). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Else
                                        For lnLen = 0 To lcPedimento.Length - 1
                                            If lcPedimento.Substring(lnLen, 1) < "0" Or lcPedimento.Substring(lnLen, 1) > "9" Then
                                                tcErrores &= "El campo 'Pedimento' tiene contiene caracteres invalidos (Debe estar formado solo de los digito 0 al 9) en registro IA (Informacion Aduanera). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    tcErrores &= "El campo 'Pedimento del registro de 'Informacion Aduanera' esta vacío. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(2).Length > 0 Then
                                    ' A date that does not parse leaves the default Date value and
                                    ' adds no message.
                                    Date.TryParse(laVals(2).Trim, loInfAduanera.fecha)
                                Else
                                    tcErrores &= "El campo 'Fecha de Pedimento' del registro de 'Informacion Aduanera' está vacío. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                If laVals(3).Length > 0 Then
                                    ' The customs name is uppercased, and every character other
                                    ' than A to Z, space and comma is removed, so 'Nuevo Laredo-2'
                                    ' becomes 'NUEVO LAREDO'. The index advances only when a
                                    ' character is kept, because a removal shifts the next
                                    ' character into the same position.
                                    lcAduana = laVals(3).Trim.ToUpper
                                    lnLen = 0
                                    Do While lnLen < lcAduana.Length
                                        If (lcAduana.Substring(lnLen, 1) < "A" Or lcAduana.Substring(lnLen, 1) > "Z") And lcAduana.Substring(lnLen, 1) <> " " And lcAduana.Substring(lnLen, 1) <> "," Then
                                            lcAduana = lcAduana.Substring(0, lnLen) & lcAduana.Substring(lnLen + 1)
                                        Else
                                            lnLen += 1
                                        End If
                                    Loop
                                    loInfAduanera.aduana = lcAduana
                                Else
                                    tcErrores &= "El campo 'Nombre de Aduana' del registro de 'Informacion Aduanera' está vacío. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                End If

                                ' Both values are assigned even when a check failed. The record is
                                ' attached only when tcErrores is empty.
                                loInfAduanera.numero = lcPedimento
                                loInfAduanera.aduana = lcAduana

                                If tcErrores.Length = 0 Then
                                    ' Placement depends on the previous record. After DF or DFS
                                    ' the customs data belongs to the concept and joins its items.
                                    ' After PA it goes inside the last part, which may hold only
                                    ' one entry. The PA branch requires the first item to be a
                                    ' part, so it fails for a concept whose DF carried a cuenta
                                    ' predial.
                                    If lcRegistroAnterior = "DF" Or lcRegistroAnterior = "DFS" Then
                                        ReDim Preserve laPartidas(UBound(laPartidas) + 1)
                                        laPartidas(UBound(laPartidas)) = loInfAduanera
                                    ElseIf lcRegistroAnterior = "PA" Then
                                        If Not laPartidas Is Nothing AndAlso laPartidas.Count > 0 AndAlso laPartidas(0).GetType.FullName = GetType(ComprobanteConceptoParte).FullName Then
                                            If CType(laPartidas(UBound(laPartidas)), ComprobanteConceptoParte).InformacionAduanera Is Nothing OrElse CType(laPartidas(UBound(laPartidas)), ComprobanteConceptoParte).InformacionAduanera.Count = 0 Then
                                                CType(laPartidas(UBound(laPartidas)), ComprobanteConceptoParte).InformacionAduanera = New t_InformacionAduanera() {loInfAduanera}
                                            Else
                                                tcErrores &= "En esta version de MireRix solo se permite un Registro de Informacion aduanera por registro de PARTES. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                            End If
                                        Else
                                            tcErrores &= "No se encontró el registro de PARTES en donde grabar la información aduanera. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                        End If
                                    Else
                                        tcErrores &= "Registro de información aduanera fuera de orden (Debe seguir a un registro DF,DFS o PA). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    End If
                                End If
                            End If
                        Case "AD"
                            ' Each AD record only adds an error. Parsing continues, but the
                            ' invoice is not built.
                            tcErrores &= "Todavia no manejamos ADDENDAs, favor de llamar a soporte tecnico de VELNOVIA DE MEXICO al 555-0100. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf

                        ' Cancellation request with at least 4 fields: RFC, serie, folio and an
                        ' optional e-mail. On success the document becomes a single Cancelacion
                        ' root. Because the header type becomes CA, no Comprobante is built after
                        ' the loop.
                        Case "CA" 'Cancelación de Documentos
                            Dim lcSerieCancelacion As String = ""
                            Dim lnFolioCancelacion As Decimal = 0.00

                            If toKeyValuePairs Is Nothing Then toKeyValuePairs = New System.Collections.Specialized.NameValueCollection
                            lcTipoEncabezado = "CA"

                            If laVals.Length < 4 Then
                                tcErrores &= "El registro CA está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If

                            If laVals(1).Length > 0 Then
                                lcRFCEmisor = laVals(1).Trim
                                loEmp = loEmpresaDal.GetByRFC(lcRFCEmisor)
                                If loEmp Is Nothing Then
                                    tcErrores &= "El RFC del Emisor [" & lcRFCEmisor & "] no esta registrado en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                ElseIf loEmp.Status <= 0 Then
                                    tcErrores &= "El RFC del Emisor [" & lcRFCEmisor & "] no está activo en el sistema. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                    Return Loxmldoc
                                End If
                            Else
                                tcErrores &= "El campo 'RFC del Emisor' no fué especificado en el campo EFS (Encabezado de Factura). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            End If

                            lcSerieCancelacion = laVals(2).Trim
                            If laVals(3).Length > 0 Then
                                ' The folio must parse to a positive number. An empty or
                                ' non-numeric field leaves 0 and is rejected.
                                Decimal.TryParse(laVals(3).Trim, lnFolioCancelacion)
                            End If
                            If lnFolioCancelacion <= 0 Then
                                tcErrores &= "El campo 'Folio' es cero o no fué especificado en el campo CA (Cancelacion de CFD). Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                            End If

                            If laVals.Length > 4 Then
                                toKeyValuePairs.Set("eMail EnviarA", laVals(4).Trim)
                            End If

                            If tcErrores.Length = 0 Then
                                'Se genera el Xml de cancelación
                                Dim loCancelacion As XmlElement
                                ' RemoveAll clears whatever the document held before the
                                ' declaration and the root are added.
                                Loxmldoc.RemoveAll()
                                Loxmldoc.AppendChild(Loxmldoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing))
                                loCancelacion = Loxmldoc.CreateElement("Cancelacion")
                                loCancelacion.SetAttribute("rfc", lcRFCEmisor.Trim)
                                loCancelacion.SetAttribute("serie", lcSerieCancelacion)
                                ' Written as a whole number without grouping, for example 456
                                ' becomes '456'.
                                loCancelacion.SetAttribute("folio", lnFolioCancelacion.ToString("#################0"))
                                ' With IsEmpty False the element is written with an explicit end
                                ' tag instead of as a self-closing tag.
                                loCancelacion.IsEmpty = False
                                Loxmldoc.AppendChild(loCancelacion)
                            End If

                        Case "FN"
                            If laVals.Length < 2 Then
                                tcErrores &= "El registro FN está incompleto. Le faltan campos. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                                Return Loxmldoc
                            Else
                                ' Once FN has been read, lines whose first field is blank are
                                ' ignored instead of failing.
                                lbRegistroFin = True
                            End If

                        Case Else
                            ' And binds tighter than Or, so this reads as: after FN with a blank
                            ' first field, or a first field that is a form feed. Form-feed lines
                            ' are skipped anywhere, blank ones only after FN. Any other unknown
                            ' type returns Nothing at once, unlike the other early exits.
                            If lbRegistroFin And (laVals(0).Trim.Length = 0 AndAlso laVals.Length >= 1) Or laVals(0) = vbFormFeed Then
                                'No se hace nada
                            Else
                                tcErrores &= "Se encontró un registro inválido [" & laVals(0) & "]. Linea " & s_lnLineNumber.ToString() & vbCrLf
                                Return Nothing
                            End If
                    End Select
                    ' Remembered for the next IA record, which uses it to decide where its customs
                    ' data goes. Records that return early never reach this line.
                    lcRegistroAnterior = laVals(0)
                Next

                'Prorratea diferencia de IVA de partidas vs IVA de encabezado
                If Math.Abs(lnIVATrasladado - lnIVATrasladadoPartidas) >= 0.00001 Then
                    'Se deben prorratear los centavos gracias a que ninguna tasa de IVA esta cuadrando
                    Dim lnDiferenciaIVA As Decimal = (lnIVATrasladado - lnIVATrasladadoPartidas), lnDifIVAprorrat As Decimal = 0.0, lnTempDifPRorrat As Decimal = 0.0
                    ' Differences up to the company tolerance are spread over the concepts, and
                    ' larger ones are reported. Example: header IVA 160.00 against concept IVA
                    ' 80.005 + 79.990 = 159.995 leaves 0.005, which a tolerance of 0.01 allows.
                    If Math.Abs(lnDiferenciaIVA) > lnDiferenciaMaxPermDiferenciaIVA Then
                        tcErrores &= "No cuadra el IVA de las partidas de la factura vs el IVA del registro EF (Encabezado de Factura)[" & lnIVATrasladadoPartidas.ToString("###,###,###,##0.000000") & " vs. " & lnIVATrasladado.ToString("###,###,###,##0.000000") & "]. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                    Else
                        ' Each acumulable concept with IVA above zero gets the difference times
                        ' its IVA divided by lnIVATrasladadoPartidas, added to its own ImporteIVA
                        ' and to its rate's slot. The divisor grows after each share, so in the
                        ' example the shares are about 0.0025002 and 0.0024997. With no such
                        ' concept nothing is divided.
                        For Each loConctp In toConceptosExtendidos
                            If loConctp.Acumulable AndAlso loConctp.ImporteIVA > 0 Then
                                lnDifIVAprorrat = (lnDiferenciaIVA * (loConctp.ImporteIVA / lnIVATrasladadoPartidas))
                                loConctp.ImporteIVA += lnDifIVAprorrat
                                lnTempDifPRorrat += lnDifIVAprorrat
                                lnIVATrasladadoPartidas += lnDifIVAprorrat
                                lnImportesIVA(Array.IndexOf(lnTasasIVA, loConctp.TasaIVA)) += lnDifIVAprorrat
                            End If
                        Next
                        ' The totals are rounded to six decimals after spreading, with halves
                        ' going away from zero.
                        lnIVATrasladadoPartidas = Math.Round(lnIVATrasladadoPartidas, 6, MidpointRounding.AwayFromZero)
                        For I As Integer = 0 To lnImportesIVA.Length - 1
                            lnImportesIVA(I) = Math.Round(lnImportesIVA(I), 6, MidpointRounding.AwayFromZero)
                        Next
                        ' The spread shares must add up to the difference within 0.001. In the
                        ' example they sum to about 0.0049999, well inside that.
                        If Math.Abs(lnDiferenciaIVA - lnTempDifPRorrat) > 0.001D Then
                            tcErrores &= "Error al intentar prorratear diferencia de IVA de partidas vs IVA de encabezado entre las partidas [" & lnIVATrasladadoPartidas.ToString("###,###,###,##0.000000") & " vs. " & lnIVATrasladado.ToString("###,###,###,##0.000000") & "]. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                        End If
                    End If
                End If

                'Se valida la correspondencia de Importe de IEPS de las partidas vs. Importe del IEPS en el encabezado 
                If Math.Abs(lnIEPSTrasladadoPartidas - lnIEPSTrasladado) >= 0.01 Then
                    ' IEPS is not spread: header and concept IEPS must agree within 0.01. For
                    ' example, 50.00 against 49.995 passes and 50.00 against 49.98 fails.
                    tcErrores &= "No cuadra el IEPS de las partidas de la factura vs el IEPS del registro EF (Encabezado de Factura)[" & lnIEPSTrasladadoPartidas.ToString("###,###,###,##0.000000") & " vs. " & lnIEPSTrasladado.ToString("###,###,###,##0.000000") & "]. Linea " & s_lnLineNumber.ToString() & "(" & tcNombreArchivo & ")" & vbCrLf
                End If

                'Si cuado, se crean las partidas
                If tcErrores.Length = 0 AndAlso (lcTipoEncabezado = "EF" Or lcTipoEncabezado = "EFS") Then
                    'Guarda las partidas que haya por guardar
                    If Not laPartidas Is Nothing AndAlso laPartidas.Length > 0 Then
                        ' Items gathered after the last DF or DFS are attached here, since no
                        ' later detail record triggers the flush.
                        If lbAcumulable Then
                            loConceptos(loConceptos.Count - 1).Items = laPartidas
                        End If
                        toConceptosExtendidos(toConceptosExtendidos.Count - 1).ComprobanteConcepto.Items = laPartidas
                    End If

                    'Pasa de lista de conceptos a objeto de conceptos
                    Dim laConceptos(loConceptos.Count - 1) As ComprobanteConcepto
                    ' The list is copied into an array because the Conceptos member takes an
                    ' array.
                    Dim lnIndPartida As Integer = 0
                    For Each loConcepto As ComprobanteConcepto In loConceptos
                        laConceptos(lnIndPartida) = loConcepto
                        lnIndPartida += 1
                    Next

                    ' With zero invoices enabled and no acumulable concept, one placeholder
                    ' concept 'Varios' with quantity 1 and zero amounts is added, so the CFDI has
                    ' a concept. It is also recorded in the extended list as acumulable and
                    ' without IVA.
                    If laConceptos.Count = 0 And lbFacEnCero Then
                        ReDim laConceptos(0)
                        laConceptos(0) = New ComprobanteConcepto
                        laConceptos(0).cantidad = 1
                        laConceptos(0).descripcion = "Varios"
                        laConceptos(0).importe = 0.0
                        laConceptos(0).valorUnitario = 0.0
                        toConceptosExtendidos.Add(New ComprobanteConceptoExt_cfdv3(laConceptos(0), True, 0, 0, 0.0, 0.0, True))
                    End If

                    loComprobante.Conceptos = laConceptos

                    Dim lnTotImpuestosTrasladados As Decimal = 0, lnTotImpuestosRetenidos As Decimal = 0

                    ' Transferred taxes come from the concept sums after IVA spreading, not from
                    ' the header fields. Retained taxes come from the header alone.
                    lnTotImpuestosTrasladados = lnIVATrasladadoPartidas + lnIEPSTrasladadoPartidas
                    lnTotImpuestosRetenidos = lnTotalImpuestosRetenidos + lnISR

                    Dim loImpuestos As New ComprobanteImpuestos
                    Dim loTraslado As ComprobanteImpuestosTraslado = Nothing, loTrasladoIEPS As ComprobanteImpuestosTraslado = Nothing
                    Dim laTraslados() As ComprobanteImpuestosTraslado = New ComprobanteImpuestosTraslado() {}
                    ' Writes one IVA transfer per distinct rate, including rate 0 with a zero
                    ' amount. Bases are also published as Tot_IVA_TrasladadoBase1 to 3 in order of
                    ' first appearance, and under the Cero, Frontera or Interior keys; every other
                    ' rate lands in Interior. Up to six decimals without trailing zeros, so 1234.5
                    ' gives '1234.5'.
                    For lnIndexIVA As Integer = 0 To lnTasasIVA.Length - 1
                        loTraslado = New ComprobanteImpuestosTraslado
                        loTraslado.importe = lnImportesIVA(lnIndexIVA)
                        loTraslado.impuesto = ComprobanteImpuestosTrasladoImpuesto.IVA
                        loTraslado.tasa = lnTasasIVA(lnIndexIVA)
                        ReDim Preserve laTraslados(UBound(laTraslados) + 1)
                        laTraslados(UBound(laTraslados)) = loTraslado

                        toKeyValuePairs.Set("Tot_IVA_TrasladadoBase" & String.Format("{0:0}", lnIndexIVA + 1), String.Format("{0:#################0.######}", lnBasesIVA(lnIndexIVA)))

                        If lnTasasIVA(lnIndexIVA) = 0 Then
                            toKeyValuePairs.Set("Tot_IVA_TrasladadoCeroBase", String.Format("{0:#################0.######}", lnBasesIVA(lnIndexIVA)))
                            toKeyValuePairs.Set("Tot_IVA_TrasladadoCero", String.Format("{0:#################0.######}", lnImportesIVA(lnIndexIVA)))
                        ElseIf lnTasasIVA(lnIndexIVA) = IVA_FRONTERA Then
                            toKeyValuePairs.Set("Tot_IVA_TrasladadoFronteraBase", String.Format("{0:#################0.######}", lnBasesIVA(lnIndexIVA)))
                            toKeyValuePairs.Set("Tot_IVA_TrasladadoFrontera", String.Format("{0:#################0.######}", lnImportesIVA(lnIndexIVA)))
                        Else
                            toKeyValuePairs.Set("Tot_IVA_TrasladadoInteriorBase", String.Format("{0:#################0.######}", lnBasesIVA(lnIndexIVA)))
                            toKeyValuePairs.Set("Tot_IVA_TrasladadoInterior", String.Format("{0:#################0.######}", lnImportesIVA(lnIndexIVA)))
                        End If
                    Next

                    For lnIndexIEPS As Integer = 0 To lnTasaIEPS.Length - 1
                        ' IEPS transfers are written only for rates whose summed amount is
                        ' positive.
                        If lnIEPS(lnIndexIEPS) > 0 Then
                            loTrasladoIEPS = New ComprobanteImpuestosTraslado
                            loTrasladoIEPS.importe = lnIEPS(lnIndexIEPS)
                            loTrasladoIEPS.impuesto = ComprobanteImpuestosTrasladoImpuesto.IEPS
                            loTrasladoIEPS.tasa = lnTasaIEPS(lnIndexIEPS)
                            ReDim Preserve laTraslados(UBound(laTraslados) + 1)
                            laTraslados(UBound(laTraslados)) = loTrasladoIEPS
                        End If
                    Next

                    If laTraslados.Length > 0 Then
                        loImpuestos.Traslados = laTraslados
                    End If

                    ' The total of transferred taxes is written only when it is positive. The
                    ' Specified flag controls whether the attribute appears.
                    If lnTotImpuestosTrasladados > 0 Then
                        loImpuestos.totalImpuestosTrasladados = lnTotImpuestosTrasladados
                        loImpuestos.totalImpuestosTrasladadosSpecified = True
                    Else
                        loImpuestos.totalImpuestosTrasladadosSpecified = False
                    End If

                    ' Retentions appear only when header IVA retained or ISR is positive. Each
                    ' positive one becomes its own entry, IVA first, and their sum is the retained
                    ' total.
                    If lnTotImpuestosRetenidos > 0 Then
                        Dim laRetenidos() As ComprobanteImpuestosRetencion = New ComprobanteImpuestosRetencion() {}
                        Dim loIVARetenido As ComprobanteImpuestosRetencion = Nothing, loISRRetenido As ComprobanteImpuestosRetencion = Nothing
                        If lnTotalImpuestosRetenidos > 0 Then
                            loIVARetenido = New ComprobanteImpuestosRetencion
                            loIVARetenido.importe = lnTotalImpuestosRetenidos
                            loIVARetenido.impuesto = ComprobanteImpuestosRetencionImpuesto.IVA
                        End If
                        If lnISR > 0 Then
                            loISRRetenido = New ComprobanteImpuestosRetencion
                            loISRRetenido.importe = lnISR
                            loISRRetenido.impuesto = ComprobanteImpuestosRetencionImpuesto.ISR
                        End If
                        If Not loIVARetenido Is Nothing Then
                            ReDim Preserve laRetenidos(UBound(laRetenidos) + 1)
                            laRetenidos(UBound(laRetenidos)) = loIVARetenido
                        End If
                        If Not loISRRetenido Is Nothing Then
                            ReDim Preserve laRetenidos(UBound(laRetenidos) + 1)
                            laRetenidos(UBound(laRetenidos)) = loISRRetenido
                        End If

                        If laRetenidos.Length > 0 Then
                            loImpuestos.Retenciones = laRetenidos
                        End If

                        loImpuestos.totalImpuestosRetenidosSpecified = True
                        loImpuestos.totalImpuestosRetenidos = lnTotImpuestosRetenidos
                    Else
                        loImpuestos.totalImpuestosRetenidosSpecified = False
                    End If

                    loComprobante.Impuestos = loImpuestos

                    ' Placeholder values keep the three seal attributes present in the XML.
                    ' GeneraSello later replaces exactly these values.
                    loComprobante.sello = "0"                                   'sello
                    loComprobante.noCertificado = "00000000000000000000"        'noCertificado 
                    loComprobante.certificado = ""                              'certificado
                    ' Serialization runs only for an error-free EF or EFS document. Otherwise the
                    ' returned document stays empty or holds the cancellation.
                    Loxmldoc = getXmlFromCfdi(loComprobante)

                End If
            Else
                ' Replaces tcErrores instead of appending to it.
                tcErrores = "No existe texto en el Archivo"
            End If
        Catch ex As Exception
            ' Any exception, including a failed file open, replaces tcErrores with this message
            ' and makes the result Nothing.
            tcErrores = "Error al leer el archivo. Verifica que sea un extension txt y que sea correcto el Path. " & vbCrLf & vbCrLf & "Detalles:" & vbCrLf & GetExceptionMessage(ex)
            Loxmldoc = Nothing
        End Try

        Return Loxmldoc
    End Function

    ''' <summary>
    ''' Serializes a Comprobante with the cfdi and xsi prefixes. It then reloads the text as an
    ''' XmlDocument after inserting xsi:schemaLocation into the root tag and removing any xmlns:xsd
    ''' declaration. It returns Nothing when the output holds no '&lt;'.
    ''' </summary>
    Public Shared Function getXmlFromCfdi(ByVal toCFDI As Cfdv3.Comprobante) As XmlDocument
        Dim loXMLDoc As XmlDocument = Nothing
        Dim lnPos As Integer = 0
        Dim laBuffer() As Byte
        Dim lcXMLSinHDR As String = ""

        Dim loMem As New MemoryStream
        ' A UTF-8 encoding object gives the output a byte-order mark ahead of the XML declaration.
        Dim loXmlWriter As New XmlTextWriter(loMem, Text.Encoding.UTF8)
        Dim loSerializer As New XmlSerializer(GetType(MireRix_XML.Cfdv3.Comprobante))
        Dim loNameSpace As XmlSerializerNamespaces = New XmlSerializerNamespaces()

        ' With these prefixes registered, the root is written as '<cfdi:Comprobante ', which the
        ' text replacement below depends on.
        loNameSpace.Add("cfdi", "http://www.sat.gob.mx/cfd/3")
        loNameSpace.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        loSerializer.Serialize(loXmlWriter, toCFDI, loNameSpace)

        loMem = loXmlWriter.BaseStream
        loMem.Position = 0
        laBuffer = loMem.ToArray()

        ' Skips the bytes before the first '<'. With a three-byte byte-order mark, lnPos ends at
        ' 3.
        While lnPos < laBuffer.Length AndAlso laBuffer(lnPos) <> Asc("<")
            lnPos += 1
        End While

        If lnPos < laBuffer.Length Then
            Dim loEncod As New System.Text.UTF8Encoding()

            loXMLDoc = New XmlDocument
            ' Decodes Length - 3 bytes starting at lnPos. When lnPos is 3, that is exactly the
            ' rest of the buffer.
            lcXMLSinHDR = loEncod.GetString(laBuffer, lnPos, loMem.Length - 3)
            ' The schema location is inserted by plain text replacement into the start tag, which
            ' must read '<cfdi:Comprobante ' with a trailing space for the match to happen.
            lcXMLSinHDR = lcXMLSinHDR.Replace("<cfdi:Comprobante ", "<cfdi:Comprobante xsi:schemaLocation=""http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv3.xsd"" ")
            lcXMLSinHDR = lcXMLSinHDR.Replace(" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""", "")
            ' LoadXml also parses the XML declaration the writer placed before the root element.
            loXMLDoc.LoadXml(lcXMLSinHDR)
        End If

        Return loXMLDoc
    End Function

    ''' <summary>
    ''' Reads the company's 'Max Diferencia SubTotal+Imptos vs Total' setting, and only a positive
    ''' parsed value replaces the default 0.001. Example: '0.05' gives 0.05, while '0', '-1' or
    ''' non-numeric text give 0.001.
    ''' </summary>
    Private Shared Function getDiferencia_SubTotalMasImptos_vs_Total_Permitida(ByVal tnEmpresaID As Integer) As Decimal
        'El Limite para que la factura tenga diferencias de centavos entre el 
        'Subtotal + iva + ieps vs el total se controla
        Dim lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total As Decimal = 0.001
        Dim lcDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total As String
        Dim loConfiguraDal As New Configura_DAL
        Dim lnAux As Decimal

        lcDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total = loConfiguraDal.getParametroNivelEmpresa(tnEmpresaID, "Max Diferencia SubTotal+Imptos vs Total")
        Decimal.TryParse(lcDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total, lnAux)
        If lnAux > 0 Then lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total = lnAux

        Return lnDiferenciaMaxPermDiferencia_Subtotal_Mas_Imptos_Vs_Total
    End Function
#End Region

    ''' <summary>
    ''' IVA rates are percentages. DF and DFS rate fields must be 0, IVA_FRONTERA or IVA_INTERIOR,
    ''' so a 16 percent rate is written as 16, not 0.16.
    ''' </summary>
    Const IVA_INTERIOR As Decimal = 16
    ''' <summary>
    ''' Rate 11 is published under the Frontera keys when totals are built. Every other nonzero
    ''' accepted rate goes under Interior.
    ''' </summary>
    Const IVA_FRONTERA As Decimal = 11
End Class
