' Names a payment condition within a company, keyed by EmpresaID and CondicionID, while Nombre
' stays outside identity. Equals and GetHashCode both rely on those two keys only, so renamed or
' reloaded copies of one condition act as the same entry in dictionaries and sets.
Namespace BOs
    Public Class CondicionPago

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pnCondicionID As Integer = 0
        Private pcNombre As String = ""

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

        Public Overridable Property CondicionID() As Integer
            Get
                Return pnCondicionID
            End Get
            Set(ByVal value As Integer)
                pnCondicionID = value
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

#End Region

#Region "Framework"

        ''' <summary>
        ''' The runtime types must match exactly. Both key comparisons always run, because And does
        ''' not short-circuit.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            Dim other As CondicionPago = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID And _
                   CondicionID = other.CondicionID)

        End Function

        ''' <summary>
        ''' EmpresaID 2 with CondicionID 7 hashes the text "CondicionPago|2|7". These are the two
        ''' keys Equals checks, so equal objects agree.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "CondicionPago" & "|" & _
                pnEmpresaID & "|" & _
                pnCondicionID

            Return sHash.GetHashCode()

        End Function

#End Region

    End Class
End Namespace
