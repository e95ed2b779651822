' Describes one additional address of a customer, identified by the triple EmpresaID, ClienteID
' and DomicilioID. Cliente.getDomiciliosAdicionales obtains lists of these through ClienteDom_DAL,
' and Cliente.TieneDomiciliosAdicionales counts them. Apart from Equals and GetHashCode, which
' both key on that triple, every member is a field-backed property that stores whatever it is
' given, without validation.
Namespace BOs
    Public Class ClienteDom

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pnClienteID As Integer = 0
        ''' <summary>
        ''' This distinguishes the addresses of one customer. Two records with the same company and
        ''' customer but different DomicilioID are not Equal and usually hash differently.
        ''' </summary>
        Private pnDomicilioID As Integer = 0
        Private pcNombre As String = ""
        Private pcCalle As String = ""
        Private pcNoExterior As String = ""
        Private pcNoInterior As String = ""
        Private pcColonia As String = ""
        Private pcLocalidad As String = ""
        Private pcMunicipio As String = ""
        Private pcEstado As String = ""
        Private pcPais As String = ""
        Private pcCP As String = ""
        Private pcReferencias As String = ""
        ''' <summary>
        ''' This is kept as a Byte and passed through unchanged. No code in this class reads or
        ''' interprets its value.
        ''' </summary>
        Private pnActivo As Byte = 0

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

        Public Overridable Property ClienteID() As Integer
            Get
                Return pnClienteID
            End Get
            Set(ByVal value As Integer)
                pnClienteID = value
            End Set
        End Property

        Public Overridable Property DomicilioID() As Integer
            Get
                Return pnDomicilioID
            End Get
            Set(ByVal value As Integer)
                pnDomicilioID = value
            End Set
        End Property

        Public Overridable Property Nombre() As String
            Get
                Return pcNombre
            End Get
            Set(ByVal value As String)
                pcNombre = value
            End Set
        End Property

        Public Overridable Property Calle() As String
            Get
                Return pcCalle
            End Get
            Set(ByVal value As String)
                pcCalle = value
            End Set
        End Property

        Public Overridable Property NoExterior() As String
            Get
                Return pcNoExterior
            End Get
            Set(ByVal value As String)
                pcNoExterior = value
            End Set
        End Property

        Public Overridable Property NoInterior() As String
            Get
                Return pcNoInterior
            End Get
            Set(ByVal value As String)
                pcNoInterior = value
            End Set
        End Property

        Public Overridable Property Colonia() As String
            Get
                Return pcColonia
            End Get
            Set(ByVal value As String)
                pcColonia = value
            End Set
        End Property

        Public Overridable Property Localidad() As String
            Get
                Return pcLocalidad
            End Get
            Set(ByVal value As String)
                pcLocalidad = value
            End Set
        End Property

        Public Overridable Property Referencias() As String
            Get
                Return pcReferencias
            End Get
            Set(ByVal value As String)
                pcReferencias = value
            End Set
        End Property

        Public Overridable Property Municipio() As String
            Get
                Return pcMunicipio
            End Get
            Set(ByVal value As String)
                pcMunicipio = value
            End Set
        End Property

        Public Overridable Property Estado() As String
            Get
                Return pcEstado
            End Get
            Set(ByVal value As String)
                pcEstado = value
            End Set
        End Property

        Public Overridable Property Pais() As String
            Get
                Return pcPais
            End Get
            Set(ByVal value As String)
                pcPais = value
            End Set
        End Property

        Public Overridable Property CP() As String
            Get
                Return pcCP
            End Get
            Set(ByVal value As String)
                pcCP = value
            End Set
        End Property

        Public Overridable Property Activo() As Byte
            Get
                Return pnActivo
            End Get
            Set(ByVal value As Byte)
                pnActivo = value
            End Set
        End Property

#End Region

#Region "Framework"

        ''' <summary>
        ''' Only the three keys are compared and the address text is ignored. Two instances with the
        ''' same keys but a different Calle or CP are therefore Equal. The runtime types must match
        ''' exactly.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' -------------------------------------------------
            ' Evaluates if two instances are equals.
            ' -------------------------------------------------

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            ' This implicit conversion relies on Option Strict being off. It is guaranteed to
            ' succeed because the exact type was checked on the line above.
            Dim other As ClienteDom = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID And _
                   ClienteID = other.ClienteID And _
                   DomicilioID = other.DomicilioID)

        End Function

        ''' <summary>
        ''' The "####0" format prints each integer with at least one digit, with no padding or
        ''' grouping. Keys 1, 25 and 3 give "ClienteDom|1|25|3", a zero key prints as "0" and a
        ''' negative one keeps its minus sign. The fields are the same as in Equals, so equal
        ''' objects share a hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                String.Format("ClienteDom|{0:####0}|{1:####0}|{2:####0}", _
                    pnEmpresaID, _
                    pnClienteID, _
                    pnDomicilioID)

            Return sHash.GetHashCode()

        End Function

#End Region


    End Class
End Namespace
