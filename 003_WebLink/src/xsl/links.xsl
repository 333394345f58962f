<?xml version="1.0" encoding="utf-8"?>
<!-- The link panel of the document view (RelationshipDisplay8): the documents linked to this one. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/Links">
    <xsl:variable name="s" select="TranslatedStrings/Entry" />
    <div class="Links">
      <div class="LinksSectionTitle"><xsl:value-of select="$s[@Key='LINKED_DOCUMENTS']/@Value" /></div>
      <xsl:for-each select="Link">
        <div class="Link" title="{Description}">
          <div class="LinkEntryRow1"><div class="LinkSource"><xsl:value-of select="$s[@Key='LINKTYPE']/@Value" /> : <xsl:value-of select="LinkType" /></div></div>
          <div class="LinkEntryRow2"><a href="{LinkUrl}"><span class="IconImage {DefaultIconClass}" title="{TextAlternative}"><xsl:text> </xsl:text></span><span><xsl:value-of select="OtherName" /></span></a></div>
          <div class="LinkEntryRow3"><span><xsl:value-of select="$s[@Key='FOLDER']/@Value" /> : <xsl:value-of select="OtherContainingFolder" /></span></div>
        </div>
      </xsl:for-each>
    </div>
  </xsl:template>
</xsl:stylesheet>
