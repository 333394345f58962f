<?xml version="1.0" encoding="utf-8"?>
<!-- The tag panel of the document view (TagDisplay8): the tags applied to the document, with their notes. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/Tags">
    <div class="TagsDisplay">
      <div class="TagsSectionTitle"><xsl:value-of select="TranslatedStrings/Entry[@Key='TAGS']/@Value" /></div>
      <xsl:for-each select="Tag[IsApplied='true']">
        <div class="TagDisplay" title="{TagDescription}">
          <div class="TagRow1"><span class="TagImage WLIcon16 {DefaultIconClass}" title="{TextAlternative}"><xsl:text> </xsl:text></span><xsl:value-of select="TagName" /></div>
          <div class="TagRow2"><xsl:value-of select="TagNotes" /><xsl:text> </xsl:text></div>
        </div>
      </xsl:for-each>
    </div>
  </xsl:template>
</xsl:stylesheet>
