Namespace BOs

    ''' <summary> Descripción de las comprobantes fiscales </summary>
    Partial Public Class PFactura

        ''' <summary>
        ''' An invoice header keyed by EmpresaID, SucursalID and Folio; PFacturaDet lines repeat
        ''' this key and add Renglon. Strings start as "" and numbers as 0, so a new instance has no
        ''' Nothing fields until one is assigned.
        ''' </summary>
        Private pnEmpresaID As Integer = 0
        ''' <summary>
        ''' Folio is declared before SucursalID, but SucursalID is compared and hashed before it.
        ''' </summary>
        Private pnFolio As Decimal = 0
        ''' <summary>
        ''' SucursalID is the second key part in both Equals and GetHashCode, so a header with the
        ''' same EmpresaID and Folio but another SucursalID is a different object.
        ''' </summary>
        Private pnSucursalID As Integer = 0
        ''' <summary>
        ''' ClienteID and Nombre sit beside the Rec_ fields, and nothing in this class copies one
        ''' into the other or checks that they agree.
        ''' </summary>
        Private pnClienteID As Integer = 0
        Private pcNombre As String = ""
        ''' <summary>
        ''' Byte, so it holds 0 to 255 only, unlike the Integer fields beside it.
        ''' </summary>
        Private pnFormaPago As Byte = 0
        ''' <summary>
        ''' FormaPagoParcialidad and FormaPagoParcialidades are independent Integers; nothing
        ''' compares them, so any pair such as 5 and 3 is stored as given.
        ''' </summary>
        Private pnFormaPagoParcialidad As Integer = 0
        Private pnFormaPagoParcialidades As Integer = 0
        ''' <summary>
        ''' TipoComprobante and MetodoPago are plain Integers with no range check, unlike the Byte
        ''' fields pnFormaPago and pnStatus.
        ''' </summary>
        Private pnTipoComprobante As Integer = 0
        Private pnMetodoPago As Integer = 0
        ''' <summary>
        ''' Suma, Descuento, SubTotal, IVA, IEPS, RetIva, RetIsr and Total are stored as assigned.
        ''' Nothing in this class derives one from another or from the lines.
        ''' </summary>
        Private pnSuma As Decimal = 0
        Private pnDescuento As Decimal = 0
        ''' <summary>
        ''' MotivoDesc is independent of Descuento: a zero Descuento may carry text here and a
        ''' nonzero one may leave it empty.
        ''' </summary>
        Private pcMotivoDesc As String = ""
        Private pnSubTotal As Decimal = 0
        Private pnIVA As Decimal = 0
        Private pnIEPS As Decimal = 0
        Private pnRetIva As Decimal = 0
        Private pnRetIsr As Decimal = 0
        Private pnTotal As Decimal = 0
        ''' <summary>
        ''' Moneda starts as an empty string, so an untouched header has no currency text and a
        ''' TipoCambio of 0.
        ''' </summary>
        Private pcMoneda As String = ""
        ''' <summary>
        ''' Defaults to 0, and nothing here sets it from Moneda.
        ''' </summary>
        Private pnTipoCambio As Decimal = 0
        ''' <summary>
        ''' The Rec_ fields are kept as free text with no trimming, case change or format check;
        ''' Rec_RFC in particular is stored exactly as assigned.
        ''' </summary>
        Private pcRec_RFC As String = ""
        Private pcRec_Nombre As String = ""
        Private pcRec_Calle As String = ""
        Private pcRec_NoExterior As String = ""
        Private pcRec_NoInterior As String = ""
        Private pcRec_Colonia As String = ""
        Private pcRec_Localidad As String = ""
        Private pcRec_Referencias As String = ""
        Private pcRec_Municipio As String = ""
        Private pcRec_Estado As String = ""
        ''' <summary>
        ''' Rec_CP is a String, so a value such as "01000" keeps its leading zero, which a numeric
        ''' field would reduce to 1000.
        ''' </summary>
        Private pcRec_CP As String = ""
        Private pcRec_Pais As String = ""
        Private pnStatus As Byte = 0

        ''' <summary>
        ''' Equal only when the three key fields match and the runtime types are identical. Unsaved
        ''' headers with all-zero keys compare equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As PFactura
            ' A reference to itself returns True before any type or key comparison.
            If Me Is obj Then Return True
            ' GetType equality, not TypeOf, so a subclass instance never equals a plain PFactura
            ' even with the same key; Nothing is rejected here before the cast.
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ' The type check above guarantees this cast succeeds, so ov cannot be Nothing on the
            ' next line.
            ov = DirectCast(obj, PFactura)
            ' And, not AndAlso, evaluates every comparison; the result is the same because each is
            ' a simple value test. Folio compares as Decimal, so 15 and 15.0 are equal.
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.SucursalID = ov.SucursalID _
                And Me.Folio = ov.Folio
        End Function

        ''' <summary>
        ''' Folio is formatted with G29, which drops trailing zeros, so 15.0 and 15 both give "15"
        ''' and equal objects get equal hashes as Equals requires. The hash reads the fields while
        ''' Equals reads the Overridable properties, so a subclass that overrides a key property
        ''' must keep both in step.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            ' Key order is EmpresaID, SucursalID, Folio, so EmpresaID 1, SucursalID 2 and Folio 15
            ' hash "PFactura|1|2|15". The pipes keep 1|23 apart from 12|3. Changing a key field
            ' while the object is hashed strands it.
            Return ("PFactura" & "|" & pnEmpresaID & "|" & pnSucursalID & "|" & pnFolio.ToString("G29")).GetHashCode()
        End Function


        ''' <summary>
        ''' Setters here and below assign with no validation, so zero or negative IDs and any
        ''' Decimal folio are accepted as is.
        ''' </summary>
        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        ''' <summary>
        ''' Folio is Decimal, so a fractional value such as 15.5 is accepted; GetHashCode then
        ''' formats it with the current culture's decimal separator, which stays consistent within
        ''' one process.
        ''' </summary>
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
        ''' String setters accept Nothing, which replaces the empty-string default, so code reading
        ''' these properties cannot assume a non-Nothing value once a caller has assigned one.
        ''' </summary>
        Public Overridable Property Nombre() As String
            Get
                Return pcNombre
            End Get
            Set(ByVal value As String)
                pcNombre = value
            End Set
        End Property

        ''' <summary>
        ''' ClienteID is not part of the key, so two headers with different ClienteID values but the
        ''' same key are Equal.
        ''' </summary>
        Public Overridable Property ClienteID() As Integer
            Get
                Return pnClienteID
            End Get
            Set(ByVal value As Integer)
                pnClienteID = value
            End Set
        End Property

        ''' <summary>
        ''' FormaPago is Byte, so assigning a wider value above 255 fails with an OverflowException
        ''' under VB's checked integer conversions instead of wrapping.
        ''' </summary>
        Public Overridable Property FormaPago() As Byte
            Get
                Return pnFormaPago
            End Get
            Set(ByVal value As Byte)
                pnFormaPago = value
            End Set
        End Property

        Public Overridable Property FormaPagoParcialidad() As Integer
            Get
                Return pnFormaPagoParcialidad
            End Get
            Set(ByVal value As Integer)
                pnFormaPagoParcialidad = value
            End Set
        End Property

        Public Overridable Property FormaPagoParcialidades() As Integer
            Get
                Return pnFormaPagoParcialidades
            End Get
            Set(ByVal value As Integer)
                pnFormaPagoParcialidades = value
            End Set
        End Property

        Public Overridable Property TipoComprobante() As Integer
            Get
                Return pnTipoComprobante
            End Get
            Set(ByVal value As Integer)
                pnTipoComprobante = value
            End Set
        End Property

        Public Overridable Property MetodoPago() As Integer
            Get
                Return pnMetodoPago
            End Get
            Set(ByVal value As Integer)
                pnMetodoPago = value
            End Set
        End Property

        ''' <summary>
        ''' Suma, SubTotal and Total can hold any Decimal, so negative amounts are stored the same
        ''' way as positive ones.
        ''' </summary>
        Public Overridable Property Suma() As Decimal
            Get
                Return pnSuma
            End Get
            Set(ByVal value As Decimal)
                pnSuma = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing subtracts Descuento from Suma or compares the two.
        ''' </summary>
        Public Overridable Property Descuento() As Decimal
            Get
                Return pnDescuento
            End Get
            Set(ByVal value As Decimal)
                pnDescuento = value
            End Set
        End Property

        Public Overridable Property MotivoDesc() As String
            Get
                Return pcMotivoDesc
            End Get
            Set(ByVal value As String)
                pcMotivoDesc = value
            End Set
        End Property

        Public Overridable Property SubTotal() As Decimal
            Get
                Return pnSubTotal
            End Get
            Set(ByVal value As Decimal)
                pnSubTotal = value
            End Set
        End Property

        Public Overridable Property IVA() As Decimal
            Get
                Return pnIVA
            End Get
            Set(ByVal value As Decimal)
                pnIVA = value
            End Set
        End Property

        Public Overridable Property IEPS() As Decimal
            Get
                Return pnIEPS
            End Get
            Set(ByVal value As Decimal)
                pnIEPS = value
            End Set
        End Property

        Public Overridable Property RetIva() As Decimal
            Get
                Return pnRetIva
            End Get
            Set(ByVal value As Decimal)
                pnRetIva = value
            End Set
        End Property

        Public Overridable Property RetIsr() As Decimal
            Get
                Return pnRetIsr
            End Get
            Set(ByVal value As Decimal)
                pnRetIsr = value
            End Set
        End Property

        Public Overridable Property Total() As Decimal
            Get
                Return pnTotal
            End Get
            Set(ByVal value As Decimal)
                pnTotal = value
            End Set
        End Property

        Public Overridable Property Moneda() As String
            Get
                Return pcMoneda
            End Get
            Set(ByVal value As String)
                pcMoneda = value
            End Set
        End Property

        ''' <summary>
        ''' TipoCambio has no bounds, so the 0 default and negative values are stored just like any
        ''' other rate.
        ''' </summary>
        Public Overridable Property TipoCambio() As Decimal
            Get
                Return pnTipoCambio
            End Get
            Set(ByVal value As Decimal)
                pnTipoCambio = value
            End Set
        End Property

        Public Overridable Property Rec_RFC() As String
            Get
                Return pcRec_RFC
            End Get
            Set(ByVal value As String)
                pcRec_RFC = value
            End Set
        End Property

        Public Overridable Property Rec_Nombre() As String
            Get
                Return pcRec_Nombre
            End Get
            Set(ByVal value As String)
                pcRec_Nombre = value
            End Set
        End Property

        Public Overridable Property Rec_Calle() As String
            Get
                Return pcRec_Calle
            End Get
            Set(ByVal value As String)
                pcRec_Calle = value
            End Set
        End Property

        ''' <summary>
        ''' Exposed as Rec_NumExt over the field pcRec_NoExterior. Because the names differ, search
        ''' for both when renaming.
        ''' </summary>
        Public Overridable Property Rec_NumExt() As String
            Get
                Return pcRec_NoExterior
            End Get
            Set(ByVal value As String)
                pcRec_NoExterior = value
            End Set
        End Property

        ''' <summary>
        ''' Exposed as Rec_NumInt over the field pcRec_NoInterior, with the same naming gap.
        ''' </summary>
        Public Overridable Property Rec_NumInt() As String
            Get
                Return pcRec_NoInterior
            End Get
            Set(ByVal value As String)
                pcRec_NoInterior = value
            End Set
        End Property

        Public Overridable Property Rec_CP() As String
            Get
                Return pcRec_CP
            End Get
            Set(ByVal value As String)
                pcRec_CP = value
            End Set
        End Property

        Public Overridable Property Rec_Colonia() As String
            Get
                Return pcRec_Colonia
            End Get
            Set(ByVal value As String)
                pcRec_Colonia = value
            End Set
        End Property

        Public Overridable Property Rec_Localidad() As String
            Get
                Return pcRec_Localidad
            End Get
            Set(ByVal value As String)
                pcRec_Localidad = value
            End Set
        End Property

        Public Overridable Property Rec_Referencias() As String
            Get
                Return pcRec_Referencias
            End Get
            Set(ByVal value As String)
                pcRec_Referencias = value
            End Set
        End Property

        Public Overridable Property Rec_Municipio() As String
            Get
                Return pcRec_Municipio
            End Get
            Set(ByVal value As String)
                pcRec_Municipio = value
            End Set
        End Property

        Public Overridable Property Rec_Estado() As String
            Get
                Return pcRec_Estado
            End Get
            Set(ByVal value As String)
                pcRec_Estado = value
            End Set
        End Property

        Public Overridable Property Rec_Pais() As String
            Get
                Return pcRec_Pais
            End Get
            Set(ByVal value As String)
                pcRec_Pais = value
            End Set
        End Property

        ''' <summary>
        ''' Byte, so it holds 0 to 255 only.
        ''' </summary>
        Public Overridable Property nStatus() As Byte
            Get
                ' Reads and writes pass straight through pnStatus; the class attaches no meaning
                ' to any value and never changes it itself.
                Return pnStatus
            End Get
            Set(ByVal value As Byte)
                pnStatus = value
            End Set
        End Property

    End Class
End Namespace
