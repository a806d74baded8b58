<?xml version="1.0" encoding="utf-8"?>
<!-- A validation result of the server (pre-execution check) into the template's error entries,
     as WebTemplate.HasErrors and the error page (Template2Errors.xslt) read them.
     Input, the plainest validation result: a root element of any name whose child elements are
     the messages; each has a type (E error, A abort, W warning, I information, S success), the
     optional name of the item or data provider it concerns in object, and the message as text:
       <VALIDATIONRESULT>
         <MESSAGE type="E" object="CHART_1">Query QX does not exist</MESSAGE>
         <MESSAGE type="I">Check finished</MESSAGE>
       </VALIDATIONRESULT>
     Output: bi:TEMPLATEERRORS/BE:SAPBICHECK with one BE:ERROR entry for each message that is not
     of type I or S (those are no errors); no entries when there is none. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" xmlns:BE="urn:bi:wad:check">
  <xsl:output method="xml" indent="yes" omit-xml-declaration="yes" />

  <xsl:template match="/">
    <bi:TEMPLATEERRORS>
      <BE:SAPBICHECK>
        <xsl:for-each select="*/*[not(@type = 'I' or @type = 'S')]">
          <BE:ERROR type="{@type}" object="{@object}">
            <xsl:value-of select="normalize-space(.)" />
          </BE:ERROR>
        </xsl:for-each>
      </BE:SAPBICHECK>
    </bi:TEMPLATEERRORS>
  </xsl:template>
</xsl:stylesheet>
