Imports System.Xml.Serialization

''' <summary>
''' The CFDI 3.0 classes that getXmlFromCfdi serializes, in the namespace
''' http://www.sat.gob.mx/cfd/3. Each xxxSpecified flag decides whether its attribute is written.
''' </summary>
Namespace Cfdv3

    ''' <summary>
    ''' Comprobante is written as the root element in the CFDI 3 namespace. Its child elements
    ''' (Emisor, Receptor, Conceptos, Impuestos) come out in field order, and its attributes are
    ''' named exactly as the fields are spelled.
    ''' </summary>
    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3"), XmlRoot([Namespace]:="http://www.sat.gob.mx/cfd/3", IsNullable:=False)>
    Public Class Comprobante
        Public Emisor As ComprobanteEmisor
        Public Receptor As ComprobanteReceptor
        ''' <summary>
        ''' XmlArrayItem wraps the array in one Conceptos element with a Concepto element for each
        ''' item.
        ''' </summary>
        <XmlArrayItem("Concepto", IsNullable:=False)> Public Conceptos As ComprobanteConcepto()
        Public Impuestos As ComprobanteImpuestos
        ''' <summary>
        ''' The initializer means every new Comprobante writes version="3.0" unless the field is
        ''' reassigned.
        ''' </summary>
        <XmlAttribute()> Public version As String = "3.0"
        <XmlAttribute()> Public serie As String
        <XmlAttribute()> Public folio As String
        ''' <summary>
        ''' Without a DataType this is written in xs:dateTime form, date and time together, unlike
        ''' t_InformacionAduanera.fecha, which keeps only the date.
        ''' </summary>
        <XmlAttribute()> Public fecha As DateTime
        <XmlAttribute()> Public sello As String
        <XmlAttribute()> Public formaDePago As String
        <XmlAttribute()> Public noCertificado As String
        <XmlAttribute()> Public certificado As String
        <XmlAttribute()> Public condicionesDePago As String
        ''' <summary>
        ''' Decimal attributes keep the scale of the assigned value, so 1000.00 is written as
        ''' 1000.00, not 1000.
        ''' </summary>
        <XmlAttribute()> Public subTotal As Decimal
        <XmlAttribute()> Public descuento As Decimal
        ''' <summary>
        ''' Decimal cannot be Nothing, so without this flag descuento would always be written, even
        ''' as 0.
        ''' </summary>
        <XmlIgnore()> Public descuentoSpecified As Boolean
        <XmlAttribute()> Public motivoDescuento As String
        ''' <summary>
        ''' TipoCambio and Moneda are capitalised because the field name is the attribute name;
        ''' renaming either changes the XML.
        ''' </summary>
        <XmlAttribute()> Public TipoCambio As String
        <XmlAttribute()> Public Moneda As String
        <XmlAttribute()> Public total As Decimal
        <XmlAttribute()> Public metodoDePago As String
        ''' <summary>
        ''' Only the enum member names ingreso, egreso and traslado can be written here.
        ''' </summary>
        <XmlAttribute()> Public tipoDeComprobante As ComprobanteTipoDeComprobante
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteEmisor
        ''' <summary>
        ''' t_UbicacionFiscal adds no members, so DomicilioFiscal carries the same attributes as
        ''' ExpedidoEn; the schema's stricter rules for it are not enforced here.
        ''' </summary>
        Public DomicilioFiscal As t_UbicacionFiscal
        Public ExpedidoEn As t_Ubicacion
        <XmlAttribute()> Public rfc As String
        <XmlAttribute()> Public nombre As String
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteReceptor
        Public Domicilio As t_Ubicacion
        <XmlAttribute()> Public rfc As String
        <XmlAttribute()> Public nombre As String
    End Class

    ''' <summary>An address where only pais is required.</summary>
    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class t_Ubicacion
        ''' <summary>
        ''' Every field is a String, so a part left as Nothing is omitted, while an empty string is
        ''' written as an empty attribute.
        ''' </summary>
        <XmlAttribute()> Public calle As String
        <XmlAttribute()> Public noExterior As String
        <XmlAttribute()> Public noInterior As String
        <XmlAttribute()> Public colonia As String
        <XmlAttribute()> Public localidad As String
        <XmlAttribute()> Public referencia As String
        <XmlAttribute()> Public municipio As String
        <XmlAttribute()> Public estado As String
        <XmlAttribute()> Public pais As String
        <XmlAttribute()> Public codigoPostal As String
    End Class

    ''' <summary>A fiscal address: the schema also requires calle, municipio, estado and codigoPostal.</summary>
    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class t_UbicacionFiscal
        Inherits t_Ubicacion
    End Class

    ''' <summary>Items holds the concept's CuentaPredial, InformacionAduanera and Parte entries.</summary>
    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteConcepto
        ''' <summary>
        ''' The runtime type of each item picks its element name. CuentaPredial, InformacionAduanera
        ''' and Parte elements appear directly inside Concepto, with no wrapper, in array order; an
        ''' item of any other type makes serialization fail.
        ''' </summary>
        <XmlElement("CuentaPredial", GetType(ComprobanteConceptoCuentaPredial)),
         XmlElement("InformacionAduanera", GetType(t_InformacionAduanera)),
         XmlElement("Parte", GetType(ComprobanteConceptoParte))>
        Public Items As Object()
        <XmlAttribute()> Public cantidad As Decimal
        <XmlAttribute()> Public unidad As String
        <XmlAttribute()> Public noIdentificacion As String
        <XmlAttribute()> Public descripcion As String
        <XmlAttribute()> Public valorUnitario As Decimal
        <XmlAttribute()> Public importe As Decimal
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteConceptoCuentaPredial
        <XmlAttribute()> Public numero As String
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteConceptoParte
        ''' <summary>
        ''' XmlElement on an array writes repeated InformacionAduanera elements straight inside
        ''' Parte, without the wrapper element that Conceptos gets.
        ''' </summary>
        <XmlElement("InformacionAduanera")> Public InformacionAduanera As t_InformacionAduanera()
        <XmlAttribute()> Public cantidad As Decimal
        <XmlAttribute()> Public unidad As String
        <XmlAttribute()> Public noIdentificacion As String
        <XmlAttribute()> Public descripcion As String
        <XmlAttribute()> Public valorUnitario As Decimal
        ''' <summary>
        ''' In Parte, valorUnitario and importe are optional, so each has a Specified flag; in
        ''' Concepto they have none and are always written.
        ''' </summary>
        <XmlIgnore()> Public valorUnitarioSpecified As Boolean
        <XmlAttribute()> Public importe As Decimal
        <XmlIgnore()> Public importeSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class t_InformacionAduanera
        <XmlAttribute()> Public numero As String
        ''' <summary>
        ''' DataType "date" writes only the date, for example 2010-05-01, and drops the time.
        ''' </summary>
        <XmlAttribute(DataType:="date")> Public fecha As DateTime
        <XmlAttribute()> Public aduana As String
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteImpuestos
        ''' <summary>
        ''' A Nothing array omits the whole Retenciones or Traslados element.
        ''' </summary>
        <XmlArrayItem("Retencion", IsNullable:=False)> Public Retenciones As ComprobanteImpuestosRetencion()
        <XmlArrayItem("Traslado", IsNullable:=False)> Public Traslados As ComprobanteImpuestosTraslado()
        <XmlAttribute()> Public totalImpuestosRetenidos As Decimal
        ''' <summary>
        ''' The two totals are written only when their Specified flag is set, so a Decimal default
        ''' of 0 is not emitted by accident.
        ''' </summary>
        <XmlIgnore()> Public totalImpuestosRetenidosSpecified As Boolean
        <XmlAttribute()> Public totalImpuestosTrasladados As Decimal
        <XmlIgnore()> Public totalImpuestosTrasladadosSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteImpuestosRetencion
        <XmlAttribute()> Public impuesto As ComprobanteImpuestosRetencionImpuesto
        <XmlAttribute()> Public importe As Decimal
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Class ComprobanteImpuestosTraslado
        <XmlAttribute()> Public impuesto As ComprobanteImpuestosTrasladoImpuesto
        <XmlAttribute()> Public tasa As Decimal
        <XmlAttribute()> Public importe As Decimal
    End Class

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Enum ComprobanteTipoDeComprobante
        ingreso
        egreso
        traslado
    End Enum

    ''' <summary>
    ''' The retention and transfer tax enums are kept apart because IVA is shared, while ISR is
    ''' valid only for retentions and IEPS only for transfers.
    ''' </summary>
    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Enum ComprobanteImpuestosRetencionImpuesto
        ISR
        IVA
    End Enum

    <XmlType([Namespace]:="http://www.sat.gob.mx/cfd/3")>
    Public Enum ComprobanteImpuestosTrasladoImpuesto
        IVA
        IEPS
    End Enum

End Namespace
