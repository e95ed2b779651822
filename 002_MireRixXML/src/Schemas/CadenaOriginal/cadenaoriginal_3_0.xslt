<?xml version="1.0" encoding="UTF-8"?>
<!-- Original string of a CFDI 3.0: "||", the values in order separated by "|" (white space
     normalized, optional values left out when absent), then "||". -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:cfdi="http://www.sat.gob.mx/cfd/3">
  <xsl:output method="text" encoding="UTF-8"/>

  <xsl:template match="/">|<xsl:apply-templates select="/cfdi:Comprobante"/>||</xsl:template>

  <!-- Writes "|" and the value when the attribute is there and not empty. -->
  <xsl:template name="Campo">
    <xsl:param name="valor"/>
    <xsl:if test="string($valor)">|<xsl:value-of select="normalize-space($valor)"/></xsl:if>
  </xsl:template>

  <xsl:template match="cfdi:Comprobante">
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@version"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@serie"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@folio"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@fecha"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@tipoDeComprobante"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@formaDePago"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@condicionesDePago"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@subTotal"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@descuento"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@total"/></xsl:call-template>
    <xsl:apply-templates select="cfdi:Emisor"/>
    <xsl:apply-templates select="cfdi:Receptor"/>
    <xsl:apply-templates select="cfdi:Conceptos/cfdi:Concepto"/>
    <xsl:for-each select="cfdi:Impuestos/cfdi:Retenciones/cfdi:Retencion">
      <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@impuesto"/></xsl:call-template>
      <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@importe"/></xsl:call-template>
    </xsl:for-each>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="cfdi:Impuestos/@totalImpuestosRetenidos"/></xsl:call-template>
    <xsl:for-each select="cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado">
      <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@impuesto"/></xsl:call-template>
      <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@tasa"/></xsl:call-template>
      <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@importe"/></xsl:call-template>
    </xsl:for-each>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="cfdi:Impuestos/@totalImpuestosTrasladados"/></xsl:call-template>
  </xsl:template>

  <xsl:template match="cfdi:Emisor | cfdi:Receptor">
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@rfc"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@nombre"/></xsl:call-template>
    <xsl:apply-templates select="cfdi:DomicilioFiscal | cfdi:ExpedidoEn | cfdi:Domicilio"/>
  </xsl:template>

  <xsl:template match="cfdi:DomicilioFiscal | cfdi:ExpedidoEn | cfdi:Domicilio">
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@calle"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@noExterior"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@noInterior"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@colonia"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@localidad"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@referencia"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@municipio"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@estado"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@pais"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@codigoPostal"/></xsl:call-template>
  </xsl:template>

  <xsl:template match="cfdi:Concepto | cfdi:Parte">
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@cantidad"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@unidad"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@noIdentificacion"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@descripcion"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@valorUnitario"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@importe"/></xsl:call-template>
    <xsl:apply-templates select="cfdi:InformacionAduanera | cfdi:CuentaPredial | cfdi:Parte"/>
  </xsl:template>

  <xsl:template match="cfdi:InformacionAduanera">
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@numero"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@fecha"/></xsl:call-template>
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@aduana"/></xsl:call-template>
  </xsl:template>

  <xsl:template match="cfdi:CuentaPredial">
    <xsl:call-template name="Campo"><xsl:with-param name="valor" select="@numero"/></xsl:call-template>
  </xsl:template>
</xsl:stylesheet>
