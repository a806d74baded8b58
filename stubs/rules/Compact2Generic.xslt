<?xml version="1.0" encoding="utf-8"?>
<!-- Compact2Generic: turns the compact form of a template into the generic form.
     Compact form: an item or data provider is named after its type (<bi:CHART name="C1">), a
     parameter below a compact item, data provider or parameter after its name
     (<bi:WIDTH value="300"/>). Generic form: bi:item[@type], bi:data_provider[@type],
     bi:param[@name].
     TAGLISTFILE (a node set: the tag list document) says which compact names are item types and
     which data provider types. A bi element below a compact parent that is neither bi:item,
     bi:data_provider, bi:param nor a type of the tag list is a compact parameter; below any
     other parent it is copied. Generic elements, non-bi elements, text, comments and processing
     instructions are copied, so a generic document comes out as it went in. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" indent="no" />

  <xsl:param name="TAGLISTFILE" select="/.." />
  <xsl:variable name="bi" select="'http://xml.sap.com/2005/01/bi/wad/bisp'" />

  <!-- Below a generic or non-bi parent, and at the top. -->
  <xsl:template match="*">
    <xsl:variable name="kind">
      <xsl:call-template name="kind" />
    </xsl:variable>
    <xsl:choose>
      <xsl:when test="$kind = 'I'">
        <xsl:call-template name="generic">
          <xsl:with-param name="local" select="'item'" />
          <xsl:with-param name="key" select="'type'" />
        </xsl:call-template>
      </xsl:when>
      <xsl:when test="$kind = 'D'">
        <xsl:call-template name="generic">
          <xsl:with-param name="local" select="'data_provider'" />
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

  <!-- Below a compact parent: what is not generic, not a type and not foreign is a parameter. -->
  <xsl:template match="*" mode="compact">
    <xsl:variable name="kind">
      <xsl:call-template name="kind" />
    </xsl:variable>
    <xsl:choose>
      <xsl:when test="$kind = '' and namespace-uri() = $bi">
        <xsl:call-template name="generic">
          <xsl:with-param name="local" select="'param'" />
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

  <!-- I: compact item, D: compact data provider, G: generic bi:item, bi:data_provider or
       bi:param, empty: anything else. -->
  <xsl:template name="kind">
    <xsl:variable name="local" select="local-name()" />
    <xsl:if test="namespace-uri() = $bi">
      <xsl:choose>
        <xsl:when test="$local = 'item' or $local = 'data_provider' or $local = 'param'">G</xsl:when>
        <xsl:when test="$TAGLISTFILE/taglist/item[@type = $local]">I</xsl:when>
        <xsl:when test="$TAGLISTFILE/taglist/dataprovider[@type = $local]">D</xsl:when>
      </xsl:choose>
    </xsl:if>
  </xsl:template>

  <!-- The generic element with the same prefix; the compact name becomes its first attribute
       (key), the other attributes follow; the children stand below a compact parent. -->
  <xsl:template name="generic">
    <xsl:param name="local" />
    <xsl:param name="key" />
    <xsl:element name="{substring(name(), 1, string-length(name()) - string-length(local-name()))}{$local}" namespace="{$bi}">
      <xsl:copy-of select="namespace::*" />
      <xsl:attribute name="{$key}">
        <xsl:value-of select="local-name()" />
      </xsl:attribute>
      <xsl:copy-of select="@*[not(name() = $key)]" />
      <xsl:apply-templates mode="compact" />
    </xsl:element>
  </xsl:template>

</xsl:stylesheet>
