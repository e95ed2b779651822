Namespace BOs


''' <summary>
''' Flat row that repeats document-level values (the tot_ totals, Moneda, TipoCambio, dates, nStatus
''' and the client account) next to per-row values (ProductoId through ProdCuentaContable). Identity
''' is EmpresaID, Serie, Folio and Renglon together, so each row of the same document is a separate
''' object in sets and dictionaries.
''' </summary>
Public Class vFacturaContable

#Region " Fields "

#Region " Private fields "

    Private pnEmpresaID As Integer
    Private pcSerie As String
    ''' <summary>
    ''' Folio is a Decimal rather than an integer, and it takes part in both Equals and the hash
    ''' key.
    ''' </summary>
    Private pnFolio As Decimal
    ''' <summary>
    ''' Renglon is the only key part that separates rows sharing EmpresaID, Serie and Folio.
    ''' </summary>
    Private pnRenglon As Integer
    Private pnTipoComprobante As Integer
    Private pnClienteID As Integer
    Private pcCteCuentaContable As String
    Private pnSucursalID As Integer
    Private pdFechaHora As Date
    ''' <summary>
    ''' The totals are held exactly as supplied, and nothing here checks that the sum, discount,
    ''' taxes and withholdings add up to tot_Total.
    ''' </summary>
    Private pnTot_Suma As Decimal
    Private pnTot_Descuento As Decimal
    Private pnTot_SubTotal As Decimal
    Private pnTot_IVA As Decimal
    Private pnTot_IEPS As Decimal
    Private pnTot_RetIva As Decimal
    Private pnTot_RetIsr As Decimal
    Private pnTot_Total As Decimal
    Private pcMoneda As String
    ''' <summary>
    ''' Moneda starts empty and TipoCambio starts at 0, and neither is validated by this class.
    ''' </summary>
    Private pnTipoCambio As Decimal
    Private pdFechaCancelacion As Date
    Private pnStatus As Byte
    Private pcProductoId As String
    Private pcDescripcion As String
    Private pnPrecioU As Decimal
    Private pnImporte As Decimal
    Private pnDescuento As Decimal
    Private pnTasaIVA As Decimal
    Private pnImporteIVA As Decimal
    Private pnPorcentajeIEPS As Decimal
    Private pnImporteIEPS As Decimal
    ''' <summary>
    ''' This field is not assigned in the constructor, so it keeps the Byte default of 0.
    ''' </summary>
    Private pnAcumulable As Byte
    Private pcProdCuentaContable As String
    ''' <summary>
    ''' The product flags arrive as Bytes here, unlike the Boolean Acumulable and IgnorarCuentaMayor
    ''' on Producto.
    ''' </summary>
    Private pnProdIgnorarCuentaMayor As Byte

#End Region 'Private fields

#End Region 'Fields

#Region " Constructor ------------------------------------"

    ''' <summary>
    ''' Dates get fixed defaults instead of Date.MinValue. FechaHora starts at 1900-01-01, and
    ''' FechaCancelacion starts at 2000-01-01, the same floor its setter enforces.
    ''' </summary>
    Public Sub New()

        pnEmpresaID = 0
        pcSerie = ""
        pnFolio = 0
        pnRenglon = 0
        pnTipoComprobante = 0
        pnClienteID = 0
        pcCteCuentaContable = ""
        pnSucursalID = 0
        pdFechaHora = CDate("1900/01/01 00:00:00")
        pnTot_Suma = 0
        pnTot_Descuento = 0
        pnTot_SubTotal = 0
        pnTot_IVA = 0
        pnTot_IEPS = 0
        pnTot_RetIva = 0
        pnTot_RetIsr = 0
        pnTot_Total = 0
        pcMoneda = ""
        pnTipoCambio = 0
        pdFechaCancelacion = CDate("2000/1/1")
        pnStatus = 0
        pcProductoId = ""
        pcDescripcion = ""
        pnPrecioU = 0
        pnImporte = 0
        pnDescuento = 0
        pnTasaIVA = 0
        pnImporteIVA = 0
        pnPorcentajeIEPS = 0
        pnImporteIEPS = 0
        pcProdCuentaContable = ""
        pnProdIgnorarCuentaMayor = 0

    End Sub


#End Region '"Constructor"

#Region " Properties "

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

    Public Overridable Property Folio() As Decimal
        Get
            Return pnFolio
        End Get
        Set(ByVal Value As Decimal)
            pnFolio = Value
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

    Public Overridable Property TipoComprobante() As Integer
        Get
            Return pnTipoComprobante
        End Get
        Set(ByVal Value As Integer)
            pnTipoComprobante = Value
        End Set
    End Property

    Public Overridable Property ClienteID() As Integer
        Get
            Return pnClienteID
        End Get
        Set(ByVal Value As Integer)
            pnClienteID = Value
        End Set
    End Property

    Public Overridable Property SucursalID() As Integer
        Get
            Return pnSucursalID
        End Get
        Set(ByVal Value As Integer)
            pnSucursalID = Value
        End Set
    End Property

    Public Overridable Property CteCuentaContable() As String
        Get
            Return pcCteCuentaContable
        End Get
        Set(ByVal Value As String)
            pcCteCuentaContable = Value
        End Set
    End Property

    Public Overridable Property FechaHora() As Date
        Get
            Return pdFechaHora
        End Get
        Set(ByVal Value As Date)
            ' FechaHora accepts any date unchanged, unlike FechaCancelacion below.
            pdFechaHora = Value
        End Set
    End Property

    Public Overridable Property tot_Suma() As Decimal
        Get
            Return pnTot_Suma
        End Get
        Set(ByVal Value As Decimal)
            pnTot_Suma = Value
        End Set
    End Property

    Public Overridable Property tot_Descuento() As Decimal
        Get
            Return pnTot_Descuento
        End Get
        Set(ByVal Value As Decimal)
            pnTot_Descuento = Value
        End Set
    End Property

    Public Overridable Property tot_SubTotal() As Decimal
        Get
            Return pnTot_SubTotal
        End Get
        Set(ByVal Value As Decimal)
            pnTot_SubTotal = Value
        End Set
    End Property

    Public Overridable Property tot_IVA() As Decimal
        Get
            Return pnTot_IVA
        End Get
        Set(ByVal Value As Decimal)
            pnTot_IVA = Value
        End Set
    End Property

    Public Overridable Property tot_IEPS() As Decimal
        Get
            Return pnTot_IEPS
        End Get
        Set(ByVal Value As Decimal)
            pnTot_IEPS = Value
        End Set
    End Property

    Public Overridable Property tot_RetIva() As Decimal
        Get
            Return pnTot_RetIva
        End Get
        Set(ByVal Value As Decimal)
            pnTot_RetIva = Value
        End Set
    End Property

    Public Overridable Property tot_RetIsr() As Decimal
        Get
            Return pnTot_RetIsr
        End Get
        Set(ByVal Value As Decimal)
            pnTot_RetIsr = Value
        End Set
    End Property

    Public Overridable Property tot_Total() As Decimal
        Get
            Return pnTot_Total
        End Get
        Set(ByVal Value As Decimal)
            pnTot_Total = Value
        End Set
    End Property

    Public Overridable Property Moneda() As String
        Get
            Return pcMoneda
        End Get
        Set(ByVal Value As String)
            pcMoneda = Value
        End Set
    End Property

    Public Overridable Property TipoCambio() As Decimal
        Get
            Return pnTipoCambio
        End Get
        Set(ByVal Value As Decimal)
            pnTipoCambio = Value
        End Set
    End Property

    Public Overridable Property FechaCancelacion() As Date
        Get
            Return pdFechaCancelacion
        End Get
        Set(ByVal Value As Date)
            ' Any year before 2000 is replaced by 2000-01-01, including the Date default
            ' 0001-01-01 and a 1900 value. For example, 1999-12-31 is stored as 2000-01-01, while
            ' 2000-03-15 is kept.
            If Value.Year < 2000 Then
                Value = CDate("2000/1/1")
            End If
            pdFechaCancelacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as nStatus rather than Status. It is a raw Byte with no meaning attached in this
    ''' class.
    ''' </summary>
    Public Overridable Property nStatus() As Byte
        Get
            Return pnStatus
        End Get
        Set(ByVal Value As Byte)
            pnStatus = Value
        End Set
    End Property

    Public Overridable Property ProductoId() As String
        Get
            Return pcProductoId
        End Get
        Set(ByVal Value As String)
            pcProductoId = Value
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

    Public Overridable Property Importe() As Decimal
        Get
            Return pnImporte
        End Get
        Set(ByVal Value As Decimal)
            pnImporte = Value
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

    Public Overridable Property PorcentajeIEPS() As Decimal
        Get
            Return pnPorcentajeIEPS
        End Get
        Set(ByVal Value As Decimal)
            pnPorcentajeIEPS = Value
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

    Public Overridable Property Acumulable() As Byte
        Get
            Return pnAcumulable
        End Get
        Set(ByVal Value As Byte)
            pnAcumulable = Value
        End Set
    End Property

    Public Overridable Property ProdIgnorarCuentaMayor() As Byte
        Get
            Return pnProdIgnorarCuentaMayor
        End Get
        Set(ByVal Value As Byte)
            pnProdIgnorarCuentaMayor = Value
        End Set
    End Property

    Public Overridable Property ProdCuentaContable() As String
        Get
            Return pcProdCuentaContable
        End Get
        Set(ByVal Value As String)
            pcProdCuentaContable = Value
        End Set
    End Property

#End Region 'Properties

#Region " Overrides "

    'Returns a value that indicates whether the values of two vFacturaContable objects are equal.
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        ' A shared reference returns True before any field comparison.
        If Me Is obj Then Return True

        ' A Nothing argument or any other exact runtime type gives False.
        If (obj Is Nothing) OrElse (Not obj.GetType() Is Me.GetType()) Then Return False

        Dim t As vFacturaContable = DirectCast(obj, vFacturaContable)
        ' All four key parts must match, and the product, amount and total fields play no part.
        ' The non-short-circuit And is harmless because t is non-Nothing here.
        Return (Not t Is Nothing) And ((Me.EmpresaID = t.EmpresaID) And (Me.Serie = t.Serie) And (Me.Folio = t.Folio) And (Me.Renglon = t.Renglon))

    End Function

    Public Overloads Overrides Function GetHashCode() As Integer

        ' For example, EmpresaID 1, Serie "A", Folio 250 and Renglon 2 give
        ' "vFacturaContable|1|A|250|2". The separators keep Serie "A1" with Folio 5 apart from
        ' Serie "A" with Folio 15.
        Dim cKey As String = "vFacturaContable|" & pnEmpresaID & "|" & pcSerie & "|" & pnFolio & "|" & pnRenglon
        Dim nHashCode As Integer = cKey.GetHashCode()

        Return nHashCode

    End Function

#End Region 'Overrides

End Class
End Namespace
