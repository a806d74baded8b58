<?xml version="1.0" encoding="utf-8"?>
<!-- Generic2Compact: the inverse of Compact2Generic. A bi:item or bi:data_provider whose type
     the tag list (TAGLISTFILE, a node set) names as an item or data provider type becomes an
     element named after that type (<bi:CHART name="C1">); below it, each bi:param becomes an
     element named after its name (<bi:WIDTH value="300"/>), down through nested parameters.
     An element stays generic, and its parameters with it, when it cannot be compacted without
     ambiguity: an unknown type; a parameter name that is no plain XML name or that names
     bi:item, bi:data_provider, bi:param or a type of the tag list; a bi child other than
     bi:item, bi:data_provider and bi:param (Compact2Generic would take it for a parameter).
     Everything else is copied. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" indent="no" />

  <xsl:param name="TAGLISTFILE" select="/.." />
  <xsl:variable name="bi" select="'http://xml.sap.com/2005/01/bi/wad/bisp'" />
  <xsl:variable name="namechars" select="'ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789._-'" />

  <!-- Below a parent that stays generic, and at the top: items and data providers. -->
  <xsl:template match="*">
    <xsl:variable name="type" select="string(@type)" />
    <xsl:variable name="compact">
      <xsl:if test="namespace-uri() = $bi">
        <xsl:call-template name="plainchildren" />
      </xsl:if>
    </xsl:variable>
    <xsl:choose>
      <xsl:when test="$compact = 'Y' and local-name() = 'item' and $TAGLISTFILE/taglist/item[@type = $type]">
        <xsl:call-template name="compact">
          <xsl:with-param name="local" select="$type" />
          <xsl:with-param name="key" select="'type'" />
        </xsl:call-template>
      </xsl:when>
      <xsl:when test="$compact = 'Y' and local-name() = 'data_provider' and $TAGLISTFILE/taglist/dataprovider[@type = $type]
                      and not($TAGLISTFILE/taglist/item[@type = $type])">
        <xsl:call-template name="compact">
          <xsl:with-param name="local" select="$type" />
          <xsl:with-param name="key" select="'type'" />
        </xsl:call-template>
      </xsl:when>
      <xsl:otherwise>
        <xsl:copy>
          <xsl:copy-of select="@*" />
          <xsl:apply-templates />
        </xsl:copy>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <!-- Below a compacted parent: parameters as well. -->
  <xsl:template match="*" mode="compact">
    <xsl:variable name="name" select="string(@name)" />
    <xsl:variable name="compact">
      <xsl:if test="namespace-uri() = $bi and local-name() = 'param'">
        <xsl:call-template name="plainchildren" />
      </xsl:if>
    </xsl:variable>
    <xsl:choose>
      <xsl:when test="$compact = 'Y' and $name != ''
                      and translate($name, $namechars, '') = ''
                      and not(contains('0123456789.-', substring($name, 1, 1)))
                      and not(starts-with(translate($name, 'XML', 'xml'), 'xml'))
                      and not($name = 'item' or $name = 'data_provider' or $name = 'param')
                      and not($TAGLISTFILE/taglist/*[@type = $name])">
        <xsl:call-template name="compact">
          <xsl:with-param name="local" select="$name" />
          <xsl:with-param name="key" select="'name'" />
        </xsl:call-template>
      </xsl:when>
      <xsl:otherwise>
        <xsl:apply-templates select="." />
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="comment() | processing-instruction() | text()" mode="compact">
    <xsl:copy />
  </xsl:template>

  <xsl:template match="comment() | processing-instruction()">
    <xsl:copy />
  </xsl:template>

  <!-- Y when every bi child is a bi:item, bi:data_provider or bi:param. -->
  <xsl:template name="plainchildren">
    <xsl:if test="not(*[namespace-uri() = $bi and not(local-name() = 'item' or local-name() = 'data_provider' or local-name() = 'param')])">Y</xsl:if>
  </xsl:template>

  <!-- The element named after its type or name (same prefix), without that attribute; the
       children stand below a compact parent. -->
  <xsl:template name="compact">
    <xsl:param name="local" />
    <xsl:param name="key" />
    <xsl:element name="{substring(name(), 1, string-length(name()) - string-length(local-name()))}{$local}" namespace="{$bi}">
      <xsl:copy-of select="namespace::*" />
      <xsl:copy-of select="@*[not(name() = $key)]" />
      <xsl:apply-templates mode="compact" />
    </xsl:element>
  </xsl:template>

</xsl:stylesheet>
