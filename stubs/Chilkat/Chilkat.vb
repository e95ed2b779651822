' Stand-in for the commercial Chilkat component, which no package registry serves: only the members
' that CFDIs.GeneraSello calls, doing the real work through BouncyCastle and .NET's own RSA.
' Rsa.UnlockComponent is the component's licence check: it refuses unless a test has set
' Rsa.TestUnlocked first.
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CFDI.Tests")>

''' <summary>A private key loaded from encrypted PKCS#8 (DER).</summary>
Public Class PrivateKey
    Private pcXml As String = ""

    ''' <summary>Decrypts the key with its password; False when the password or the data is wrong.</summary>
    Public Function LoadPkcs8Encrypted(ByVal tabData() As Byte, ByVal tcPassword As String) As Boolean
        Try
            Dim loKey = CType(PrivateKeyFactory.DecryptKey(tcPassword.ToCharArray(), tabData), RsaPrivateCrtKeyParameters)
            Using loRsa As New RSACryptoServiceProvider
                loRsa.ImportParameters(DotNetUtilities.ToRSAParameters(loKey))
                pcXml = loRsa.ToXmlString(True)
            End Using
            Return True
        Catch ex As Exception
            pcXml = ""
            Return False
        End Try
    End Function

    ''' <summary>The key as an RSAKeyValue XML document, or "" when none is loaded.</summary>
    Public Function GetXml() As String
        Return pcXml
    End Function
End Class

''' <summary>An X.509 certificate loaded from DER.</summary>
Public Class Cert
    Public Property SerialNumber As String = ""

    Public Function LoadFromBinary(ByVal tabData() As Byte) As Boolean
        Try
            Dim loCert = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(tabData)
            SerialNumber = BitConverter.ToString(loCert.SerialNumber.ToByteArrayUnsigned()).Replace("-", "")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>RSA signatures (PKCS#1 v1.5) of text, returned in the EncodingMode.</summary>
Public Class Rsa
    Private poRsa As RSACryptoServiceProvider

    Public Property LittleEndian As Boolean = False
    Public Property Charset As String = "utf-8"
    Public Property EncodingMode As String = "base64"

    ''' <summary>Only the test assembly sees it, to unlock or lock the stand-in; False otherwise.</summary>
    Friend Shared Property TestUnlocked As Boolean = False

    ''' <summary>The licence check: no unlock code is accepted here.</summary>
    Public Function UnlockComponent(ByVal tcUnlockCode As String) As Boolean
        Return TestUnlocked
    End Function

    Public Function ImportPrivateKey(ByVal tcXml As String) As Boolean
        Try
            poRsa = New RSACryptoServiceProvider
            poRsa.FromXmlString(tcXml)
            Return True
        Catch ex As Exception
            poRsa = Nothing
            Return False
        End Try
    End Function

    ''' <summary>Signs the text in Charset with the hash named ("md5", "sha-1", ...); "" on failure.</summary>
    Public Function SignStringENC(ByVal tcText As String, ByVal tcHashAlg As String) As String
        If Not TestUnlocked OrElse poRsa Is Nothing Then Return ""
        Try
            Dim laSig = poRsa.SignData(Encoding.GetEncoding(Charset).GetBytes(tcText), tcHashAlg.Replace("-", "").ToUpper())
            If LittleEndian Then Array.Reverse(laSig)
            Return Convert.ToBase64String(laSig)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
