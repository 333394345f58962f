<?xml version="1.0" encoding="utf-8"?>
<!-- The folder metadata panel of the browse page (FolderMetadata): the folder's template and field values, its entry
     properties and the tags applied to it. Fields and field groups are shown as the document view shows them. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:include href="fields.xsl" />
  <xsl:template match="/FolderProperties">
    <xsl:variable name="s" select="TranslatedStrings/Entry" />
    <div class="Template">
      <div class="DocViewerSectionHeader"><xsl:value-of select="$s[@Key='FOLDER_PROPERTIES']/@Value" /> : <xsl:value-of select="FolderName" /></div>
      <div class="TemplateDisplayName">
        <xsl:value-of select="$s[@Key='TEMPLATE']/@Value" /> : <xsl:value-of select="TemplateName" />
        <xsl:if test="not(TemplateName)"><xsl:value-of select="$s[@Key='NO_TEMPLATE_SELECTED']/@Value" /></xsl:if>
      </div>
      <div class="TemplateFields"><xsl:apply-templates select="Field[@InTemplate='true'] | FieldGroup" /><xsl:text> </xsl:text></div>
      <xsl:if test="Field[@InTemplate='false']">
        <div class="DocViewerSectionHeader"><xsl:value-of select="$s[@Key='SUPPLEMENTAL_FIELDS']/@Value" /></div>
        <div class="TemplateFields"><xsl:apply-templates select="Field[@InTemplate='false']" /></div>
      </xsl:if>
      <div class="DocViewerSectionHeader"><xsl:value-of select="$s[@Key='ENTRY_PROPERTIES']/@Value" /></div>
      <div class="EntryProperties">
        <xsl:for-each select="EntryProperty">
          <xsl:variable name="name" select="@Name" />
          <div class="FieldDisplayName"><xsl:value-of select="$s[@Key=$name]/@Value" /></div>
          <div class="FieldDisplayValue"><xsl:value-of select="FieldValue" /><xsl:text> </xsl:text></div>
        </xsl:for-each>
      </div>
      <xsl:if test="Tags/Tag[IsApplied='true']">
        <div class="DocViewerSectionHeader"><xsl:value-of select="$s[@Key='TAGS']/@Value" /></div>
        <xsl:for-each select="Tags/Tag[IsApplied='true']">
          <div class="TagDisplay" title="{TagDescription}">
            <div class="TagRow1"><span class="TagImage WLIcon16 {DefaultIconClass}" title="{TextAlternative}"><xsl:text> </xsl:text></span><xsl:value-of select="TagName" /></div>
            <div class="TagRow2"><xsl:value-of select="TagNotes" /><xsl:text> </xsl:text></div>
          </div>
        </xsl:for-each>
      </xsl:if>
    </div>
  </xsl:template>
</xsl:stylesheet>
