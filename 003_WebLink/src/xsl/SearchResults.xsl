<?xml version="1.0" encoding="utf-8"?>
<!-- The site's own search-results view (SearchResultsBrowser8.XslFile), used until the designer saves a custom one.
     Input: the SearchResults XML of SearchResultXml (WebLinkControls SearchUtil.cs). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="no" encoding="utf-8" />
  <xsl:key name="str" match="TranslatedStrings/Entry" use="@Key" />

  <xsl:template match="/">
    <xsl:apply-templates select="SearchResults" />
  </xsl:template>

  <xsl:template match="SearchResults">
    <div class="SearchResultsDiv">
      <div class="SearchResultsHeader">
        <xsl:choose>
          <xsl:when test="@TotalHits &gt; 0">
            <xsl:value-of select="key('str', 'RESULTS')/@Value" />
            <xsl:text> </xsl:text>
            <xsl:value-of select="@DisplayStart" />-<xsl:value-of select="@DisplayEnd" />
            <xsl:text> </xsl:text>
            <xsl:value-of select="key('str', 'OF')/@Value" />
            <xsl:text> </xsl:text>
            <xsl:value-of select="@TotalHits" />
          </xsl:when>
          <xsl:otherwise>
            <span class="NoSearchResults"><xsl:value-of select="key('str', 'NO_RESULTS_FOUND')/@Value" /></span>
          </xsl:otherwise>
        </xsl:choose>
        <xsl:if test="Summary != ''">
          <xsl:text> </xsl:text>
          <xsl:value-of select="key('str', 'FOR')/@Value" />
          <xsl:text> </xsl:text>
          <span class="SearchResultsSummary"><xsl:value-of select="Summary" /></span>
        </xsl:if>
      </div>
      <xsl:apply-templates select="SearchResult" />
      <xsl:apply-templates select="Navigation" />
    </div>
  </xsl:template>

  <xsl:template match="Navigation">
    <xsl:if test="@TotalPages &gt; 1">
      <div class="SearchResultsPager">
        <xsl:if test="@PreviousSet != ''">
          <a href="#" class="SearchResultsPagerLink" onclick="{@PreviousSet}"><xsl:value-of select="key('str', 'PREVIOUS_PAGE')/@Value" /></a>
          <xsl:text> </xsl:text>
        </xsl:if>
        <xsl:for-each select="PrevPage">
          <a href="#" class="SearchResultsPagerLink" onclick="{@LinkCallback}"><xsl:value-of select="@PageNumber" /></a>
          <xsl:text> </xsl:text>
        </xsl:for-each>
        <span class="SearchResultsCurrentPage"><xsl:value-of select="@CurrentPage" /></span>
        <xsl:for-each select="NextPage">
          <xsl:text> </xsl:text>
          <a href="#" class="SearchResultsPagerLink" onclick="{@LinkCallback}"><xsl:value-of select="@PageNumber" /></a>
        </xsl:for-each>
        <xsl:if test="@NextSet != ''">
          <xsl:text> </xsl:text>
          <a href="#" class="SearchResultsPagerLink" onclick="{@NextSet}"><xsl:value-of select="key('str', 'NEXT_PAGE')/@Value" /></a>
        </xsl:if>
      </div>
    </xsl:if>
  </xsl:template>

  <xsl:template match="SearchResult">
    <div class="SearchResult">
      <div class="SearchResultTitle">
        <span class="{@IconClass}"><span class="{@ShortcutIconClass}"></span></span>
        <a class="SearchResultLink">
          <xsl:attribute name="href">
            <xsl:choose>
              <xsl:when test="@EntryEffType = 'Folder'">Browse.aspx</xsl:when>
              <xsl:otherwise>DocView.aspx</xsl:otherwise>
            </xsl:choose>
            <xsl:text>?id=</xsl:text>
            <xsl:value-of select="@EntryId" />
            <xsl:if test="/SearchResults/@dbOrRepoParam != ''">&amp;<xsl:value-of select="/SearchResults/@dbOrRepoParam" /></xsl:if>
          </xsl:attribute>
          <xsl:if test="@LinkClickHandler != ''">
            <xsl:attribute name="onclick"><xsl:value-of select="@LinkClickHandler" /></xsl:attribute>
          </xsl:if>
          <xsl:value-of select="@EntryName" />
        </a>
      </div>
      <div class="SearchResultProperties">
        <xsl:for-each select="Metadata/Property">
          <span class="FieldDisplayName"><xsl:value-of select="@Name" />: </span>
          <span class="FieldDisplayValue"><xsl:value-of select="." /></span>
          <xsl:if test="position() != last()"> - </xsl:if>
        </xsl:for-each>
      </div>
      <xsl:if test="Metadata/Field">
        <div class="SearchResultFields">
          <xsl:for-each select="Metadata/Field">
            <span class="FieldDisplayName"><xsl:value-of select="@Name" />: </span>
            <span class="FieldDisplayValue"><xsl:value-of select="." /></span>
            <xsl:if test="position() != last()">, </xsl:if>
          </xsl:for-each>
        </div>
      </xsl:if>
      <xsl:if test="Metadata/Tag">
        <div class="TagDisplay">
          <span class="FieldDisplayName"><xsl:value-of select="key('str', 'TAGS')/@Value" />: </span>
          <xsl:for-each select="Metadata/Tag">
            <span class="FieldDisplayValue"><xsl:value-of select="@Name" /></span>
            <xsl:if test="position() != last()">, </xsl:if>
          </xsl:for-each>
        </div>
      </xsl:if>
      <xsl:if test="UserProperties/UserProperty">
        <div class="SearchResultUserProperties">
          <xsl:for-each select="UserProperties/UserProperty">
            <span class="FieldDisplayName"><xsl:value-of select="@Name" />: </span>
            <span class="FieldDisplayValue"><xsl:value-of select="." /></span>
            <xsl:if test="position() != last()"> - </xsl:if>
          </xsl:for-each>
        </div>
      </xsl:if>
      <xsl:for-each select="ContextHits/ContextResult">
        <div class="ContextHitLine">
          <xsl:if test="@IconUrl != ''"><img class="ContextHitIcon" src="{@IconUrl}" alt="" /><xsl:text> </xsl:text></xsl:if>
          <span class="ContextHitPage"><xsl:value-of select="key('str', 'PAGE')/@Value" /><xsl:text> </xsl:text><xsl:value-of select="@Page" />: </span>
          <xsl:for-each select="node()">
            <xsl:choose>
              <xsl:when test="self::Hit"><span class="SearchHighlight"><xsl:value-of select="." /></span></xsl:when>
              <xsl:otherwise><xsl:value-of select="." /></xsl:otherwise>
            </xsl:choose>
          </xsl:for-each>
        </div>
      </xsl:for-each>
    </div>
  </xsl:template>
</xsl:stylesheet>
