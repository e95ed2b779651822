' Gathers shared helpers: GZip compression of byte arrays, Rijndael encryption with a key and IV
' supplied by the caller, and combined pipelines that compress then encrypt, or decrypt then
' decompress, in one pass through chained streams. Data from ComprimeyEncripta is read back by
' DesencriptayDescomprime with the same key and IV. The other members protect or unprotect a
' section of the executable's configuration file, join an exception chain into one message, expand
' folder placeholders, report the assembly version and split delimited text. The members share no
' state.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports System.Configuration

Public Class myUtil

#Region "Compresion"
    ''' <summary>
    ''' Reads the gzip stream into an array that grows as it goes. Because tbaData is ByRef, the
    ''' caller's variable is also replaced by the decompressed bytes.
    ''' </summary>
    Public Shared Function Descomprime(ByRef tbaData As Byte()) As Byte()
        Dim loMemoryStream As MemoryStream
        Dim loDecompressor As GZipStream

        loMemoryStream = New MemoryStream(tbaData)
        loDecompressor = New GZipStream(loMemoryStream, CompressionMode.Decompress)

        Dim lnReadInitialPos As Integer = 0
        Dim lnBufferCurrentLen As Integer = 4096
        Dim lnBytesRead As Integer = 0
        Dim lnReaded As Integer
        ' A one-element array gives GetUpperBound a starting value of 0.
        tbaData = New Byte(0) {}

        While True
            ' Each pass adds 4096 slots whatever the last read returned, so at least 4096 free
            ' slots always follow lnReadInitialPos. For example, after a first read of 3000 bytes
            ' the array holds 8193 slots, and the next read starts at 3000.
            ReDim Preserve tbaData(tbaData.GetUpperBound(0) + lnBufferCurrentLen)
            lnReaded = loDecompressor.Read(tbaData, lnReadInitialPos, lnBufferCurrentLen)
            If lnReaded = 0 Then Exit While
            lnReadInitialPos = lnReadInitialPos + lnReaded
            lnBytesRead = lnBytesRead + lnReaded
        End While
        loDecompressor.Close()
        loMemoryStream.Close()

        ' Trims the spare slots. With 5000 bytes decompressed the result keeps indices 0 to 4999.
        ' With none, the bound -1 gives an empty array.
        ReDim Preserve tbaData(lnBytesRead - 1)

        Descomprime = tbaData

    End Function

    ''' <summary>
    ''' The input array is only read here, even though it is passed ByRef.
    ''' </summary>
    Public Shared Function Comprime(ByRef tbaData As Byte()) As Byte()
        Dim loMemoryStream As MemoryStream
        Dim loCompressor As GZipStream

        loMemoryStream = New MemoryStream()
        ' leaveOpen True lets the compressor be closed without closing the memory stream
        ' underneath.
        loCompressor = New GZipStream(loMemoryStream, CompressionMode.Compress, True)

        'Usa el Array que se manda como parametro.
        loCompressor.Write(tbaData, 0, tbaData.Length)
        ' Closing writes gzip's final block and footer, so it must happen before the buffer is
        ' read.
        loCompressor.Close()
        loMemoryStream.Close()

        ' ToArray still returns the contents after the MemoryStream is closed.
        Return loMemoryStream.ToArray
    End Function
#End Region

#Region "Desencripta"

    ''' <summary>
    ''' Writes the ciphertext through a decrypting CryptoStream into memory. The padding is stripped
    ''' when the stream is closed.
    ''' </summary>
    Public Shared Function Desencripta(ByRef tbaData() As Byte, ByVal tbaIV As Byte(), ByVal tbaKey As Byte()) As Byte()
        Dim loMemoryStream As MemoryStream
        Dim loCryptoStream As CryptoStream
        Dim loRijndael As Rijndael

        ' The capacity is only a hint. The plaintext is never longer than the ciphertext.
        loMemoryStream = New MemoryStream(tbaData.Length)
        loRijndael = Rijndael.Create()
        loCryptoStream = New CryptoStream(loMemoryStream, loRijndael.CreateDecryptor(tbaKey, tbaIV), CryptoStreamMode.Write)

        ' A wrong key or IV, or corrupted data, fails on the final block: the caller gets the
        ' error, not partial bytes.
        loCryptoStream.Write(tbaData, 0, tbaData.Length)
        loCryptoStream.Close()

        loMemoryStream.Close()

        Desencripta = loMemoryStream.ToArray

        Return Desencripta

    End Function

    ''' <summary>
    ''' Padding is added on close. With Rijndael's default 16-byte block and PKCS7 padding, a
    ''' 20-byte input gives 32 bytes.
    ''' </summary>
    Public Shared Function Encripta(ByRef tbaData As Byte(), ByVal tbaIV As Byte(), ByVal tbaKey As Byte()) As Byte()
        Dim loMemoryStream As MemoryStream
        Dim loCryptoStream As CryptoStream
        Dim loRijndael As Rijndael

        ' Doubling the capacity is only a size hint. It does not limit the output.
        loMemoryStream = New MemoryStream(tbaData.Length * 2)
        loRijndael = Rijndael.Create()

        loCryptoStream = New CryptoStream(loMemoryStream, loRijndael.CreateEncryptor(tbaKey, tbaIV), CryptoStreamMode.Write)
        loCryptoStream.Write(tbaData, 0, tbaData.Length)
        loCryptoStream.Close()
        loMemoryStream.Close()

        Encripta = loMemoryStream.ToArray

        Return Encripta

    End Function
#End Region

#Region "Compress, Encrypt and Decrypt, uncompress"
    ''' <summary>
    ''' Read-mode chain: the memory stream feeds the decryptor, which feeds the gzip reader. Each
    ''' Read pulls bytes back through both stages. The buffer growth and trimming match Descomprime,
    ''' and the caller's array is replaced the same way.
    ''' </summary>
    Public Shared Function DesencriptayDescomprime(ByRef tbaData() As Byte, ByVal tbaIV As Byte(), ByVal tbaKey As Byte()) As Byte()
        Dim loMemoryStream As MemoryStream
        Dim loCryptoStream As CryptoStream
        Dim loRijndael As Rijndael
        Dim loDecompressor As GZipStream

        loMemoryStream = New MemoryStream(tbaData)
        loRijndael = Rijndael.Create()
        loCryptoStream = New CryptoStream(loMemoryStream, loRijndael.CreateDecryptor(tbaKey, tbaIV), CryptoStreamMode.Read)
        loDecompressor = New GZipStream(loCryptoStream, CompressionMode.Decompress, True)

        Dim lnReadInitialPos As Integer = 0
        Dim lnBufferCurrentLen As Integer = 4096
        Dim lnBytesRead As Integer = 0
        Dim lnReaded As Integer
        tbaData = New Byte(0) {}

        While True
            ReDim Preserve tbaData(tbaData.GetUpperBound(0) + lnBufferCurrentLen)
            lnReaded = loDecompressor.Read(tbaData, lnReadInitialPos, lnBufferCurrentLen)
            If lnReaded = 0 Then Exit While
            lnReadInitialPos = lnReadInitialPos + lnReaded
            lnBytesRead = lnBytesRead + lnReaded
        End While

        loMemoryStream.Close()
        loCryptoStream.Close()
        loDecompressor.Close()

        ReDim Preserve tbaData(lnBytesRead - 1)

        Return tbaData
    End Function

    ''' <summary>
    ''' Write-mode chain: gzip output goes into the encryptor, which writes into memory. The plain
    ''' data is compressed first and only the compressed bytes are encrypted.
    ''' </summary>
    Public Shared Function ComprimeyEncripta(ByRef tbaData As Byte(), ByVal tbaIV As Byte(), ByVal tbaKey As Byte()) As Byte()
        Dim loMemoryStream As MemoryStream
        Dim loCryptoStream As CryptoStream
        Dim loRijndael As Rijndael
        Dim loCompressor As GZipStream

        loMemoryStream = New MemoryStream()
        loRijndael = Rijndael.Create()
        loCryptoStream = New CryptoStream(loMemoryStream, loRijndael.CreateEncryptor(tbaKey, tbaIV), CryptoStreamMode.Write)
        loCompressor = New GZipStream(loCryptoStream, CompressionMode.Compress, True)
        loCompressor.Write(tbaData, 0, tbaData.Length)
        ' The order matters. The compressor must close first so its footer reaches the encryptor.
        ' The encryptor must then close to emit the final padded block. Because of leaveOpen True,
        ' closing the compressor does not close the CryptoStream.
        loCompressor.Close()
        loCryptoStream.Close()
        loMemoryStream.Close()

        Return loMemoryStream.ToArray
    End Function
#End Region

#Region "Configuration"
    ''' <summary>
    ''' Encrypts the named section with the given provider and saves the file. It does nothing if
    ''' the section is missing or already protected, so repeated calls are harmless.
    ''' </summary>
    Public Shared Sub ProtectSection(ByVal sectionName As String, ByVal provider As String)

        ' Obtiene configuracion.
        Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

        Dim section As ConfigurationSection = config.GetSection(sectionName)

        If Not section Is Nothing AndAlso Not section.SectionInformation.IsProtected Then
            section.SectionInformation.ProtectSection(provider)
            config.Save()
        End If
    End Sub

    ''' <summary>
    ''' Does the reverse of ProtectSection and saves only when a protected section was found.
    ''' </summary>
    Public Shared Sub UnProtectSection(ByVal sectionName As String)

        ' Obtiene configuracion.
        Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

        Dim section As ConfigurationSection = config.GetSection(sectionName)

        If Not section Is Nothing AndAlso section.SectionInformation.IsProtected Then
            section.SectionInformation.UnprotectSection()
            config.Save()
        End If
    End Sub

#End Region

#Region "Exception and System..."
    ''' <summary>
    ''' Messages run from outermost to innermost. An outer "A" wrapping "B" gives "A | B".
    ''' </summary>
    Public Shared Function GetExceptionMessage(ByVal e As Exception) As String
        ' Busca la primera excepcion.
        Dim lcError As String = e.Message

        ' Recorre las excepciones internas (Innerexception no NULO)
        While Not e.InnerException Is Nothing
            ' Recupera el detalle del error.
            lcError += " | " + e.InnerException.Message
            ' e is ByVal, so walking down the chain leaves the caller's exception untouched.
            e = e.InnerException
        End While

        Return lcError

    End Function

    ''' <summary>
    ''' Replaces each known bracketed token with the matching folder for this machine and user. The
    ''' tokens are case-sensitive, and unknown tokens stay as written. "[ProgramFiles]" never
    ''' matches inside "[CommonProgramFiles]" because of the leading bracket, so the order of the
    ''' replacements does not matter.
    ''' </summary>
    Public Shared Function ExpandeDirectoriosDinamicos(ByVal tcString As String) As String
        If tcString.Contains("[CommonAppData]") Then tcString = tcString.Replace("[CommonAppData]", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
        If tcString.Contains("[AppData]") Then tcString = tcString.Replace("[AppData]", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        If tcString.Contains("[LocalAppData]") Then tcString = tcString.Replace("[LocalAppData]", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        If tcString.Contains("[MyDocuments]") Then tcString = tcString.Replace("[MyDocuments]", Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        If tcString.Contains("[ProgramFiles]") Then tcString = tcString.Replace("[ProgramFiles]", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        If tcString.Contains("[CommonProgramFiles]") Then tcString = tcString.Replace("[CommonProgramFiles]", Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles))
        Return tcString
    End Function

    Public Shared Function getVersion() As String
        Return Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function

    ''' <summary>
    ''' Called repeatedly to walk a delimited string. "a,b,c" with "," returns "a" and leaves "b,c".
    ''' The last call returns "c" and leaves "".
    ''' </summary>
    Public Shared Function SigteCampo(ByRef tcStr As String, ByVal tcDelim As String) As String

        ' Retorna Primer campo delimitado por tcDelim
        ' Recibe un texto con un delimitador.
        ' el Primer campo sale del texto.
        Dim lcRet As String, lnPos As Integer

        lnPos = tcStr.IndexOf(tcDelim, 0)

        If lnPos >= 0 Then
            lcRet = tcStr.Substring(0, lnPos)
            ' Len skips the whole delimiter, so a multi-character delimiter such as "||" is
            ' removed completely.
            tcStr = tcStr.Substring(lnPos + Len(tcDelim))
        Else
            lcRet = tcStr
            tcStr = ""
        End If

        Return lcRet

    End Function
#End Region

End Class
