' Carries the same range, approval, template, document mode, stamping-provider credentials and
' status as Folios, but has no next-folio field. All properties except the password are plain
' pass-throughs. setTimbradoContrasena stores Base64 of myUtil.Encripta output, and
' getTimbradoContrasena decodes it and runs it through myUtil.Desencripta, both with the IV and
' key held here. Equals and GetHashCode identify an instance by EmpresaID, Serie and FolioInicial.
Imports System.Text


Imports System.Security.Cryptography

Namespace BOs

    ''' <summary>
    ''' Folios_SinFolio
    ''' </summary>
    Public Class Folios_SinFolio

        ''' <summary>
        ''' Both password methods decode these Base64 texts on each call and hand them to myUtil as
        ''' IV and key, so stored passwords are read back with the pair that wrote them.
        ''' </summary>
        Private pcIV As String = "tZEawXfS60Ue9eIPR2AEJQ=="
        Private pcKey As String = "FN5ckwzig7gzYI2sDAiXyOKcIq06oxqmDi82M/F1+ek="
        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        Private pnFolioInicial As Decimal = 0
        Private pnFolioFinal As Decimal = 0
        Private pnNumeroAprobacion As Decimal = 0
        Private pnAnoAprobacion As Short = 0
        Private pnPlantillaCLID As Integer = 0
        Private pnModalidadComprobante As Byte = 0 '0 factura, 1 remision, 2 remision con precio
        Private pnTimbradoProvID As Integer = 0
        Private pcTimbradoUsuario As String = ""
        ''' <summary>
        ''' Holds the Base64 stored form, not clear text. The TimbradoContrasena property exposes it
        ''' unchanged, while getTimbradoContrasena returns the decrypted text.
        ''' </summary>
        Private pcTimbradoContrasena As String = ""
        Private pnTimbradoTestMode As Byte = 0
        Private pnStatus As Byte = 0

        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal Value As Integer)
                pnEmpresaID = Value
            End Set
        End Property

        Public Overridable Property Serie() As String
            Get
                Return pcSerie
            End Get
            Set(ByVal Value As String)
                pcSerie = Value
            End Set
        End Property

        Public Overridable Property FolioInicial() As Decimal
            Get
                Return pnFolioInicial
            End Get
            Set(ByVal Value As Decimal)
                pnFolioInicial = Value
            End Set
        End Property

        Public Overridable Property FolioFinal() As Decimal
            Get
                Return pnFolioFinal
            End Get
            Set(ByVal Value As Decimal)
                pnFolioFinal = Value
            End Set
        End Property

        Public Overridable Property NumeroAprobacion() As Decimal
            Get
                Return pnNumeroAprobacion
            End Get
            Set(ByVal Value As Decimal)
                pnNumeroAprobacion = Value
            End Set
        End Property

        Public Overridable Property AnoAprobacion() As Short
            Get
                Return pnAnoAprobacion
            End Get
            Set(ByVal Value As Short)
                pnAnoAprobacion = Value
            End Set
        End Property

        Public Overridable Property PlantillaCLID() As Integer
            Get
                Return pnPlantillaCLID
            End Get
            Set(ByVal Value As Integer)
                pnPlantillaCLID = Value
            End Set
        End Property

        Public Overridable Property ModalidadComprobante() As Byte
            Get
                Return pnModalidadComprobante
            End Get
            Set(ByVal Value As Byte)
                pnModalidadComprobante = Value
            End Set
        End Property

        Public Overridable Property TimbradoProvID() As Integer
            Get
                Return pnTimbradoProvID
            End Get
            Set(ByVal Value As Integer)
                pnTimbradoProvID = Value
            End Set
        End Property

        Public Overridable Property TimbradoUsuario() As String
            Get
                Return pcTimbradoUsuario
            End Get
            Set(ByVal Value As String)
                pcTimbradoUsuario = Value
            End Set
        End Property

        Public Overridable Property TimbradoContrasena() As String
            Get
                Return pcTimbradoContrasena
            End Get
            Set(ByVal Value As String)
                pcTimbradoContrasena = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs the stored form backwards: Base64 decode, then myUtil.Desencripta with the decoded
        ''' IV and key, then UTF-8 decode. A FormatException from invalid Base64 or an
        ''' ArgumentNullException yields a random Rnd() number printed with nine decimals instead of
        ''' an error. Other exceptions are not caught.
        ''' </summary>
        Public Overridable Function getTimbradoContrasena() As String
            Dim lcClearText As String

            Try
                '-----------------------------------------------------------------
                'Desencriptar
                Dim loEncoding As Encoding
                loEncoding = System.Text.Encoding.UTF8

                Dim laEncrypted As Byte() = Convert.FromBase64String(pcTimbradoContrasena) 'Lo que viene en la cadena
                Dim laClearText As Byte() = Nothing

                '------------------------------------------------------------------
                laClearText = myUtil.Desencripta(laEncrypted, Convert.FromBase64String(pcIV), Convert.FromBase64String(pcKey))

                lcClearText = loEncoding.GetString(laClearText)
                '------------------------------------------------------------------
            Catch ex As System.FormatException
                lcClearText = String.Format("{0:#########0.000000000}", Rnd())
            Catch ex As System.ArgumentNullException
                lcClearText = String.Format("{0:#########0.000000000}", Rnd())
            End Try

            Return lcClearText
        End Function

        ''' <summary>
        ''' Turns the clear text into UTF-8 bytes, encrypts them through myUtil.Encripta and assigns
        ''' the Base64 result through the TimbradoContrasena property. Passing Nothing throws
        ''' ArgumentNullException from Encoding.UTF8.GetBytes before anything is stored.
        ''' </summary>
        Public Overridable Sub setTimbradoContrasena(ByVal tcTexto As String)
            Dim laBuffer As Byte()
            laBuffer = System.Text.Encoding.UTF8.GetBytes(tcTexto)
            '------------------------------------------------------------------
            TimbradoContrasena = Convert.ToBase64String(myUtil.Encripta(laBuffer, Convert.FromBase64String(pcIV), Convert.FromBase64String(pcKey)))
        End Sub

        Public Overridable Property TimbradoTestMode() As Byte
            Get
                Return pnTimbradoTestMode
            End Get
            Set(ByVal Value As Byte)
                pnTimbradoTestMode = Value
            End Set
        End Property

        Public Overridable Property nStatus() As Byte
            Get
                Return pnStatus
            End Get
            Set(ByVal Value As Byte)
                pnStatus = Value
            End Set
        End Property

        ''' <summary>
        ''' Equal only for the same exact runtime type with matching EmpresaID, Serie and
        ''' FolioInicial. A Folios instance with identical values never equals this one, because the
        ''' GetType check fails.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            Dim other As Folios_SinFolio = CType(obj, Folios_SinFolio)
            Return (Not other Is Nothing) AndAlso (Me.EmpresaID = other.EmpresaID AndAlso (Me.Serie = other.Serie AndAlso (Me.FolioInicial = other.FolioInicial)))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The hash prefix is FoliosSinFolio, without the underscore of the class name, which
            ' keeps the hash text distinct from that of Folios for the same key. For example,
            ' EmpresaID 2, Serie B and FolioInicial 1.0 hash FoliosSinFolio|2|B|1.
            Return ("FoliosSinFolio|" & pnEmpresaID & "|" & pcSerie & "|" & pnFolioInicial.ToString("G29")).GetHashCode
        End Function


    End Class

End Namespace
