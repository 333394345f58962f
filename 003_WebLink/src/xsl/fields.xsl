<?xml version="1.0" encoding="utf-8"?>
<!-- The metadata panel of the document view (FieldDisplay8): template and field values, then the entry properties. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/Fields">
    <xsl:variable name="s" select="TranslatedStrings/Entry" />
    <div class="Template">
      <div class="DocViewerSectionHeader"><xsl:value-of select="$s[@Key='FIELDS']/@Value" /></div>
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
        <xsl:for-each select="EntryProperty[@Name!='ENTRY_NAME' and @Name!='PARENT_LINK']">
          <xsl:variable name="name" select="@Name" />
          <div class="FieldDisplayName"><xsl:value-of select="$s[@Key=$name]/@Value" /></div>
          <div class="FieldDisplayValue"><xsl:value-of select="FieldValue" /><xsl:text> </xsl:text></div>
        </xsl:for-each>
        <xsl:for-each select="EntryProperty[@Name='PARENT_LINK']">
          <div class="FieldDisplayValue"><a href="{FieldValue}"><xsl:value-of select="$s[@Key='GO_TO_PARENT']/@Value" /></a></div>
        </xsl:for-each>
      </div>
    </div>
  </xsl:template>
  <xsl:template match="Field">
    <div class="FieldDisplayName"><xsl:value-of select="@FieldName" /></div>
    <div class="FieldDisplayValue">
      <xsl:for-each select="FieldValue"><xsl:if test="position() &gt; 1"><br /></xsl:if><xsl:value-of select="." /></xsl:for-each>
      <xsl:text> </xsl:text>
    </div>
  </xsl:template>
  <xsl:template match="FieldGroup">
    <div class="FieldGroup"><xsl:for-each select="FieldGroupRow"><div class="FieldGroupRow"><xsl:apply-templates select="Field" /></div></xsl:for-each></div>
  </xsl:template>
</xsl:stylesheet>
