<?xml version="1.0" encoding="utf-8"?>
<!-- Template (generic form) to layout view. The template's root and everything outside its
     HTML stay as they are. In the HTML, each item or data provider is shown by an HTML element
     (h:div for an item that holds items, data providers or HTML; else h:img) whose id is the id
     of the access pointer around it:
       <bi:idptr ptrtype="HTML" type="item" key="item:NAME" id="SAPBWID:item:NAME" htmltag="img">
         <h:img id="SAPBWID:item:NAME" key=... ><bi:item name="NAME" ...>...</bi:item></h:img>
       </bi:idptr>
     The items and data providers that the element shows inside itself stay in the object's XML,
     each in its own pointer. Objects that the layout does not show (TEMPLATE_PARAMETERS, other bi
     elements in the HTML, objects outside the HTML) are kept in a pointer of ptrtype EXTRACT,
     without an element. Parameter WADMDLANG: the metadata folder holding MDITEM/<type>/<type>.gif. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
  xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:h="http://www.w3.org/1999/xhtml"
  exclude-result-prefixes="h">
  <xsl:output method="xml" indent="no" omit-xml-declaration="yes"/>
  <xsl:param name="WADMDLANG" select="''"/>

  <!-- outside the HTML -->
  <xsl:template match="@*|node()">
    <xsl:copy><xsl:apply-templates select="@*|node()"/></xsl:copy>
  </xsl:template>
  <xsl:template match="h:*|/bi:item|/bi:data_provider">
    <xsl:apply-templates select="." mode="shown"/>
  </xsl:template>
  <xsl:template match="bi:item|bi:data_provider">
    <xsl:call-template name="extractptr"/>
  </xsl:template>

  <!-- in the HTML -->
  <xsl:template match="h:*" mode="shown">
    <xsl:copy><xsl:copy-of select="@*"/><xsl:apply-templates select="node()" mode="shown"/></xsl:copy>
  </xsl:template>
  <xsl:template match="bi:item[@type='TEMPLATE_PARAMETERS']" mode="shown" priority="2">
    <xsl:call-template name="extractptr"/>
  </xsl:template>
  <xsl:template match="bi:item|bi:data_provider" mode="shown">
    <xsl:variable name="tag">
      <xsl:choose>
        <xsl:when test="self::bi:item and (bi:item or bi:data_provider or h:*)">div</xsl:when>
        <xsl:otherwise>img</xsl:otherwise>
      </xsl:choose>
    </xsl:variable>
    <xsl:variable name="key" select="concat(local-name(), ':', @name)"/>
    <xsl:variable name="width">
      <xsl:choose>
        <xsl:when test="bi:param[@name='WIDTH']"><xsl:value-of select="bi:param[@name='WIDTH']/@value"/></xsl:when>
        <xsl:otherwise><xsl:value-of select="@designwidth"/></xsl:otherwise>
      </xsl:choose>
    </xsl:variable>
    <xsl:variable name="height">
      <xsl:choose>
        <xsl:when test="bi:param[@name='HEIGHT']"><xsl:value-of select="bi:param[@name='HEIGHT']/@value"/></xsl:when>
        <xsl:otherwise><xsl:value-of select="@designheight"/></xsl:otherwise>
      </xsl:choose>
    </xsl:variable>
    <bi:idptr ptrtype="HTML" type="{local-name()}" key="{$key}" id="SAPBWID:{$key}" htmltag="{$tag}">
      <xsl:element name="h:{$tag}" namespace="http://www.w3.org/1999/xhtml">
        <xsl:attribute name="id">SAPBWID:<xsl:value-of select="$key"/></xsl:attribute>
        <xsl:attribute name="key"><xsl:value-of select="$key"/></xsl:attribute>
        <xsl:attribute name="name"><xsl:value-of select="@name"/></xsl:attribute>
        <xsl:attribute name="title"><xsl:value-of select="@name"/></xsl:attribute>
        <xsl:choose>
          <xsl:when test="$tag = 'img'">
            <xsl:attribute name="alt"><xsl:value-of select="@name"/></xsl:attribute>
            <xsl:attribute name="longDesc">Item <xsl:value-of select="@name"/></xsl:attribute>
            <xsl:attribute name="src"><xsl:value-of select="concat($WADMDLANG, 'MDITEM/', @type, '/', @type, '.gif')"/></xsl:attribute>
          </xsl:when>
          <xsl:otherwise>
            <xsl:attribute name="alt"><xsl:value-of select="@type"/></xsl:attribute>
          </xsl:otherwise>
        </xsl:choose>
        <xsl:if test="$width != ''"><xsl:attribute name="width"><xsl:value-of select="$width"/></xsl:attribute></xsl:if>
        <xsl:if test="$height != ''"><xsl:attribute name="height"><xsl:value-of select="$height"/></xsl:attribute></xsl:if>
        <xsl:if test="$width != '' or $height != ''">
          <xsl:attribute name="style">
            <xsl:if test="$width != ''">width:<xsl:value-of select="$width"/><xsl:if test="string(number($width)) != 'NaN'">px</xsl:if>;</xsl:if>
            <xsl:if test="$height != ''">height:<xsl:value-of select="$height"/><xsl:if test="string(number($height)) != 'NaN'">px</xsl:if>;</xsl:if>
          </xsl:attribute>
        </xsl:if>
        <xsl:copy>
          <xsl:copy-of select="@*"/>
          <xsl:choose>
            <xsl:when test="$tag = 'div'"><xsl:apply-templates select="node()" mode="content"/></xsl:when>
            <xsl:otherwise><xsl:copy-of select="node()"/></xsl:otherwise>
          </xsl:choose>
        </xsl:copy>
      </xsl:element>
    </bi:idptr>
  </xsl:template>
  <xsl:template match="bi:*" mode="shown">
    <xsl:call-template name="extractptr"/>
  </xsl:template>
  <xsl:template match="node()" mode="shown">
    <xsl:copy-of select="."/>
  </xsl:template>

  <!-- the content of an item shown as div: objects and HTML are shown inside the div -->
  <xsl:template match="bi:item|bi:data_provider|h:*" mode="content">
    <xsl:apply-templates select="." mode="shown"/>
  </xsl:template>
  <xsl:template match="node()" mode="content">
    <xsl:copy-of select="."/>
  </xsl:template>

  <xsl:template name="extractptr">
    <xsl:variable name="key">
      <xsl:choose>
        <xsl:when test="@name"><xsl:value-of select="concat(local-name(), ':', @name)"/></xsl:when>
        <xsl:otherwise><xsl:value-of select="concat(local-name(), ':', generate-id())"/></xsl:otherwise>
      </xsl:choose>
    </xsl:variable>
    <bi:idptr ptrtype="EXTRACT" type="{local-name()}" key="{$key}" id="SAPBWID:{$key}">
      <xsl:copy-of select="."/>
    </bi:idptr>
  </xsl:template>
</xsl:stylesheet>
