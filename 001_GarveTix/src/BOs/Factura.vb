' Carries one invoice: its key (company, series and folio), header amounts and payment terms, the
' recipient's fiscal data, template settings, and the CFDi stamping and cancellation data. Nearly
' every property wraps a field directly. The exceptions are in the CFDi section, where the string
' setters turn Nothing into empty text and the two date setters raise any year before 2000 to
' 2000/1/1. The recipient's data lives in this object's own Rec_ fields rather than in a reference
' to a Cliente. Identity is EmpresaID, Serie and Folio, and GetHashCode formats Folio with G29 so
' that numerically equal folios hash alike.
Namespace BOs
    Public Class Factura

#Region "Declaraciones"

        ' Identification
        Private pnEmpresaID As Integer = 0
        ''' <summary>
        ''' Together with pnEmpresaID and pnFolio, this forms the invoice key used by Equals and
        ''' GetHashCode.
        ''' </summary>
        Private pcSerie As String = ""
        ''' <summary>
        ''' This is a Decimal, so equal values can carry different scales, such as 10 and 10.00.
        ''' Equals treats those as the same, and GetHashCode evens them out with G29.
        ''' </summary>
        Private pnFolio As Decimal = 0
        Private pnClienteID As Integer = 0
        Private pnSucursalID As Integer = 0
        ' Head
        Private pdFechaHora As Date = "1900/01/01 00:00:00"
        Private pnFormaPago As Byte = 0
        Private pnFormaPagoParcialidad As Integer = 0
        Private pnFormaPagoParcialidades As Integer = 0
        Private pnTipoComprobante As Integer = 0
        Private pnMetodoPago As Integer = 0
        Private pcMetodoPagoDesc As String = ""
        Private pcCondicionesPagoDesc As String = ""
        ''' <summary>
        ''' None of these amounts is computed in this class. Each setter stores the value it is
        ''' given, so Total is never checked against Suma, Descuento, the taxes or the retentions.
        ''' </summary>
        Private pnSuma As Decimal = 0
        Private pnDescuento As Decimal = 0
        Private pcMotivoDesc As String = ""
        Private pnSubTotal As Decimal = 0
        Private pnIVA As Decimal = 0
        Private pnIEPS As Decimal = 0
        Private pnRetIva As Decimal = 0
        Private pnRetIsr As Decimal = 0
        Private pnTotal As Decimal = 0
        Private pcMoneda As String = ""
        Private pnTipoCambio As Decimal = 0
        Private pnNumeroAprobacion As Decimal = 0
        Private pnAnoAprobacion As Short = 0
        Private pcCadenaOriginal As String = ""
        Private pcSello As String = ""
        Private pcSerieCertificado As String = ""
        ''' <summary>
        ''' The numeric pnAddendaId and the text pcAddenda are set separately. Nothing in this class
        ''' keeps them consistent with each other.
        ''' </summary>
        Private pnAddendaId As Integer = 0
        Private pcAddenda As String = ""
        Private pnCertID As Integer = 0
        ' Receptor - Datos Fiscales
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
        Private pcRec_CP As String = ""
        Private pcRec_Pais As String = ""
        ' Platilla - Modalidad Comprobante
        Private pnPlantillaCLID As Integer = 0
        Private pnModalidadComprobante As Byte = 0
        ' CFDi fields
        Private pccUUID As String = ""
        ''' <summary>
        ''' This default equals the floor the FechaTimbrado setter applies, so an unset date and a
        ''' clamped date look the same.
        ''' </summary>
        Private pdFechaTimbrado As Date = "2000/1/1"
        Private pcnoCertificadoSAT As String = ""
        Private pcCadenaOriginalSAT As String = ""
        Private pcSelloSAT As String = ""
        ''' <summary>
        ''' As with the stamping date, this default is also the setter's floor value, so a stored
        ''' 2000-01-01 cannot show whether a cancellation date was ever set.
        ''' </summary>
        Private pdFechaCancelacion As Date = "2000/1/1"
        Private pcCancelacionAck As String = ""
        Private pcXML As String = ""
        ''' <summary>
        ''' Unlike the other strings, this field has no initializer. PreFactura therefore returns
        ''' Nothing until its setter runs, and after that it is never Nothing.
        ''' </summary>
        Private pcPreFactura As String
        Private pnStatus As Byte = 0

#End Region

#Region "Properties"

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

        Public Overridable Property ClienteID() As Integer
            Get
                Return pnClienteID
            End Get
            Set(ByVal value As Integer)
                pnClienteID = value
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
        ''' No clamp applies here. FechaHora keeps any date it receives, and its default is
        ''' 1900-01-01 rather than the 2000-01-01 used by the CFDi dates.
        ''' </summary>
        Public Overridable Property FechaHora() As Date
            Get
                Return pdFechaHora
            End Get
            Set(ByVal value As Date)
                pdFechaHora = value
            End Set
        End Property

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

        Public Overridable Property MetodoPagoDesc() As String
            Get
                Return pcMetodoPagoDesc
            End Get
            Set(ByVal value As String)
                pcMetodoPagoDesc = value
            End Set
        End Property

        Public Overridable Property CondicionesPagoDesc() As String
            Get
                Return pcCondicionesPagoDesc
            End Get
            Set(ByVal value As String)
                pcCondicionesPagoDesc = value
            End Set
        End Property

        Public Overridable Property Suma() As Decimal
            Get
                Return pnSuma
            End Get
            Set(ByVal value As Decimal)
                pnSuma = value
            End Set
        End Property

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

        Public Overridable Property TipoCambio() As Decimal
            Get
                Return pnTipoCambio
            End Get
            Set(ByVal value As Decimal)
                pnTipoCambio = value
            End Set
        End Property

        Public Overridable Property NumeroAprobacion() As Decimal
            Get
                Return pnNumeroAprobacion
            End Get
            Set(ByVal value As Decimal)
                pnNumeroAprobacion = value
            End Set
        End Property

        Public Overridable Property AnoAprobacion() As Short
            Get
                Return pnAnoAprobacion
            End Get
            Set(ByVal value As Short)
                pnAnoAprobacion = value
            End Set
        End Property

        Public Overridable Property CadenaOriginal() As String
            Get
                Return pcCadenaOriginal
            End Get
            Set(ByVal value As String)
                pcCadenaOriginal = value
            End Set
        End Property

        Public Overridable Property Sello() As String
            Get
                Return pcSello
            End Get
            Set(ByVal value As String)
                pcSello = value
            End Set
        End Property

        Public Overridable Property SerieCertificado() As String
            Get
                Return pcSerieCertificado
            End Get
            Set(ByVal value As String)
                pcSerieCertificado = value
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

        Public Overridable Property Addenda() As String
            Get
                Return pcAddenda
            End Get
            Set(ByVal value As String)
                pcAddenda = value
            End Set
        End Property

        Public Overridable Property CertID() As Integer
            Get
                Return pnCertID
            End Get
            Set(ByVal value As Integer)
                pnCertID = value
            End Set
        End Property

        ' ************************************************************
        ' Fields - Datos Fiscales
        ' ************************************************************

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
        ''' Despite its name, this property is backed by pcRec_NoExterior. Rec_NumInt below is
        ''' likewise backed by pcRec_NoInterior.
        ''' </summary>
        Public Overridable Property Rec_NumExt() As String
            Get
                Return pcRec_NoExterior
            End Get
            Set(ByVal value As String)
                pcRec_NoExterior = value
            End Set
        End Property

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

        ' ************************************************************
        ' Properties - Modalidad Comprobante
        ' ************************************************************

        Public Overridable Property PlantillaCLID() As Integer
            Get
                Return pnPlantillaCLID
            End Get
            Set(ByVal value As Integer)
                pnPlantillaCLID = value
            End Set
        End Property

        Public Overridable Property ModalidadComprobante() As Byte
            Get
                Return pnModalidadComprobante
            End Get
            Set(ByVal value As Byte)
                pnModalidadComprobante = value
            End Set
        End Property

        Public Overridable Property cUUID() As String
            Get
                Return pccUUID
            End Get
            Set(ByVal value As String)
                ' Nothing is turned into empty text, so once this setter has run the getter never
                ' returns Nothing. Any other text is stored exactly as given, with no check of its
                ' format.
                If value Is Nothing Then value = ""

                pccUUID = value
            End Set
        End Property

        Public Overridable Property FechaTimbrado() As Date
            Get
                Return pdFechaTimbrado
            End Get
            Set(ByVal value As Date)
                ' Only the year is tested. 1999-12-31 and Date.MinValue both become 2000-01-01,
                ' while any date in 2000 or later is kept unchanged. The string literal is turned
                ' into a Date by implicit conversion.
                If value.Year < 2000 Then value = "2000/1/1"

                pdFechaTimbrado = value
            End Set
        End Property

        Public Overridable Property noCertificadoSAT() As String
            Get
                Return pcnoCertificadoSAT
            End Get
            Set(ByVal value As String)
                ' The certificate number follows the same Nothing-to-empty rule. Its content is
                ' otherwise not checked.
                If value Is Nothing Then value = ""

                pcnoCertificadoSAT = value
            End Set
        End Property

        Public Overridable Property CadenaOriginalSAT() As String
            Get
                Return pcCadenaOriginalSAT
            End Get
            Set(ByVal value As String)
                ' The same rule keeps the stored chain non-null even when the source provides no
                ' value.
                If value Is Nothing Then value = ""

                pcCadenaOriginalSAT = value
            End Set
        End Property

        Public Overridable Property SelloSAT() As String
            Get
                Return pcSelloSAT
            End Get
            Set(ByVal value As String)
                ' The stamp is normalised the same way, so reading it after a Nothing assignment
                ' yields empty text.
                If value Is Nothing Then value = ""

                pcSelloSAT = value
            End Set
        End Property

        Public Overridable Property FechaCancelacion() As Date
            Get
                Return pdFechaCancelacion
            End Get
            Set(ByVal value As Date)
                ' This uses the same year-only floor as FechaTimbrado. A cancellation date in 1999
                ' is stored as 2000-01-01 and becomes indistinguishable from the default.
                If value.Year < 2000 Then value = "2000/1/1"

                pdFechaCancelacion = value
            End Set
        End Property

        Public Overridable Property CancelacionAck() As String
            Get
                Return pcCancelacionAck
            End Get
            Set(ByVal value As String)
                ' The acknowledgement text is stored as given, apart from Nothing becoming empty.
                If value Is Nothing Then value = ""

                pcCancelacionAck = value
            End Set
        End Property

        Public Overridable Property XML() As String
            Get
                Return pcXML
            End Get
            Set(ByVal value As String)
                ' Nothing is stored as empty text. The XML is not parsed or validated here, so
                ' malformed content is kept as is.
                If value Is Nothing Then value = ""

                pcXML = value
            End Set
        End Property

        Public Overridable Property PreFactura() As String
            Get
                Return pcPreFactura
            End Get
            Set(ByVal value As String)
                ' This setter is the only place where pcPreFactura stops being Nothing.
                If value Is Nothing Then value = ""

                pcPreFactura = value
            End Set
        End Property

        ''' <summary>
        ''' This exposes pnStatus under the name nStatus. Any Byte value is accepted.
        ''' </summary>
        Public Overridable Property nStatus() As Byte
            Get
                Return pnStatus
            End Get
            Set(ByVal value As Byte)
                pnStatus = value
            End Set
        End Property

#End Region

#Region "Framework"

        ''' <summary>
        ''' The key is EmpresaID, Serie and Folio, and amounts, dates and CFDi data are all ignored.
        ''' Serie uses VB string equality, so Nothing matches an empty series. Folio uses Decimal
        ''' comparison, so 10 matches 10.00.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            ' If is the same instance
            If Me Is obj Then Return True

            ' If the obj is null or of diferent types
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

            ' This implicit conversion relies on Option Strict being off. It cannot fail because
            ' the exact type was checked just above.
            Dim other As Factura = obj

            ' If the passed in object is null
            If other Is Nothing Then Return False

            ' Evaluate object properties
            Return (EmpresaID = other.EmpresaID _
                    And Serie = other.Serie _
                    And Folio = other.Folio)

        End Function

        ''' <summary>
        ''' G29 writes Folio without trailing zeros. With EmpresaID 1 and Serie "A", Folio 10.00
        ''' gives "Factura|1|A|10", the same text as Folio 10. This matches Equals, which treats
        ''' those folios as equal. A Nothing Serie concatenates as empty text, again in line with
        ''' Equals.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim sHash As String = _
                "Factura" & "|" & _
                pnEmpresaID & "|" & _
                pcSerie & "|" & _
                pnFolio.ToString("G29")

            Return sHash.GetHashCode()

        End Function

#End Region

    End Class
End Namespace
