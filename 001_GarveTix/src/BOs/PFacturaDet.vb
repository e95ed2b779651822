Namespace BOs

    ''' <summary> Descripción de los renglones en las comprobantes fiscales </summary>
    Partial Public Class PFacturaDet

        ''' <summary>
        ''' An invoice line keyed by EmpresaID, SucursalID, Folio and Renglon. The first three are
        ''' the PFactura key, and PFacturaDetParte extends this key with RenglonParte.
        ''' </summary>
        Private pnEmpresaID As Integer = 0
        ''' <summary>
        ''' Here SucursalID is declared before Folio, matching the order Equals and GetHashCode use,
        ''' unlike the header class.
        ''' </summary>
        Private pnSucursalID As Integer = 0
        Private pnFolio As Decimal = 0
        ''' <summary>
        ''' Renglon is the fourth key part; nothing here numbers lines or checks that they are
        ''' unique or consecutive within a folio.
        ''' </summary>
        Private pnRenglon As Integer = 0
        Private pcProductoID As String = ""
        Private pcCuentaPredial As String = ""
        Private pcUnidad As String = ""
        Private pcDescripcion As String = ""
        ''' <summary>
        ''' PrecioU, Cantidad and Descuento are Decimal with no range check, so fractional
        ''' quantities such as 2.5 and negative values are stored as given.
        ''' </summary>
        Private pnPrecioU As Decimal = 0
        Private pnCantidad As Decimal = 0
        Private pnDescuento As Decimal = 0
        Private pnImporte As Decimal = 0
        ''' <summary>
        ''' PorcentajeIEPS and ImporteFijoIEPS can both be set at once; nothing here chooses between
        ''' them or fills ImporteIEPS from either.
        ''' </summary>
        Private pnPorcentajeIEPS As Decimal = 0
        Private pnImporteFijoIEPS As Decimal = 0
        Private pnImporteIEPS As Decimal = 0
        ''' <summary>
        ''' CalculoIVA is a Byte whose value this class never reads, and assigning a wider value
        ''' above 255 raises an OverflowException under VB's checked conversions.
        ''' </summary>
        Private pnCalculoIVA As Byte = 0
        ''' <summary>
        ''' TasaIVA is stored as given, so the class fixes neither its scale nor its range; callers
        ''' must agree on both with whatever computes ImporteIVA.
        ''' </summary>
        Private pnTasaIVA As Decimal = 0
        Private pnImporteIVA As Decimal = 0
        Private pfRetencionIVA4Porciento As Boolean = False
        Private pfAcumulable As Boolean = False

        ''' <summary>
        ''' Equal only when the four key fields match and the runtime types are identical. Two
        ''' unsaved lines with all-zero keys compare equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As PFacturaDet
            ' A reference to itself returns True before any type or key test.
            If Me Is obj Then Return True
            ' An exact type match is required, so a subclass line never equals a base line with
            ' the same key; Nothing is rejected before the cast.
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, PFacturaDet)
            ' All four comparisons run because And does not short-circuit; Folio is compared as
            ' Decimal, so 7 and 7.00 are equal.
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.SucursalID = ov.SucursalID _
                And Me.Folio = ov.Folio _
                And Me.Renglon = ov.Renglon
        End Function

        ''' <summary>
        ''' G29 drops trailing zeros from Folio, so a line with Folio 7.00 and one with 7 hash
        ''' alike, matching Equals. The fields are read directly while Equals reads the Overridable
        ''' properties, so a subclass overriding a key property must keep both consistent.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            ' EmpresaID 1, SucursalID 2, Folio 15 and Renglon 3 hash "PFacturaDet|1|2|15|3". Do
            ' not change a key field while the line is in a hashed set.
            Return ("PFacturaDet" & "|" & pnEmpresaID & "|" & pnSucursalID & "|" & pnFolio.ToString("G29") & "|" & pnRenglon).GetHashCode()
        End Function


        ''' <summary>
        ''' A line shares its header's key prefix only when EmpresaID, SucursalID and Folio repeat
        ''' the header's values; nothing here checks them against any PFactura.
        ''' </summary>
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

        Public Overridable Property SucursalID() As Integer
            Get
                Return pnSucursalID
            End Get
            Set(ByVal value As Integer)
                pnSucursalID = value
            End Set
        End Property

        ''' <summary>
        ''' The Renglon setter accepts 0 and negatives; two lines of one folio left at the default 0
        ''' are Equal.
        ''' </summary>
        Public Overridable Property Renglon() As Integer
            Get
                Return pnRenglon
            End Get
            Set(ByVal value As Integer)
                pnRenglon = value
            End Set
        End Property

        ''' <summary>
        ''' ProductoID is a String, so codes keep leading zeros and letters; the setter accepts
        ''' Nothing, replacing the empty-string default.
        ''' </summary>
        Public Overridable Property ProductoID() As String
            Get
                Return pcProductoID
            End Get
            Set(ByVal value As String)
                pcProductoID = value
            End Set
        End Property

        ''' <summary>
        ''' CuentaPredial defaults to an empty string, and nothing here requires it to be filled.
        ''' </summary>
        Public Overridable Property CuentaPredial() As String
            Get
                Return pcCuentaPredial
            End Get
            Set(ByVal value As String)
                pcCuentaPredial = value
            End Set
        End Property

        Public Overridable Property Unidad() As String
            Get
                Return pcUnidad
            End Get
            Set(ByVal value As String)
                pcUnidad = value
            End Set
        End Property

        Public Overridable Property Descripcion() As String
            Get
                Return pcDescripcion
            End Get
            Set(ByVal value As String)
                pcDescripcion = value
            End Set
        End Property

        Public Overridable Property PrecioU() As Decimal
            Get
                Return pnPrecioU
            End Get
            Set(ByVal value As Decimal)
                pnPrecioU = value
            End Set
        End Property

        Public Overridable Property Cantidad() As Decimal
            Get
                Return pnCantidad
            End Get
            Set(ByVal value As Decimal)
                pnCantidad = value
            End Set
        End Property

        ''' <summary>
        ''' A line's Descuento is independent of the header's Descuento; nothing sums line discounts
        ''' into PFactura.
        ''' </summary>
        Public Overridable Property Descuento() As Decimal
            Get
                Return pnDescuento
            End Get
            Set(ByVal value As Decimal)
                pnDescuento = value
            End Set
        End Property

        ''' <summary>
        ''' Importe, ImporteIEPS and ImporteIVA are stored as assigned. This class never computes
        ''' them from PrecioU, Cantidad, Descuento or the rates, so callers must keep them
        ''' consistent.
        ''' </summary>
        Public Overridable Property Importe() As Decimal
            Get
                Return pnImporte
            End Get
            Set(ByVal value As Decimal)
                pnImporte = value
            End Set
        End Property

        Public Overridable Property PorcentajeIEPS() As Decimal
            Get
                Return pnPorcentajeIEPS
            End Get
            Set(ByVal value As Decimal)
                pnPorcentajeIEPS = value
            End Set
        End Property

        Public Overridable Property ImporteFijoIEPS() As Decimal
            Get
                Return pnImporteFijoIEPS
            End Get
            Set(ByVal value As Decimal)
                pnImporteFijoIEPS = value
            End Set
        End Property

        Public Overridable Property ImporteIEPS() As Decimal
            Get
                Return pnImporteIEPS
            End Get
            Set(ByVal value As Decimal)
                pnImporteIEPS = value
            End Set
        End Property

        ''' <summary>
        ''' Byte, so it holds 0 to 255 only.
        ''' </summary>
        Public Overridable Property CalculoIVA() As Byte
            Get
                Return pnCalculoIVA
            End Get
            Set(ByVal value As Byte)
                pnCalculoIVA = value
            End Set
        End Property

        Public Overridable Property TasaIVA() As Decimal
            Get
                Return pnTasaIVA
            End Get
            Set(ByVal value As Decimal)
                pnTasaIVA = value
            End Set
        End Property

        Public Overridable Property ImporteIVA() As Decimal
            Get
                Return pnImporteIVA
            End Get
            Set(ByVal value As Decimal)
                pnImporteIVA = value
            End Set
        End Property

        ''' <summary>
        ''' RetencionIVA4Porciento and Acumulable are plain flags that default to False. Nothing
        ''' here applies them to any amount.
        ''' </summary>
        Public Overridable Property RetencionIVA4Porciento() As Boolean
            Get
                Return pfRetencionIVA4Porciento
            End Get
            Set(ByVal value As Boolean)
                pfRetencionIVA4Porciento = value
            End Set
        End Property

        ''' <summary>
        ''' Acumulable, like RetencionIVA4Porciento, is not part of the key, so flipping it never
        ''' affects Equals or the hash.
        ''' </summary>
        Public Overridable Property Acumulable() As Boolean
            Get
                Return pfAcumulable
            End Get
            Set(ByVal value As Boolean)
                pfAcumulable = value
            End Set
        End Property

    End Class
End Namespace
