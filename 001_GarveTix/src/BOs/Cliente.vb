' Holds one customer's identity, address, tax and contact data, plus a few values derived from
' them. Identity is the pair EmpresaID and ClienteID. Equals and GetHashCode both use only those
' two keys, so two separately loaded instances with matching keys compare equal even when their
' other fields differ. Addenda_Nombre, TieneDomiciliosAdicionales and getDomiciliosAdicionales
' each build a new data-access object from GarveTix.DAL on every call. They query with the current
' EmpresaID plus AddendaId or ClienteID, so those keys must be set before any of them is used.
Imports GarveTix.DAL

Namespace BOs
    Public Class Cliente

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pnClienteID As Integer = 0
        Private pcNombre As String = ""
        Private pcApellido As String = ""
        Private pcCalle As String = ""
        Private pcNoExterior As String = ""
        Private pcNoInterior As String = ""
        Private pcColonia As String = ""
        Private pcLocalidad As String = ""
        Private pcReferencias As String = ""
        Private pcMunicipio As String = ""
        Private pcEstado As String = ""
        Private pcPais As String = ""
        Private pcCP As String = ""
        Private pcRFC As String = ""
        Private pcTelCel As String = ""
        Private pcTelCasa As String = ""
        Private pcTelTrabajo As String = ""
        Private pcTelNextel As String = ""
        Private pcEMail As String = ""
        ''' <summary>
        ''' Zero makes NombreCompleto join surname and first name. Any other value makes it return
        ''' pcNombre alone.
        ''' </summary>
        Private pnIsMoral As Byte = 0
        Private pfEnviaEmail As Boolean = False
        Private pcCuentaContable As String = ""
        ''' <summary>
        ''' Addenda_Nombre looks this up together with EmpresaID. When GetById finds no match, the
        ''' name comes back empty.
        ''' </summary>
        Private pnAddendaId As Integer = 0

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

        Public Overridable Property Nombre() As String
            Get
                Return pcNombre
            End Get
            Set(ByVal value As String)
                pcNombre = value
            End Set
        End Property

        Public Overridable Property Apellido() As String
            Get
                Return pcApellido
            End Get
            Set(ByVal value As String)
                pcApellido = value
            End Set
        End Property

        Public Overridable ReadOnly Property NombreCompleto() As String
            Get
                ' Surname comes first. Apellido "Ruiz" with Nombre "Ana" gives "Ruiz Ana". With no
                ' surname, the joined " Ana" is trimmed to "Ana".
                If pnIsMoral = 0 Then
                    Return (pcApellido + " " + pcNombre).Trim
                Else
                    ' A non-zero IsMoral ignores the surname and returns Nombre without trimming.
                    Return pcNombre
                End If
            End Get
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

        Public Overridable Property RFC() As String
            Get
                Return pcRFC
            End Get
            Set(ByVal value As String)
                pcRFC = value
            End Set
        End Property

        ''' <summary>
        ''' Tel1 reads and writes pcTelCasa, and Tel2 below reads and writes pcTelTrabajo, so the
        ''' property names do not match their fields.
        ''' </summary>
        Public Overridable Property Tel1() As String
            Get
                Return pcTelCasa
            End Get
            Set(ByVal value As String)
                pcTelCasa = value
            End Set
        End Property

        Public Overridable Property Tel2() As String
            Get
                Return pcTelTrabajo
            End Get
            Set(ByVal value As String)
                pcTelTrabajo = value
            End Set
        End Property

        Public Overridable Property eMail() As String
            Get
                Return pcEMail
            End Get
            Set(ByVal value As String)
                pcEMail = value
            End Set
        End Property

        Public Overridable Property IsMoral() As Byte
            Get
                Return pnIsMoral
            End Get
            Set(ByVal value As Byte)
                pnIsMoral = value
            End Set
        End Property

        Public Overridable Property EnviaEmail() As Boolean
            Get
                Return pfEnviaEmail
            End Get
            Set(ByVal value As Boolean)
                pfEnviaEmail = value
            End Set
        End Property

        Public Overridable Property CuentaContable() As String
            Get
                Return pcCuentaContable
            End Get
            Set(ByVal value As String)
                pcCuentaContable = value
            End Set
        End Property

        Public Overridable Property AddendaId() As Integer
            Get
                Return pnAddendaId
            End Get
            Set(ByVal value As Integer)
                pnAddendaId = value
            End Set
        End Property

        Public Overridable ReadOnly Property Addenda_Nombre() As String
            Get
                ' This stays the result whenever the lookup returns Nothing, so callers get empty
                ' text rather than Nothing.
                Dim sNombre As String = ""
                Dim oAddenda As Addenda

                ' A new Addenda_DAL is created on every read of this property and nothing is
                ' cached, so each access performs a fresh lookup.
                Dim oDAO As New Addenda_DAL
                ' The lookup goes through the overridable EmpresaID and AddendaId properties, so
                ' an override of either changes which record is fetched.
                oAddenda = oDAO.GetById(EmpresaID, AddendaId)
                If Not oAddenda Is Nothing Then
                    sNombre = oAddenda.Nombre
                End If

                Return sNombre
            End Get
        End Property

#End Region

#Region "Logic"

        Public Overridable Function TieneDomiciliosAdicionales() As Boolean
            Dim bHay As Boolean

            Dim oDAO As New ClienteDom_DAL
            ' Only a count is requested. Any count above zero yields True and zero yields False,
            ' without loading the addresses themselves.
            bHay = oDAO.GetCountByCliente(EmpresaID, ClienteID) > 0

            Return bHay
        End Function

        Public Overridable Function getDomiciliosAdicionales() As List(Of ClienteDom)
            Dim lst As List(Of ClienteDom)

            Dim oDAO As New ClienteDom_DAL
            ' The list comes straight from ClienteDom_DAL for this company and customer pair. It
            ' is returned as received, with no filtering or sorting here.
            lst = oDAO.GetByCliente(EmpresaID, ClienteID)

            Return lst
        End Function

#End Region

#Region "Framework"

        ''' <summary>
        ''' The runtime types must match exactly, so an instance of a subclass never equals a plain
        ''' Cliente. Names, addresses and every other field are ignored. And evaluates both key
        ''' comparisons rather than stopping at the first mismatch.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' -------------------------------------------------
            ' Evaluates if two instances are equals.
            ' -------------------------------------------------

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            ' This is an implicit narrowing conversion that relies on Option Strict being off. It
            ' cannot fail here because the exact type was checked just above.
            Dim other As Cliente = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID And _
                   ClienteID = other.ClienteID)

        End Function

        ''' <summary>
        ''' Builds the hash from text made of the same two keys Equals compares, so equal instances
        ''' always hash alike. EmpresaID 3 with ClienteID 25 gives "Cliente|3|25". The separator
        ''' keeps 1 and 23 ("Cliente|1|23") apart from 12 and 3 ("Cliente|12|3").
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "Cliente" & "|" & _
                pnEmpresaID & "|" & _
                pnClienteID

            Return sHash.GetHashCode()

        End Function

#End Region


    End Class
End Namespace
