<?xml version="1.0" encoding="utf-8"?>
<!-- The notes of parsing the layout HTML back into a template, as the list the error page
     (Template2Errors.xslt) reads.
     Input: root BIHTMLPARSENOTES; each child element is one note: its name is the kind of note
     (ERROR, WARNING, ...), its text the message, and the optional attributes line and column
     its place in the parsed HTML, e.g.
       <BIHTMLPARSENOTES><ERROR line="12" column="5">Unclosed tag div</ERROR></BIHTMLPARSENOTES>
     Output: <PERRORS><PERROR kind="ERROR" line="12" column="5">Unclosed tag div</PERROR></PERRORS>
     (an empty PERRORS when there are no notes). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" omit-xml-declaration="yes" />

  <xsl:template match="/">
    <PERRORS>
      <xsl:for-each select="BIHTMLPARSENOTES/*">
        <PERROR kind="{local-name()}" line="{@line}" column="{@column}">
          <xsl:value-of select="normalize-space(.)" />
        </PERROR>
      </xsl:for-each>
    </PERRORS>
  </xsl:template>
</xsl:stylesheet>
