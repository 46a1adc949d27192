<?xml version="1.0" encoding="UTF-8"?>
<!-- Cadena original de retenciones: "||", el valor de cada atributo en orden del documento, normalizado y separado por "|",
     sin los vacíos, xsi:schemaLocation ni Sello y Cert, luego "||". -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:template match="/">
    <xsl:text>||</xsl:text>
    <xsl:for-each select="//@*[normalize-space() != '' and not(local-name() = 'schemaLocation' and namespace-uri() = 'http://www.w3.org/2001/XMLSchema-instance') and name() != 'Sello' and name() != 'Cert']">
      <xsl:if test="position() &gt; 1">|</xsl:if>
      <xsl:value-of select="normalize-space()"/>
    </xsl:for-each>
    <xsl:text>||</xsl:text>
  </xsl:template>
</xsl:stylesheet>
