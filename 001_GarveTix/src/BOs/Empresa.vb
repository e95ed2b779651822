' Holds a company's identifying and contact data: name, RFC, email, contact, code, a status byte
' and a retention-mode byte. Identity rests on EmpresaID alone. EmpresaID is also the first key
' compared by Equals in every other business object in this namespace, so this ID scopes
' customers, invoices, payment conditions and settings alike. Every property stores its value
' unchanged, without validation.
Namespace BOs
    Public Class Empresa

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pcNombre As String = ""
        Private pcRFC As String = ""
        ''' <summary>
        ''' This field is exposed under the name ModalidadRetenciones rather than a name matching
        ''' its own. The class never interprets its values.
        ''' </summary>
        Private pnRetenciones As Byte = 0
        Private pcEmail As String = ""
        Private pcContacto As String = ""
        Private pcCodigo As String = ""
        ''' <summary>
        ''' This field is passed through Status unchanged. The class attaches no meaning to
        ''' particular values.
        ''' </summary>
        Private pnStatus As Byte = 0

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

        Public Overridable Property Nombre() As String
            Get
                Return pcNombre
            End Get
            Set(ByVal value As String)
                pcNombre = value
            End Set
        End Property

        Public Overridable Property ModalidadRetenciones() As Byte
            Get
                Return pnRetenciones
            End Get
            Set(ByVal value As Byte)
                pnRetenciones = value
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

        Public Overridable Property Email() As String
            Get
                Return pcEmail
            End Get
            Set(ByVal value As String)
                pcEmail = value
            End Set
        End Property

        Public Overridable Property Contacto() As String
            Get
                Return pcContacto
            End Get
            Set(ByVal value As String)
                pcContacto = value
            End Set
        End Property

        Public Overridable Property Status() As Byte
            Get
                Return pnStatus
            End Get
            Set(ByVal value As Byte)
                pnStatus = value
            End Set
        End Property

        Public Overridable Property Codigo() As String
            Get
                Return pcCodigo
            End Get
            Set(ByVal value As String)
                pcCodigo = value
            End Set
        End Property

#End Region

#Region "Framework"

        ''' <summary>
        ''' Only EmpresaID is compared, so two Empresa objects with the same ID but different names
        ''' or RFCs are Equal. The runtime types must match exactly.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            Dim other As Empresa = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID)

        End Function

        ''' <summary>
        ''' EmpresaID 5 hashes the text "Empresa|5". This matches the single key Equals uses, so
        ''' equal companies always share a hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "Empresa" & "|" & _
                pnEmpresaID

            Return sHash.GetHashCode()

        End Function

#End Region

    End Class
End Namespace
