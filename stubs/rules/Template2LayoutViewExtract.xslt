<?xml version="1.0" encoding="utf-8"?>
<!-- Layout view (extracts) to what the merge takes from it: the template's root with what lies
     outside its HTML (pointers kept; bare items and data providers there were taken from the
     layout document, whose copy is the master, and are dropped), and in place of h:html only the
     pointers of objects that the layout document does not hold (ptrtype other than HTML), the
     data-provider pointers (their extract copy is the master) and bi:extractnew. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
  xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:h="http://www.w3.org/1999/xhtml">
  <xsl:output method="xml" indent="no" omit-xml-declaration="yes"/>

  <xsl:template match="/*">
    <xsl:copy>
      <xsl:copy-of select="@*"/>
      <xsl:apply-templates select="node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="/*/h:html">
    <xsl:copy>
      <xsl:copy-of select=".//bi:idptr[not(@ptrtype='HTML') or @type='data_provider'][not(ancestor::bi:extractnew)]"/>
      <xsl:copy-of select="bi:extractnew"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="/*/bi:item|/*/bi:data_provider"/>
  <xsl:template match="node()">
    <xsl:copy-of select="."/>
  </xsl:template>
</xsl:stylesheet>
