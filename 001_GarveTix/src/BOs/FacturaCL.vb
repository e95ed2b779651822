' Holds one value of a numbered field attached to an invoice, keyed by the invoice's EmpresaID,
' Serie and Folio plus an integer CampoID. Only Valor lies outside the key. Equals and GetHashCode
' therefore treat two entries for the same invoice field as the same entry, whatever text each
' holds.
Namespace BOs
    Public Class FacturaCL

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        Private pnFolio As Decimal = 0
        ''' <summary>
        ''' Entries for a single invoice differ only by this integer.
        ''' </summary>
        Private pnCampoID As Integer = 0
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

        Public Overridable Property Folio() As Decimal
            Get
                Return pnFolio
            End Get
            Set(ByVal value As Decimal)
                pnFolio = value
            End Set
        End Property

        Public Overridable Property Serie() As String
            Get
                Return pcSerie
            End Get
            Set(ByVal value As String)
                pcSerie = value
            End Set
        End Property

        Public Overridable Property CampoID() As Integer
            Get
                Return pnCampoID
            End Get
            Set(ByVal value As Integer)
                pnCampoID = value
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

#End Region

#Region "Framework"

        ''' <summary>
        ''' This extends the invoice key with CampoID. Serie and Folio follow the same rules as
        ''' Factura.Equals: VB string equality and numeric Decimal comparison.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            Dim other As FacturaCL = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID _
                    And Serie = other.Serie _
                    And Folio = other.Folio _
                    And CampoID = other.CampoID)

        End Function

        ''' <summary>
        ''' The text starts with "Factura", like the invoice hash. Even if the two ever hashed
        ''' alike, the exact-type check in Equals keeps the two types unequal. EmpresaID 1, Serie
        ''' "A", Folio 10.00 and CampoID 4 give "Factura|1|A|10|4".
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "Factura" & "|" & _
                pnEmpresaID & "|" & _
                pcSerie & "|" & _
                pnFolio.ToString("G29") & "|" & CampoID

            Return sHash.GetHashCode()

        End Function

#End Region

    End Class
End Namespace
