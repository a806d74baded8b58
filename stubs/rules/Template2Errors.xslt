<?xml version="1.0" encoding="utf-8"?>
<!-- The error page of a template (WebTemplateFactory.RefreshErrors), applied to the template's
     best XML. An XHTML page (well-formed, it is loaded as XML) that lists
       - the parse notes: FILENAME, the URN of the notes as HTMLParse2Perrors.xslt lists them
         (PERRORS/PERROR), or empty when there are none;
       - the validation errors: FILENAMEVERRORS, the URN of the entries that
         RSWAD_PREXEC_TOBEERROR.xslt makes (bi:TEMPLATEERRORS/BE:SAPBICHECK/*), passed only when
         there are some;
       - the template's own references that resolve to nothing: a parameter that the metadata
         (RSWADMD) marks as a data provider reference (f4type DP) or an item reference (IN) whose
         value names no data provider or item of the template;
       - items and data providers whose type the tag list (RSWADTAGLIST) does not know.
     MIMEPATH is the local mime folder, where the page's style sheet is looked for.
     Each entry is a table row of class parsenote, validation, reference or type; a page
     without entries says so in a paragraph of class noerrors. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:BE="urn:bi:wad:check"
    xmlns="http://www.w3.org/1999/xhtml" exclude-result-prefixes="bi BE">
  <xsl:output method="xml" indent="yes" omit-xml-declaration="yes" />

  <xsl:param name="FILENAME" select="''" />
  <xsl:param name="FILENAMEVERRORS" select="''" />
  <xsl:param name="MIMEPATH" select="''" />
  <xsl:param name="RSWADMD" select="/.." />
  <xsl:param name="RSWADTAGLIST" select="/.." />

  <xsl:variable name="notes" select="document($FILENAME)[$FILENAME != '']/PERRORS/PERROR" />
  <xsl:variable name="verrors" select="document($FILENAMEVERRORS)[$FILENAMEVERRORS != '']/bi:TEMPLATEERRORS/BE:SAPBICHECK/*" />
  <xsl:variable name="dprefs" select="$RSWADMD/metadata/param[@f4type = 'DP']/@name" />
  <xsl:variable name="itemrefs" select="$RSWADMD/metadata/param[@f4type = 'IN']/@name" />
  <xsl:variable name="badrefs" select="//bi:param[@value != ''][(@name = $dprefs and not(@value = //bi:data_provider/@name)) or (@name = $itemrefs and not(@value = //bi:item/@name))]" />
  <xsl:variable name="badtypes" select="//bi:item[not(@type = $RSWADTAGLIST/taglist/item/@type)] | //bi:data_provider[not(@type = $RSWADTAGLIST/taglist/dataprovider/@type)]" />

  <xsl:template match="/">
    <html>
      <head>
        <title>Errors of the template</title>
        <link rel="stylesheet" type="text/css" href="{$MIMEPATH}errors.css" />
      </head>
      <body>
        <h1>Errors of the template</h1>
        <xsl:if test="$notes">
          <h2>Layout parse notes</h2>
          <table>
            <xsl:for-each select="$notes">
              <tr class="parsenote">
                <td><xsl:value-of select="@kind" /></td>
                <td><xsl:value-of select="@line" /><xsl:if test="@column != ''">:<xsl:value-of select="@column" /></xsl:if></td>
                <td><xsl:value-of select="." /></td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:if>
        <xsl:if test="$verrors">
          <h2>Validation</h2>
          <table>
            <xsl:for-each select="$verrors">
              <tr class="validation">
                <td><xsl:value-of select="@type" /></td>
                <td><xsl:value-of select="@object" /></td>
                <td><xsl:value-of select="." /></td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:if>
        <xsl:if test="$badrefs or $badtypes">
          <h2>Template check</h2>
          <table>
            <xsl:for-each select="$badrefs">
              <tr class="reference">
                <td>E</td>
                <td><xsl:value-of select="ancestor::*[self::bi:item or self::bi:data_provider][1]/@name" /></td>
                <td>Parameter <xsl:value-of select="@name" /> refers to '<xsl:value-of select="@value" />', which the template does not hold.</td>
              </tr>
            </xsl:for-each>
            <xsl:for-each select="$badtypes">
              <tr class="type">
                <td>E</td>
                <td><xsl:value-of select="@name" /></td>
                <td>Unknown type '<xsl:value-of select="@type" />'.</td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:if>
        <xsl:if test="not($notes or $verrors or $badrefs or $badtypes)">
          <p class="noerrors">No errors.</p>
        </xsl:if>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
