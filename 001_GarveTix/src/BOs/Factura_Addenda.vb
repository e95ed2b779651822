' Holds one addenda entry of an invoice: a text CampoID, its Valor and an Orden number. Identity
' is the invoice key (EmpresaID, Serie, Folio) plus CampoID. Orden and Valor are ignored by Equals
' and GetHashCode, so changing an entry's position or text never changes which entry it is.
Namespace BOs
    Public Class Factura_Addenda

#Region "Declaraciones"

        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        Private pnFolio As Decimal = 0
        ''' <summary>
        ''' Unlike FacturaCL, this key part is text, so entries are matched by string equality
        ''' rather than by number.
        ''' </summary>
        Private pcCampoID As String = ""
        Private pcValor As String = ""
        ''' <summary>
        ''' This value is only stored. Nothing in this class sorts by it, and it is not part of the
        ''' key.
        ''' </summary>
        Private pnOrden As Integer = 0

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

        Public Overridable Property CampoID() As String
            Get
                Return pcCampoID
            End Get
            Set(ByVal value As String)
                pcCampoID = value
            End Set
        End Property

        Public Overridable Property Orden() As Integer
            Get
                Return pnOrden
            End Get
            Set(ByVal value As Integer)
                pnOrden = value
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
        ''' CampoID is compared with the VB = operator. Under the default binary Option Compare this
        ''' is case-sensitive, and Nothing equals empty text.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            Dim other As Factura_Addenda = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID _
                    And Serie = other.Serie _
                    And Folio = other.Folio _
                    And CampoID = other.CampoID)

        End Function

        ''' <summary>
        ''' EmpresaID 1, Serie "A", Folio 10.00 and CampoID "X" give "Factura_Addenda|1|A|10|X". G29
        ''' drops the trailing zeros, so folios that Equals treats as equal hash alike.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "Factura_Addenda" & "|" & _
                pnEmpresaID & "|" & _
                pcSerie & "|" & _
                pnFolio.ToString("G29") & "|" & CampoID

            Return sHash.GetHashCode()

        End Function

#End Region

    End Class
End Namespace
