<?xml version="1.0" encoding="utf-8"?>
<!-- The version panel of the document view (VersionDisplay8): the versions of the document's version group. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/Versions">
    <xsl:variable name="s" select="TranslatedStrings/Entry" />
    <div class="Versions">
      <xsl:text> </xsl:text>
      <xsl:if test="VersionCount &gt; 0">
        <div class="VersionsSectionTitle"><xsl:value-of select="$s[@Key='LINK_GROUPS']/@Value" /></div>
        <xsl:for-each select="Version">
          <div class="Version">
            <div class="VersionRow"><xsl:value-of select="$s[@Key='LINK']/@Value" /> : <xsl:value-of select="VersionNumber" /></div>
            <div class="VersionRow2"><a href="{LinkUrl}"><span class="IconImage {DefaultIconClass}" title="{TextAlternative}"><xsl:text> </xsl:text></span><span><xsl:value-of select="TargetName" /></span></a></div>
            <div class="VersionRow3"><span><xsl:value-of select="$s[@Key='LINK_GROUP_NOTES']/@Value" /> : <xsl:value-of select="VersionNotes" /></span></div>
            <div class="VersionRow4"><span><xsl:value-of select="$s[@Key='LAST_MODIFIED']/@Value" /> : <xsl:value-of select="TargetLastModifiedTime" /></span></div>
            <div class="VersionRow5"><span><xsl:value-of select="$s[@Key='FOLDER']/@Value" /> : <xsl:value-of select="TargetContainingFolder" /></span></div>
          </div>
        </xsl:for-each>
      </xsl:if>
    </div>
  </xsl:template>
</xsl:stylesheet>
