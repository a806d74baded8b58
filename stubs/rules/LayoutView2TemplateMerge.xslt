<?xml version="1.0" encoding="utf-8"?>
<!-- Merges the template's h:html (made by LayoutView2Template) with the extract (parameter
     EXTRACTFILE: the URN of the document Template2LayoutViewExtract made): the result is the
     extract's root with its content, h:html taken from the input, extract-only pointers outside
     the HTML unwrapped in place; the objects of extract-only pointers left inside the HTML (their
     place in the layout was lost) and the content of bi:extractnew go to the end of h:body. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
  xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:h="http://www.w3.org/1999/xhtml">
  <xsl:output method="xml" indent="no" omit-xml-declaration="yes"/>
  <xsl:param name="EXTRACTFILE" select="''"/>
  <xsl:variable name="extract" select="document($EXTRACTFILE)"/>
  <xsl:variable name="layout" select="/*"/>

  <xsl:template match="/">
    <xsl:choose>
      <xsl:when test="$extract/*"><xsl:apply-templates select="$extract/*" mode="extract"/></xsl:when>
      <xsl:otherwise><xsl:apply-templates select="$layout" mode="layout"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="/*" mode="extract">
    <xsl:copy>
      <xsl:copy-of select="@*"/>
      <xsl:apply-templates select="node()" mode="extract"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="/*/h:html" mode="extract">
    <xsl:apply-templates select="$layout" mode="layout"/>
  </xsl:template>
  <xsl:template match="bi:idptr[not(@ptrtype='HTML')]" mode="extract">
    <xsl:copy-of select="node()"/>
  </xsl:template>
  <xsl:template match="bi:idptr" mode="extract"/>
  <xsl:template match="node()" mode="extract">
    <xsl:copy-of select="."/>
  </xsl:template>

  <xsl:template match="@*|node()" mode="layout">
    <xsl:copy><xsl:apply-templates select="@*|node()" mode="layout"/></xsl:copy>
  </xsl:template>
  <xsl:template match="h:body|/h:html[not(h:body)]" mode="layout">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()" mode="layout"/>
      <xsl:copy-of select="$extract/*/h:html/bi:idptr[not(@ptrtype='HTML')]/node()"/>
      <xsl:copy-of select="$extract/*/h:html/bi:extractnew/node()"/>
    </xsl:copy>
  </xsl:template>
</xsl:stylesheet>
