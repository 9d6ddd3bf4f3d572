<?xml version="1.0"?>
<!-- GetGarment: the garment's rows (Obj with N and IX, Atr with N, IX, V and T, Pdata with an
     object's packed text, nested by parent) into the garment XML that SaveGarment takes:
     each Pdata's packed text goes back as its object's inner XML. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" indent="no"/>

  <xsl:template match="/BW_XML">
    <BW_XML><xsl:apply-templates select="Obj"/></BW_XML>
  </xsl:template>

  <xsl:template match="Obj">
    <Obj><xsl:copy-of select="@N|@IX"/><xsl:apply-templates select="Atr|Pdata|Obj"/></Obj>
  </xsl:template>

  <xsl:template match="Atr">
    <Atr><xsl:copy-of select="@*"/></Atr>
  </xsl:template>

  <xsl:template match="Pdata">
    <xsl:value-of select="." disable-output-escaping="yes"/>
  </xsl:template>
</xsl:stylesheet>
