Namespace BOs
    ''' <summary>
    ''' A company's signing certificate: the DER certificate, its encrypted PKCS#8 private key and
    ''' the key's password, valid from VigenciaInicio to VigenciaFin while nStatus is above zero.
    ''' Keyed by EmpresaID and CertID, which branches point at.
    ''' </summary>
    Public Class Certificados

#Region "Declaraciones"
        ''' <summary>
        ''' EmpresaID and CertID both start at 0. Until the keys are set, a new instance is equal
        ''' under Equals to any other unkeyed instance of the same type, because Equals compares
        ''' only these two values.
        ''' </summary>
        Private pnEmpresaID As Integer = 0
        Private pnCertID As Integer = 0
        ''' <summary>
        ''' Both dates hold Date.MinValue until assigned. Nothing in this class checks that
        ''' VigenciaInicio comes before VigenciaFin.
        ''' </summary>
        Private pdVigenciaInicio As Date
        Private pdVigenciaFin As Date
        ''' <summary>
        ''' A Byte, so nStatus can only hold 0 to 255, and it starts at 0.
        ''' </summary>
        Private pnStatus As Byte = 0
        ''' <summary>
        ''' Both arrays start as Nothing. The properties and the get functions return this same
        ''' array reference, so a caller that changes the array's contents changes this object's
        ''' data too.
        ''' </summary>
        Private pbCertificado As Byte()
        Private pbLlavePrivada As Byte()
        Private pcLlavePrivadaPwd As String = ""
#End Region

#Region "Propiedades"
        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        Public Overridable Property CertID() As Integer
            Get
                Return pnCertID
            End Get
            Set(ByVal value As Integer)
                pnCertID = value
            End Set
        End Property

        Public Overridable Property VigenciaInicio() As Date
            Get
                Return pdVigenciaInicio
            End Get
            Set(ByVal value As Date)
                pdVigenciaInicio = value
            End Set
        End Property

        Public Overridable Property VigenciaFin() As Date
            Get
                Return pdVigenciaFin
            End Get
            Set(ByVal value As Date)
                pdVigenciaFin = value
            End Set
        End Property

        Public Overridable Property nStatus() As Byte
            Get
                Return pnStatus
            End Get
            Set(ByVal value As Byte)
                pnStatus = value
            End Set
        End Property

        ''' <summary>The certificate, DER bytes.</summary>
        Public Overridable Property Certificado() As Byte()
            Get
                Return pbCertificado
            End Get
            Set(ByVal value As Byte())
                pbCertificado = value
            End Set
        End Property

        ''' <summary>The private key, encrypted PKCS#8 (DER bytes).</summary>
        Public Overridable Property LlavePrivada() As Byte()
            Get
                Return pbLlavePrivada
            End Get
            Set(ByVal value As Byte())
                pbLlavePrivada = value
            End Set
        End Property

        Public Overridable Property LlavePrivadaPwd() As String
            Get
                Return pcLlavePrivadaPwd
            End Get
            Set(ByVal value As String)
                pcLlavePrivadaPwd = value
            End Set
        End Property
#End Region

#Region "Funciones"
        ''' <summary>The certificate as Base64, the form of the certificado attribute.</summary>
        Public Overridable Function getCertificadoString() As String
            ' Convert.ToBase64String throws ArgumentNullException if the certificate was never
            ' set. Every 3 input bytes become 4 characters, so a 1200-byte DER certificate gives a
            ' 1600-character string.
            Return Convert.ToBase64String(pbCertificado)
        End Function

        ''' <summary>
        ''' Returns the stored array itself, the same reference the Certificado property gives out.
        ''' </summary>
        Public Overridable Function getCertificadoBytes() As Byte()
            Return pbCertificado
        End Function

        ''' <summary>
        ''' Returns the stored key array itself, not a copy.
        ''' </summary>
        Public Overridable Function getLlavePrivadaBytes() As Byte()
            Return pbLlavePrivada
        End Function

        Public Overridable Function getLlavePrivadaPwd() As String
            Return pcLlavePrivadaPwd
        End Function
#End Region

#Region "Framework"
        ''' <summary>
        ''' Two instances are equal when both keys match, whatever their dates, status or key
        ''' material. The runtime types must be exactly the same, so an instance of a subclass never
        ''' equals an instance of this class.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            Dim other As Certificados = DirectCast(obj, Certificados)
            ' Both comparisons are evaluated, and the result is True only when EmpresaID and
            ' CertID both match.
            Return EmpresaID = other.EmpresaID And CertID = other.CertID
        End Function

        ''' <summary>
        ''' The hash uses the same two keys that Equals compares, so equal objects hash alike. The
        ''' separator keeps company 1 with cert 23 ("Certificados|1|23") apart from company 12 with
        ''' cert 3 ("Certificados|12|3").
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return ("Certificados|" & pnEmpresaID & "|" & pnCertID).GetHashCode
        End Function
#End Region

    End Class
End Namespace
