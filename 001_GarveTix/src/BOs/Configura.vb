' Stores one named configuration value for a company and branch as text. ValorBytes gives a Base64
' view of that same text so binary content can be kept in it. Identity is EmpresaID, SucursalID
' and Nombre together. Valor plays no part in Equals or GetHashCode, so changing a setting's value
' never changes which entry it is.
Namespace BOs
    Public Class Configura

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pnSucursalID As Integer = 0
        Private pcNombre As String = ""
        Private pcValor As String = ""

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

        Public Overridable Property SucursalID() As Integer
            Get
                Return pnSucursalID
            End Get
            Set(ByVal value As Integer)
                pnSucursalID = value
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

        Public Overridable Property Valor() As String
            Get
                Return pcValor
            End Get
            Set(ByVal value As String)
                pcValor = value
            End Set
        End Property

        ''' <summary>
        ''' There is no separate byte field. The getter decodes Valor on every read, so a Valor that
        ''' is not valid Base64 makes the read throw FormatException. The setter overwrites Valor
        ''' with the encoding, which turns each three bytes into four characters, and passing
        ''' Nothing throws ArgumentNullException.
        ''' </summary>
        Public Overridable Property ValorBytes() As Byte()
            Get
                Return System.Convert.FromBase64String(Valor)
            End Get
            Set(ByVal value As Byte())
                Valor = System.Convert.ToBase64String(value)
            End Set
        End Property

#End Region

#Region "Framework"

        ''' <summary>
        ''' Nombre is compared with the VB = operator, which treats Nothing and empty text as equal.
        ''' The hash below concatenates Nothing as empty text too, keeping both methods consistent.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            Dim other As Configura = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID And _
                   SucursalID = other.SucursalID And _
                   Nombre = other.Nombre)

        End Function

        ''' <summary>
        ''' Company 1, branch 0 and name "X" hash the text "Configura|1|0|X". The separators stop
        ''' adjacent numbers from running together.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "Configura" & "|" & _
                pnEmpresaID & "|" & _
                pnSucursalID & "|" & _
                pcNombre

            Return sHash.GetHashCode()

        End Function

#End Region

    End Class
End Namespace
