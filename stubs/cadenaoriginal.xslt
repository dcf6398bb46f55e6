<?xml version="1.0" encoding="UTF-8"?>
<!-- Stand-in for SAT's XSLT of the cadena original (CFDI 3.3 and 4.0, Retenciones 2.0). It takes
     every attribute of every node in document order, with its spaces normalized, between "|":
     "||v1|v2|...||". Like SAT's, it leaves out the seal and certificate, xsi:schemaLocation, the
     stamp (TimbreFiscalDigital) and the Addenda. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:template match="/">|<xsl:apply-templates select="*"/>||</xsl:template>
  <xsl:template match="*">
    <xsl:for-each select="@*[local-name() != 'Sello' and local-name() != 'Certificado' and local-name() != 'schemaLocation']">
      <xsl:value-of select="concat('|', normalize-space(.))"/>
    </xsl:for-each>
    <xsl:apply-templates select="*[local-name() != 'TimbreFiscalDigital' and local-name() != 'Addenda']"/>
  </xsl:template>
</xsl:stylesheet>
