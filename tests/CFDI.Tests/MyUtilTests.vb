Imports System.IO
Imports System.Text

Public Class MyUtilTests
    ''' <summary>
    ''' Fixed 16-byte IV and 32-byte key keep the encryption round trips repeatable.
    ''' </summary>
    Private ReadOnly paIV As Byte() = Encoding.ASCII.GetBytes("0123456789ABCDEF")
    Private ReadOnly paKey As Byte() = Encoding.ASCII.GetBytes("0123456789ABCDEF0123456789ABCDEF")

    <Fact>
    Public Sub ComprimeYDescomprime()
        Dim laData = Encoding.UTF8.GetBytes(New String("a"c, 10000) & "ñ fin")
        Dim laZip = myUtil.Comprime(CType(laData.Clone, Byte()))
        Assert.True(laZip.Length < laData.Length)
        ' El gzip termina en la longitud original, sin ceros de relleno detrás.
        Assert.Equal(laData.Length, BitConverter.ToInt32(laZip, laZip.Length - 4))
        Assert.Equal(laData, myUtil.Descomprime(laZip))
    End Sub

    <Fact>
    Public Sub EncriptaYDesencripta_ConOtraLlaveNoDevuelveElTexto()
        Dim laData = Encoding.UTF8.GetBytes("contraseña de 20 b.")
        Dim laCifrado = myUtil.Encripta(laData, paIV, paKey)
        ' The 20 UTF-8 bytes ('ñ' takes two) come out as 32, the next multiple of the 16-byte
        ' block size.
        Assert.Equal(32, laCifrado.Length)
        Assert.Equal(laData, myUtil.Desencripta(CType(laCifrado.Clone, Byte()), paIV, paKey))
        Dim laOtra = CType(paKey.Clone, Byte()) : laOtra(0) = 0
        ' A single changed key byte must throw rather than return other bytes.
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() myUtil.Desencripta(laCifrado, paIV, laOtra))
    End Sub

    <Fact>
    Public Sub ComprimeyEncriptaYDesencriptayDescomprime()
        Dim laData = Encoding.UTF8.GetBytes(String.Join("|", Enumerable.Repeat("campo", 2000)))
        Dim laCifrado = myUtil.ComprimeyEncripta(laData, paIV, paKey)
        ' 2000 repeated fields compress so far that the encrypted result is still shorter than the
        ' input.
        Assert.True(laCifrado.Length < laData.Length)
        Assert.Equal(laData, myUtil.DesencriptayDescomprime(laCifrado, paIV, paKey))
    End Sub

    <Fact>
    Public Sub GetExceptionMessageUneLasInternas()
        Dim loEx As New Exception("A", New Exception("B", New Exception("C")))
        ' Messages are joined outermost first with ' | ', and the exception's own Message is left
        ' as it was.
        Assert.Equal("A | B | C", myUtil.GetExceptionMessage(loEx))
        Assert.Equal("A", loEx.Message)
    End Sub

    <Fact>
    Public Sub ExpandeDirectoriosDinamicos()
        Dim lcAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Assert.Equal(lcAppData & "/x/[Otro]/" & lcAppData, myUtil.ExpandeDirectoriosDinamicos("[AppData]/x/[Otro]/[AppData]"))
        ' Only the exact token [AppData] is expanded, at each occurrence; [Otro] and other casing
        ' stay literal.
        Assert.Equal("[appdata]", myUtil.ExpandeDirectoriosDinamicos("[appdata]"))
    End Sub

    <Fact>
    Public Sub SigteCampo()
        Dim lcStr = "a,b,c"
        ' lcStr is passed ByRef: each call returns the text before the first separator and leaves
        ' the rest, and the last field empties it.
        Assert.Equal("a", myUtil.SigteCampo(lcStr, ","))
        Assert.Equal("b,c", lcStr)
        Assert.Equal("b", myUtil.SigteCampo(lcStr, ","))
        Assert.Equal("c", myUtil.SigteCampo(lcStr, ","))
        Assert.Equal("", lcStr)
    End Sub
End Class
