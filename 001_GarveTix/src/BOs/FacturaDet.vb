' Holds one invoice line as plain mutable values: the invoice key, product and description, price,
' quantity, discount and amount, IEPS and IVA tax figures, customs-entry data and two flags. Each
' property only reads or writes its backing field, so nothing is validated or recalculated when a
' value changes. Identity is the four-part key EmpresaID, Serie, Folio and Renglon. Equals
' compares those fields and GetHashCode hashes a string built from the same fields, so two
' instances with the same key count as one in dictionaries and sets, whatever their other values
' are.
Imports System.Security.Cryptography

Namespace BOs

    ''' <summary>
    ''' FacturaDet
    ''' </summary>
    Public Class FacturaDet

        ''' <summary>
        ''' Backing fields start at zero, an empty string or False, so a new instance is a blank
        ''' line. Only pnEmpresaID, pcSerie, pnFolio and pnRenglon take part in equality and
        ''' hashing, so changing any of them while the object sits in a hashed collection leaves it
        ''' under the wrong hash.
        ''' </summary>
        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        ''' <summary>
        ''' The folio is a Decimal, and equal Decimal values can carry a different scale, such as
        ''' 10.5 and 10.50. That is why GetHashCode formats it with G29 instead of relying on plain
        ''' ToString.
        ''' </summary>
        Private pnFolio As Decimal = 0
        Private pnRenglon As Integer = 0
        Private pcProductoID As String = ""
        Private pcCuentaPredial As String = ""
        Private pcUnidad As String = ""
        Private pcDescripcion As String = ""
        ''' <summary>
        ''' Price, quantity, discount and the stored amounts below are independent fields. No code
        ''' here derives pnImporte, pnImporteIEPS or pnImporteIVA from the price, quantity, discount
        ''' or rates, so they change only when they are set.
        ''' </summary>
        Private pnPrecioU As Decimal = 0
        Private pnCantidad As Decimal = 0
        Private pnDescuento As Decimal = 0
        Private pnImporte As Decimal = 0
        Private pnPorcentajeIEPS As Decimal = 0
        Private pnImporteFijoIEPS As Decimal = 0
        Private pnImporteIEPS As Decimal = 0
        ''' <summary>
        ''' Stored as a Byte code; no value range is enforced here.
        ''' </summary>
        Private pnCalculoIVA As Byte = 0
        Private pnTasaIVA As Decimal = 0
        Private pnImporteIVA As Decimal = 0
        Private pcPedimentoNumero As String = ""
        ''' <summary>
        ''' Starts at 1 January 2000 through CDate rather than at the Date type's default value.
        ''' </summary>
        Private pdPedimentoFecha As Date = CDate("2000/1/1")
        Private pcPedimentoAduana As String = ""
        Private pfRetencionIVA4Porciento As Boolean = False
        Private pfAcumulable As Boolean = False

        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal Value As Integer)
                pnEmpresaID = Value
            End Set
        End Property

        Public Overridable Property Folio() As Decimal
            Get
                Return pnFolio
            End Get
            Set(ByVal Value As Decimal)
                pnFolio = Value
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

        Public Overridable Property Renglon() As Integer
            Get
                Return pnRenglon
            End Get
            Set(ByVal Value As Integer)
                pnRenglon = Value
            End Set
        End Property

        Public Overridable Property ProductoID() As String
            Get
                Return pcProductoID
            End Get
            Set(ByVal Value As String)
                pcProductoID = Value
            End Set
        End Property

        Public Overridable Property CuentaPredial() As String
            Get
                Return pcCuentaPredial
            End Get
            Set(ByVal Value As String)
                pcCuentaPredial = Value
            End Set
        End Property

        Public Overridable Property Unidad() As String
            Get
                Return pcUnidad
            End Get
            Set(ByVal Value As String)
                pcUnidad = Value
            End Set
        End Property

        Public Overridable Property Descripcion() As String
            Get
                Return pcDescripcion
            End Get
            Set(ByVal Value As String)
                pcDescripcion = Value
            End Set
        End Property

        Public Overridable Property PrecioU() As Decimal
            Get
                Return pnPrecioU
            End Get
            Set(ByVal Value As Decimal)
                pnPrecioU = Value
            End Set
        End Property

        Public Overridable Property Cantidad() As Decimal
            Get
                Return pnCantidad
            End Get
            Set(ByVal Value As Decimal)
                pnCantidad = Value
            End Set
        End Property

        Public Overridable Property Descuento() As Decimal
            Get
                Return pnDescuento
            End Get
            Set(ByVal Value As Decimal)
                pnDescuento = Value
            End Set
        End Property

        Public Overridable Property Importe() As Decimal
            Get
                Return pnImporte
            End Get
            Set(ByVal Value As Decimal)
                pnImporte = Value
            End Set
        End Property

        Public Overridable Property PorcentajeIEPS() As Decimal
            Get
                Return pnPorcentajeIEPS
            End Get
            Set(ByVal Value As Decimal)
                pnPorcentajeIEPS = Value
            End Set
        End Property

        Public Overridable Property ImporteFijoIEPS() As Decimal
            Get
                Return pnImporteFijoIEPS
            End Get
            Set(ByVal Value As Decimal)
                pnImporteFijoIEPS = Value
            End Set
        End Property

        Public Overridable Property ImporteIEPS() As Decimal
            Get
                Return pnImporteIEPS
            End Get
            Set(ByVal Value As Decimal)
                pnImporteIEPS = Value
            End Set
        End Property

        Public Overridable Property CalculoIVA() As Byte
            Get
                Return pnCalculoIVA
            End Get
            Set(ByVal Value As Byte)
                pnCalculoIVA = Value
            End Set
        End Property

        Public Overridable Property TasaIVA() As Decimal
            Get
                Return pnTasaIVA
            End Get
            Set(ByVal Value As Decimal)
                pnTasaIVA = Value
            End Set
        End Property

        Public Overridable Property ImporteIVA() As Decimal
            Get
                Return pnImporteIVA
            End Get
            Set(ByVal Value As Decimal)
                pnImporteIVA = Value
            End Set
        End Property

        Public Overridable Property PedimentoNumero() As String
            Get
                Return pcPedimentoNumero
            End Get
            Set(ByVal Value As String)
                pcPedimentoNumero = Value
            End Set
        End Property

        Public Overridable Property PedimentoFecha() As Date
            Get
                Return pdPedimentoFecha
            End Get
            Set(ByVal Value As Date)
                pdPedimentoFecha = Value
            End Set
        End Property

        Public Overridable Property PedimentoAduana() As String
            Get
                Return pcPedimentoAduana
            End Get
            Set(ByVal Value As String)
                pcPedimentoAduana = Value
            End Set
        End Property

        Public Overridable Property RetencionIVA4Porciento() As Boolean
            Get
                Return pfRetencionIVA4Porciento
            End Get
            Set(ByVal Value As Boolean)
                pfRetencionIVA4Porciento = Value
            End Set
        End Property

        Public Overridable Property Acumulable() As Boolean
            Get
                Return pfAcumulable
            End Get
            Set(ByVal Value As Boolean)
                pfAcumulable = Value
            End Set
        End Property

        ''' <summary>
        ''' Two lines are equal only when they are the same exact runtime type and share EmpresaID,
        ''' Serie, Folio and Renglon. Because of the GetType check, a subclass instance never equals
        ''' a plain FacturaDet, even with the same key. Equals reads the key through the Overridable
        ''' properties while GetHashCode reads the fields, so any override of those properties has
        ''' to return the field values for the two methods to agree.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If
            ' An exact type comparison rather than TypeOf, so the cast on the next statement
            ' cannot fail.
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            Dim other As FacturaDet = CType(obj, FacturaDet)
            ' The VB string = operator treats Nothing and an empty string as equal. The
            ' concatenation in GetHashCode also turns Nothing into an empty string, so a Serie of
            ' Nothing and one of "" agree in both methods.
            Return (Not other Is Nothing) AndAlso (Me.EmpresaID = other.EmpresaID AndAlso (Me.Serie = other.Serie AndAlso (Me.Folio = other.Folio AndAlso (Me.Renglon = other.Renglon))))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes a type-prefixed, pipe-separated key string, so equal keys give equal hashes.
            ' G29 drops trailing zeros from the decimal folio: 10.50 and 10.5 are equal under
            ' Equals and both format as 10.5. For example, EmpresaID 1, Serie A, Folio 10.50 and
            ' Renglon 3 hash the text FacturaDet|1|A|10.5|3.
            Return ("FacturaDet|" & pnEmpresaID & "|" & pcSerie & "|" & pnFolio.ToString("G29") & "|" & pnRenglon).GetHashCode
        End Function

    End Class

End Namespace
