<?xml version="1.0" encoding="utf-8"?>
<!-- Packed layout view to the markup of the layout document: the template's h:html written as
     plain HTML elements (no namespace); an HTML-side pointer gives its element, another pointer
     stands in the text as an HTML comment whose text is #SAPBWIID<id>#. Other bi elements are
     not part of the layout. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
  xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:h="http://www.w3.org/1999/xhtml"
  exclude-result-prefixes="bi h">
  <xsl:output method="xml" indent="no" omit-xml-declaration="yes"/>

  <xsl:template match="/">
    <xsl:apply-templates select="(/h:html|/*/h:html)[1]"/>
  </xsl:template>
  <xsl:template match="h:*">
    <xsl:element name="{local-name()}">
      <xsl:apply-templates select="@*|node()"/>
    </xsl:element>
  </xsl:template>
  <xsl:template match="@*">
    <xsl:attribute name="{local-name()}"><xsl:value-of select="."/></xsl:attribute>
  </xsl:template>
  <xsl:template match="bi:idptr[@ptrtype='HTML']">
    <xsl:apply-templates select="*"/>
  </xsl:template>
  <xsl:template match="bi:idptr">
    <xsl:comment>#SAPBWIID<xsl:value-of select="@id"/>#</xsl:comment>
  </xsl:template>
  <xsl:template match="bi:*|*"/>
  <!-- script and style text is not entity-encoded in HTML -->
  <xsl:template match="h:script/text()|h:style/text()">
    <xsl:value-of select="." disable-output-escaping="yes"/>
  </xsl:template>
  <xsl:template match="text()|comment()">
    <xsl:copy/>
  </xsl:template>
</xsl:stylesheet>
