<?xml version="1.0" encoding="utf-8"?>
<!-- Unpacked layout document to the template's h:html. HTML elements (no namespace or XHTML)
     become h: elements. The element of a shown object (id "SAPBWID:...", holding the unpacked
     object) gives the object: its own XML from the pack (pointers and HTML elements in it are
     stale copies and dropped; designwidth/designheight are layout hints and dropped; owidth and
     oheight of the element, set by a resize, become its WIDTH and HEIGHT parameters), followed
     by what the element shows inside itself. DELTREE marker images are dropped. Everything else
     (template XML put back for extract-only objects) is copied as it is. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
  xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:h="http://www.w3.org/1999/xhtml"
  exclude-result-prefixes="h">
  <xsl:output method="xml" indent="no" omit-xml-declaration="yes"/>

  <xsl:template match="*[namespace-uri()='' or namespace-uri()='http://www.w3.org/1999/xhtml']">
    <xsl:element name="h:{local-name()}" namespace="http://www.w3.org/1999/xhtml">
      <xsl:copy-of select="@*"/>
      <xsl:apply-templates select="node()"/>
    </xsl:element>
  </xsl:template>
  <xsl:template match="*[@SAPBWTEMP='DELTREE']" priority="2"/>
  <xsl:template match="*[starts-with(@id, 'SAPBWID:')][bi:item or bi:data_provider]" priority="2">
    <xsl:apply-templates select="(bi:item|bi:data_provider)[1]" mode="object"/>
  </xsl:template>
  <xsl:template match="node()">
    <xsl:copy-of select="."/>
  </xsl:template>

  <xsl:template match="*" mode="object">
    <xsl:copy>
      <xsl:copy-of select="@*[not(name()='designwidth' or name()='designheight')]"/>
      <xsl:if test="../@owidth and not(bi:param[@name='WIDTH'])">
        <bi:param name="WIDTH" value="{../@owidth}"/>
      </xsl:if>
      <xsl:if test="../@oheight and not(bi:param[@name='HEIGHT'])">
        <bi:param name="HEIGHT" value="{../@oheight}"/>
      </xsl:if>
      <xsl:apply-templates select="node()" mode="own"/>
      <xsl:apply-templates select="following-sibling::node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="bi:param[@name='WIDTH'][../../@owidth]" mode="own">
    <xsl:copy><xsl:copy-of select="@*"/><xsl:attribute name="value"><xsl:value-of select="../../@owidth"/></xsl:attribute><xsl:copy-of select="node()"/></xsl:copy>
  </xsl:template>
  <xsl:template match="bi:param[@name='HEIGHT'][../../@oheight]" mode="own">
    <xsl:copy><xsl:copy-of select="@*"/><xsl:attribute name="value"><xsl:value-of select="../../@oheight"/></xsl:attribute><xsl:copy-of select="node()"/></xsl:copy>
  </xsl:template>
  <xsl:template match="bi:idptr|h:*" mode="own"/>
  <xsl:template match="node()" mode="own">
    <xsl:copy-of select="."/>
  </xsl:template>
</xsl:stylesheet>
