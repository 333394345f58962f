using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Resources;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using WebLinkCommon;
using Util;

namespace WebLinkControls
{
	/// <summary>
	/// Defines a designer class for the RelationshipDisplay custom control.
	/// This class is used at design time to provide rendering for design surfaces.
	/// </summary>
	public sealed class RelationshipDisplayDesigner : ScrollDesigner
	{
		public override string GetDesignTimeHtml()
		{
			StringBuilder sb = new StringBuilder();

            sb.Append("<table cellpadding=0 cellspacing=1 class=RelationshipDisplayTable>" +
                "<thead>" + 
                "<tr><td class=RelationshipDisplayRelationshipHeader>Relationship</td>" +
                "<td class=RelationshipDisplayDocumentHeader>Document</td></tr>" +
                "</thead>" +
                "<tbody>" +

                "<tr><td class=RelationshipDisplayRelationshipCell>is attached to</td>" +
                "<td class=RelationshipDisplayNameCell><a href=set>" +
                "<nobr>SAMPLE1</nobr></a>" +
                "<div class=RelationshipDisplayDescription>has attachment</div>" +
                "</td></tr>" +

                "<tr><td class=\"RelationshipDisplayRelationshipCell RelationshipDisplayAlternateRow\">cross-reference</td>" +
                "<td class=\"RelationshipDisplayNameCell RelationshipDisplayAlternateRow\"><a href=set>" +
                "<nobr>SAMPLE1</nobr></a>" +
                "<div class=RelationshipDisplayDescription>cross-reference</div>" +
                "</td></tr>" +

                "</tbody></table>");

			// Wraps the sample table in the same outer tags the runtime control uses, so the
			// design surface matches.
			return RenderOpenTag() + sb.ToString() + RenderCloseTag();
		}
	}

    /// <summary>
    /// Contains the data for the SelectedLink event.
    /// </summary>
    public sealed class SelectedLinkEventArgs : EventArgs
    {
        public int SelectedDocID;

        public SelectedLinkEventArgs(int DocID)
        {
            SelectedDocID = DocID;
        }
    }

	/// <summary>
	/// Control that lists documents that have relationships with another document.
	/// </summary>
	[
		ToolboxData("<{0}:RelationshipDisplay runat=server></{0}:RelationshipDisplay>"),
		Designer(typeof(RelationshipDisplayDesigner))
	]
	public sealed class RelationshipDisplay : TabularList, IDocumentDisplay
	{
        #region Private data

        DocumentInfo m_SourceDocument;
        HtmlTableCell m_RelationshipColHeader;
        HtmlTableCell m_LinkColHeader;
        ArrayList     m_EntryLinks;
      		
        #endregion

        #region Event Handling

        public delegate void SelectedLinkEventHandler(object sender, SelectedLinkEventArgs args);

        /// <summary>
        /// Event that is raised when an item is selected.
        /// </summary>
        public event SelectedLinkEventHandler SelectedLink;

        /// <summary>
        /// Calls event handlers for SelectedLink.
        /// </summary>
        /// <param name="args">Arguments for the event.</param>
        void OnSelectedLink(SelectedLinkEventArgs args)
        {
            if (SelectedLink != null)
                SelectedLink(this, args);
        }

        #endregion

        #region Overridden Properties/Methods

        /// <summary>
        /// Retrieves a listing containing link data for the current document.
        /// </summary>
        /// <returns>A EntryLink containing link data.</returns>
        protected override object GetObjectListing()
        {
            // With no document set yet, the base class gets a null listing.
            if (m_SourceDocument == null)
                return null;
            return m_SourceDocument.GetEntryLinks();
        }

        /// <summary>
        /// Gets the number of links.
        /// </summary>
        /// <param name="Listing">A EntryLink containing link data.</param>
        /// <returns>The number of links.</returns>
        protected override int GetChildCountFromListing(object Listing)
        {
            // Rebuilt on every count, so row indexes in SetInitialRowValues refer to this filtered
            // list, not to the raw collection.
            m_EntryLinks = new ArrayList();
            EntryLinkCollection links = (EntryLinkCollection)Listing;
            
            // The collection is 1-based.
            for (int i = 1; i <= links.Count; i++)
            {
                // If an exception is encountered while reading a link, we catch the exception and skip it.
                try
                {
                    // A link that fails to read is left out, so the returned count can be lower
                    // than links.Count.
                    EntryLinkInfo link = (EntryLinkInfo)links[i];
                    m_EntryLinks.Add(link);
                }
                catch (ObnevioRepositoryException lfex)
                {
                    if (LFError.IsDisconnected(lfex))
                    {
                        OnDisconnected(new EventArgs());
                    }

                    // Error 9013 is dropped silently; any other repository error is shown in a
                    // browser alert and logged.
                    if (lfex.ErrorCode != 9013)
                    {
                        // The message is escaped before it goes inside the JavaScript string
                        // literal.
                        this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + lfex.Message.JSEscape() + "\");</script>"));
                        Logger.WriteLogEntry(lfex, WLLogLevel.Error);
                    }
                }
                catch (Exception)
                {
                    // Other exceptions while loading a link are ignored.
                }

            }

            return m_EntryLinks.Count;
        }

        /// <summary>
        /// If necessary, loads information for subsequent child rows.
        /// </summary>
        /// <param name="Listing">A EntryLink containing link data.</param>
        /// <param name="Start">The index of the first child to load information for.</param>
        /// <param name="Count">The number of children to load information for.</param>
        protected override void PreloadListingData(object Listing, int Start, int Count)
        {
            // Link data is preloaded with the listing for this control.
        }

        /// <summary>
        /// Writes necessary and optional attributes and extra styles (classes) to the control.
        /// </summary>
        /// <param name="DisplayTable">The HTML Table object to style.</param>
        protected override void StyleDisplayTable(HtmlGenericControl DisplayTable)
        {
            base.StyleDisplayTable(DisplayTable);
            DisplayTable.Attributes["cellspacing"] = "1";
            DisplayTable.Attributes["class"] = "RelationshipDisplayTable";

        }

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RelationshipDisplay"/> class.
        /// </summary>
        public RelationshipDisplay(): base()
		{
        }

        #endregion

        #region Setting Documents / Pages

        /// <summary>
        /// Overridden to properly fill in the header data with the localized strings.
        /// </summary>
        /// <param name="e">Standard event arguments.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);
			// Headers are filled on load because CreateChildControls builds the cells with no
			// text.
			m_RelationshipColHeader.InnerText = m_strings.GetString("STR_RELATIONSHIP");
			m_LinkColHeader.InnerText = m_strings.GetString("STR_DOCUMENT");
		}

        /// <summary>
        /// Adds an empty link header row to the table header, called when the child controls have to be recreated.
        /// </summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            HtmlTableRow nameHeader = new HtmlTableRow();
            m_RelationshipColHeader = new HtmlTableCell();
            m_LinkColHeader = new HtmlTableCell();
            nameHeader.Cells.Add(m_RelationshipColHeader);
            nameHeader.Cells.Add(m_LinkColHeader);
            // The header row goes into the table head the base class creates, so
            // base.CreateChildControls must run first.
            DisplayTHead.Controls.Add(nameHeader);
            m_RelationshipColHeader.Attributes["class"] = "RelationshipDisplayRelationshipHeader";
            m_LinkColHeader.Attributes["class"] = "RelationshipDisplayDocumentHeader";

        }

        /// <summary>
        /// Called by a child's Selected event, forwards to an event sent to the clients of this class
        /// </summary>
        /// <param name="sender">The object that sent the event.</param>
        /// <param name="e">The HyperLinkEventArgs containing event data.</param>
        protected override void Child_Selected(object sender, EventArgs e)    
        {
            // Sender is always a RelationshipRow, as InstantiateChild makes only that row type.
            OnSelectedLink(new SelectedLinkEventArgs(((RelationshipRow)sender).OtherID));
        }

        /// <summary>
        /// Sets the object that the child control displays data for and fills in properties of the display.
        /// </summary>
        /// <param name="ChildRow">The PageableRow to prepare</param>
        /// <param name="Listing">The data object for this control that contains information about the child.</param>
        /// <param name="ListingIndex">The index of the child.</param>
        internal override void SetInitialRowValues(PageableRow ChildRow, object Listing, int ListingIndex)
        {
            base.SetInitialRowValues(ChildRow, Listing, ListingIndex);
            RelationshipRow row = (RelationshipRow)ChildRow;
            // ListingIndex is 1-based while m_EntryLinks is 0-based, hence the minus one.
            EntryLinkInfo link = (EntryLinkInfo)m_EntryLinks[ListingIndex - 1];

            EntryListingSettings childSettings = new EntryListingSettings();
			childSettings.AddColumn(SystemColumn.Name);
            childSettings.AddColumn(SystemColumn.ID);
            childSettings.AddColumn(SystemColumn.TemplateIdValue);

            SingleEntryListing sourceChild = new SingleEntryListing(link.SourceId, childSettings, Connection.Session);
            SingleEntryListing targetChild = new SingleEntryListing(link.TargetId, childSettings, Connection.Session);
            
            EntryLinkTypeInfo linkType = EntryLinkType.GetInfo(link.EntryLinkTypeId, Connection.Session);

            string docPath = "";
            // A link can point either way, so the row shows whichever end is not the open document
            // and takes the labels of that direction.
            if ((int)sourceChild.GetDatum(1, SystemColumn.ID) == m_SourceDocument.Id)
            {
                row.OtherName = (string)targetChild.GetDatum(1, SystemColumn.Name);
                row.OtherID = (int)targetChild.GetDatum(1, SystemColumn.ID);
                row.OtherDescriptor = linkType.TargetLabel;
                row.OtherTemplateID = (int)targetChild.GetDatum(1, SystemColumn.TemplateIdValue);
                row.ThisDescriptor = linkType.SourceLabel;
                // A path lookup that fails leaves docPath empty, so the tooltip shows just the
                // repository name.
                try
                {
                    EntryListingSettings pathListingSettings = new EntryListingSettings();
                    pathListingSettings.AddColumn(SystemColumn.DirectoryPath);
                    SingleEntryListing targetWithPath = new SingleEntryListing(link.TargetId, pathListingSettings, Connection.Session);
                    docPath = targetWithPath.GetDatumAsString(1, SystemColumn.DirectoryPath);
                }
                catch { }
            }
            else
            {
                row.OtherName = (string)sourceChild.GetDatum(1, SystemColumn.Name);
                row.OtherID = (int)sourceChild.GetDatum(1, SystemColumn.ID);
                row.OtherDescriptor = linkType.SourceLabel;
                row.OtherTemplateID = (int)sourceChild.GetDatum(1, SystemColumn.TemplateIdValue);
                row.ThisDescriptor = linkType.TargetLabel;
                try
                {
                    EntryListingSettings pathListingSettings = new EntryListingSettings();
                    pathListingSettings.AddColumn(SystemColumn.DirectoryPath);
                    SingleEntryListing sourceWithPath = new SingleEntryListing(link.SourceId, pathListingSettings, Connection.Session);
                    docPath = sourceWithPath.GetDatumAsString(1, SystemColumn.DirectoryPath);
                }
                catch { }
            }
            // A leading root folder segment is removed so the path starts right after the
            // repository name; for example "\ROOT FOLDER\A\B" becomes "\A\B".
            if (docPath.IndexOf(@"\ROOT FOLDER") == 0)
                docPath = docPath.Substring(@"\ROOT FOLDER".Length);

            // Shown as the link tooltip in ShowRow.
            row.DocPath = m_SourceDocument.Session.Repository.Name + docPath;
        }

        /// <summary>
        /// Creates a child object.
        /// </summary>
        /// <returns>The newly created child row.</returns>
        internal override PageableRow InstantiateChild()
        {
            RelationshipRow row = new RelationshipRow();
            return row;
        }
        #endregion

        #region Control Methods

        /// <summary>
        /// Fills in the control based on the current document.
        /// </summary>
        /// <param name="SourceDocument">The source document to display data for.</param>
        /// <param name="SourcePages">The source page cache to display data for.</param>
        public void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            m_SourceDocument = SourceDocument;
            LoadAndDisplayChildren();
        }

        /// <summary>
        /// Fills in the control based on the current page, does nothing for this control.
        /// </summary>
        /// <param name="SourcePage">The page to display data for.</param>
        /// <param name="PageNumber">The page number of the page to display data for.</param>
        public void SetPage(PageInfo SourcePage, int PageNumber)
        {
            // nothing
        }

        #endregion
    }

    /// <summary>
    /// Defines a designer class for the RelationshipDisplay custom control.
    /// This class is used at design time to provide rendering for design surfaces.
    /// </summary>
    public sealed class RelationshipDisplay8Designer : ScrollDesigner
    {
        public override string GetDesignTimeHtml()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("<div class=\"Links\"><div class=\"LinksSectionTitle\">Linked Documents</div><div class=\"Link\"><div class=\"LinkEntryRow1\"><div class=\"LinkSource\">Link Type : Attachment</div></div><div class=\"LinkEntryRow2\"><a href=\"DocView.aspx?id=132909\" style=\"display:inline;\"><div class=\"IconImage EntryIcon EdocGeneric\" title=\"Document\"> </div><span style=\"display:inline\">Document</span></a></div><div class=\"LinkEntryRow3\"><span>Folder : \u0007PageTest</span></div></div></div>");

            return RenderOpenTag() + sb.ToString() + RenderCloseTag();
        }
    }

    /// <summary>
    /// Control that lists documents that have relationships with another document.
    /// </summary>
    [
        ToolboxData("<{0}:RelationshipDisplay8 runat=server></{0}:RelationshipDisplay8>"),
        Designer(typeof(RelationshipDisplay8Designer))
    ]
    public sealed class RelationshipDisplay8 : DocumentDisplay
    {
        #region Private data

        /// <summary>
        /// Once filled, this HTML is reused and later SetDocument calls do not rebuild it.
        /// </summary>
        private string m_innerHTML;
        private LiteralControl m_innerControl;
        private string m_xslFilePath;
        private string m_xslDefaultPath;
        /// <summary>
        /// Loaded by each instance, in the language of the request that creates it.
        /// </summary>
        private Internationalizer m_strings;
        DocumentInfo m_SourceDocument; // cached before/in SetDocument

        #endregion

        #region Event Handling

        public delegate void SelectedLinkEventHandler(object sender, SelectedLinkEventArgs args);

        /// <summary>
        /// Event that is raised when an item is selected.
        /// </summary>
        public event SelectedLinkEventHandler SelectedLink;
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RelationshipDisplay8"/> class.
        /// </summary>
        public RelationshipDisplay8() : base()
        {
            m_innerHTML = string.Empty;
            m_xslDefaultPath = "./xsl/links.xsl";
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        #endregion

        #region Overridden Properties/Methods

        public string XslFilePath
        {
            get
            {
                return m_xslFilePath;
            }
            set
            {
                m_xslFilePath = value;
            }
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            m_innerControl = new LiteralControl(m_innerHTML);
            DisplayDiv.Controls.Add(m_innerControl);
        }

        /// <summary>
        /// Fills in the control based on the current document.
        /// </summary>
        /// <param name="SourceDocument">The source document to display data for.</param>
        /// <param name="SourcePages">The source page cache to display data for.</param>
        public override void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            // With no path set, the default stylesheet is resolved against the physical
            // application folder.
            if (string.IsNullOrEmpty(m_xslFilePath))
            {
                // the path to the xsl is app-relative
                m_xslFilePath = System.IO.Path.Combine(Page.Request.PhysicalApplicationPath, m_xslDefaultPath);
            }

            m_SourceDocument = SourceDocument;
            // load the child controls here, so they will be populated by SetPage!
            if (!string.IsNullOrEmpty(m_innerHTML))
                return;

            // create the xml from document info
            // use XSLT to transform to html fragment
            System.Xml.XmlDocument xmlData = BuildXML();
            m_innerHTML = Transformation.XML2XML.xml2xml(xmlData, XslFilePath);
            // Child controls are built after m_innerHTML is set so the literal holds the
            // transformed HTML.
            EnsureChildControls();
        }

        /// <summary>
        /// Builds a Links root with translated labels, one Link node per readable link and a
        /// LinkCount for the stylesheet.
        /// </summary>
        private System.Xml.XmlDocument BuildXML()
        {
            System.Xml.XmlDocument xmlDocument = new System.Xml.XmlDocument();
            System.Xml.XmlNode rootNode = xmlDocument.SelectSingleNode("/");
            System.Xml.XPath.XPathNavigator nav = rootNode.CreateNavigator();

            nav.AppendChild(XmlNodeHelper.CreateXmlNode("Links", null, null));
            System.Xml.XPath.XPathNodeIterator nodeIt = nav.Select("/Links");
            nodeIt.MoveNext();
            nav = nodeIt.Current;

            Dictionary<string, string> strings = new Dictionary<string, string>();
            strings["LINKS"] = m_strings.GetString("STR_LINKS");
            strings["LINKED_DOCUMENTS"] = m_strings.GetString("STR_LINKED_DOCUMENTS");
            strings["LINKTYPE"] = m_strings.GetString("STR_LINKTYPE");
            strings["PATH"] = m_strings.GetString("STR_PATH");
            strings["FOLDER"] = m_strings.GetString("STR_FOLDER");
            nav.AppendChild(XmlNodeHelper.CreateTranslationsNode(strings));

            // An error on one link skips that link; any other error stops the listing, the Link
            // nodes written so far stay and LinkCount is then left out.
            try
            {
                EntryLinkCollection links = m_SourceDocument.GetEntryLinks(false);
                int count = 0;
                foreach (EntryLinkInfo link in links)
                {
                  try
                  {
                    Dictionary<string, string> atts = null;
                    Dictionary<string, string> node = new Dictionary<string, string>();
                    EntryLinkTypeInfo linkType = EntryLinkType.GetInfo(link.EntryLinkTypeId, Connection.Session);
                    int sourceId = link.SourceId;
                    int targetId = link.TargetId;

                    bool thisIsSource = sourceId == m_SourceDocument.Id;
                    // In case of a Shortcut, must use the actual doc. (Shortcuts have NO links.)
                    EntryInfo otherEntry = Connection.OpenEntries.GetEntry(thisIsSource ? targetId : sourceId, OpenOption.UseCached, ShortcutOption.FollowShortcut);

                    node.Add("OtherName", otherEntry.Name);
                    node.Add("OtherID", otherEntry.Id.ToString());
                    // The path is left out when it comes back empty.
                    if (!string.IsNullOrEmpty(otherEntry.Path)) // check whether path is accessible
                        node.Add("OtherFullPath", otherEntry.Path);
                    // containing folder may not be accessible (if doc is in any folder of the visible path)
                    node.Add("OtherContainingFolder", this.GetOtherContainingFolder(otherEntry));

                    // because the target doc can have the template only... 
                    //  ensure templateInfo is loaded in context of target
                    int templateId = 0;
                    try
                    {
                        TemplateInfo t = MetadataUtility.GetTemplateByEntryID(
                                this.Connection.Session, otherEntry.Id, this.Connection);
                        if (t != null) templateId = t.Id; // otherEntry may not have a Name or Template
                    }
                    catch (Exception)
                    {
                        // ignore (<otherEntry/> may become invalid);
                        //  hence: the 'OtherTemplateID' should better not rely on OtherEntry
                    }
                    // 0 means no template could be found.
                    node.Add("OtherTemplateID", templateId.ToString());

                    // For now, the EntryType value range is [-3 .. -1, 0, 1]
                    //  We cannot rely on this range, as the API may expand the value ranges
                    node.Add("OtherMimeType", (((int)otherEntry.EntryType) == (int)EntryType.Document
                        ? ((DocumentInfo)otherEntry).MimeType
                        : ""));

                    // LinkType labels this document's role, as the older control's relationship
                    // column does, and LinkTypeFrom labels the other entry's role.
                    node.Add("LinkType", (thisIsSource ? linkType.SourceLabel : linkType.TargetLabel));
                    node.Add("LinkTypeFrom", (thisIsSource ? linkType.TargetLabel : linkType.SourceLabel));
                    node.Add("Description", linkType.Description);
                    node.Add("DefaultIconClass", this.GetDefaultIconClass(otherEntry));

                    string linkUrl = GetLinkUrl(m_Connection.DbOrRepoParam, otherEntry);
                    node.Add("LinkUrl", linkUrl);

                    node.Add("TextAlternative", GetTextAlternative(otherEntry));

                    nav.AppendChild(XmlNodeHelper.CreateXmlNode("Link", (atts != null ? atts : null), node));
                    count++;
                  }
                  catch (Exception linkEx)
                  {
                    Logger.WriteLogEntry(linkEx, WLLogLevel.Verbose);
                  }
                }

                nav.AppendChild(XmlNodeHelper.CreateXmlNode("LinkCount", null, count.ToString()));
            }
            catch (Exception ex)
            {
                // If an exception is encountered while reading a link, we catch the exception and skip it.
                Logger.WriteLogEntry(ex, WLLogLevel.Verbose);
                // do not rethrow .. non-critical part of the page
            }


            return xmlDocument;
        }

        private string GetTextAlternative(EntryInfo entry)
        {
            // A shortcut is resolved first, so the casts below see the target's real type.
            if (entry.EntryType == EntryType.Shortcut)
                entry = Entry.GetShortcutTarget(entry.Id, Connection.Session);

            string ret;
            if (entry.EntryType == EntryType.Folder)
            {
                if (((FolderInfo)entry).IsRecordFolder)
                    ret = m_strings.GetString("STR_RECORD_FOLDER");
                else
                    ret = m_strings.GetString("STR_FOLDER");
            }
            else if (entry.EntryType == EntryType.RecordSeries)
            {
                ret = m_strings.GetString("STR_RECORD_SERIES");
            }
            else
            {
                // do not rely on "Enum.ToString() instance"! Refer to the static API
                DocumentInfo d = (DocumentInfo)entry;
                // An electronic document with content is described by its extension; otherwise the
                // generic document label is used.
                ret = (d.IsElectronicDocument && (d.ElecDocumentSize > 0) ? d.Extension : m_strings.GetString("STR_DOCUMENT"));
            }
            return ret;
        }

        private string GetLinkUrl(string dbOrRepoParam, EntryInfo entry)
        {
            string linkUrl;
            if (entry.EntryType == EntryType.Folder
                || entry.EntryType == EntryType.RecordSeries)
            {
                // Folders and record series open in the browse page; everything else is treated as
                // a document.
                linkUrl = Page.ResolveUrl(string.Format("~/browse.aspx?id={0}", entry.Id.ToString()));
            }
            else
            {
                DocumentInfo otherDoc = (DocumentInfo)entry;
                linkUrl = Page.ResolveUrl(string.Format("~/doc/{1}/Page1.aspx?{0}", dbOrRepoParam, entry.Id.ToString()));

                // When the user opts not to view PDFs or other electronic files as pages, the link
                // goes straight to the file download.
                if (otherDoc.IsElectronicDocument && (otherDoc.ElecDocumentSize > 0))
                {
                    bool isPdf = string.Equals("pdf", otherDoc.Extension, StringComparison.OrdinalIgnoreCase);

                    // prevent referencing a non-existing eDoc
                    if ((isPdf && !GlobalUserSettings.GetOpenPdfAsDoc(m_Connection, Page.Request))
                        || (!isPdf && !GlobalUserSettings.GetOpenEdocAsDoc(m_Connection, Page.Request)))
                    {
                        linkUrl = Page.ResolveUrl(Util.UrlHelper.GetEfileDownloadLink(dbOrRepoParam, otherDoc.Id, otherDoc.Name, otherDoc.Extension));
                    }
                }
            }

            return linkUrl;
        }

        private string GetOtherContainingFolder(EntryInfo otherEntry)
        {
            EntryInfo cachedParent = Connection.OpenEntries.GetEntry(
                otherEntry.ParentId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
            FolderInfo containingFolder = (FolderInfo)cachedParent;
            // With no parent folder found, the root path "\" is used.
            if (containingFolder != null)
                return containingFolder.Path;
            else
                return @"\";
        }

        public override void SetPage(PageInfo SourcePage, int PageNumber)
        {
        }

        private string GetDefaultIconClass(EntryInfo entry)
        {
            string prefix = "EntryIcon ";

            TemplateInfo templateInfo = MetadataUtility.GetTemplateByEntryID(Connection.Session, entry.Id, Connection);
            string templateColor = "";
            if (templateInfo != null)
            {
                uint color;
                try
                {
                    // A color that cannot be converted falls back to 0 before the icon index is
                    // chosen.
                    color = Convert.ToUInt32(templateInfo.Color);
                }
                catch (Exception)
                {
                    color = 0;
                }
                templateColor = IconHelper.GetTemplateColorIndex(color, templateInfo.Id);
            }
            if (entry.EntryType == EntryType.Folder)
            {
                if (((FolderInfo)entry).IsRecordFolder)
                {
                    return prefix + "RecordFolder" + templateColor;
                }
                else
                {
                    return prefix + "Folder" + templateColor;
                }
            }
            else if (entry.EntryType == EntryType.RecordSeries)
            {
                return prefix + "RecordSeries" + templateColor;
            }
            else
            {
                DocumentInfo oDoc = (DocumentInfo)entry;
                if (oDoc.IsElectronicDocument)
                {
                    // Electronic documents use an extension-based class with no template color, so
                    // "pdf" gives "EntryIcon  EdocPDF".
                    return prefix + " Edoc" + oDoc.Extension.ToUpper();
                }
                else
                {
                    // Documents without a template always get the plain icon, ignoring any color.
                    return prefix + (string.IsNullOrEmpty(entry.TemplateName) ? "DocNoTemplate" : "DocTemplate" + templateColor);
                }
            }
        }

        #endregion

    }

    #region Class RelationshipRow

    internal class RelationshipRow : PageableRow
    {
        protected HtmlGenericControl OtherDescText;
        protected HtmlTableCell RelationCell;
        protected HtmlTableCell LinkCell;
        protected HtmlAnchor NameLink;
				
        internal RelationshipRow(): base()
		{
		}
		
        /// <summary>
        /// Sets up the children in the row based on the current document and the current state.
        /// </summary>
        internal override bool ShowRow()
        {
            // The cells are built once; later calls only refresh their text from view state.
            if (DisplayRow == null)
            {
                DisplayRow = new HtmlTableRow();
                // View state is off for the row, since its values come from the row's own
                // view-state properties.
                DisplayRow.EnableViewState = false;
                RelationCell = new HtmlTableCell();
                LinkCell = new HtmlTableCell();
                NameLink = new HtmlAnchor();
                OtherDescText = new HtmlGenericControl("div");
                DisplayRow.Cells.Add(RelationCell);
                DisplayRow.Cells.Add(LinkCell);
                LinkCell.Controls.Add(NameLink);
                LinkCell.Controls.Add(OtherDescText);
                Controls.Add(DisplayRow);

                // An even Index gets the alternate row style, so rows alternate in color.
                if (Index % 2 == 0)
                {
                    RelationCell.Attributes["class"] = "RelationshipDisplayRelationshipCell RelationshipDisplayAlternateRow";
                    LinkCell.Attributes["class"] = "RelationshipDisplayNameCell RelationshipDisplayAlternateRow";
                }
                else
                {
                    RelationCell.Attributes["class"] = "RelationshipDisplayRelationshipCell";
                    LinkCell.Attributes["class"] = "RelationshipDisplayNameCell";
                }
                OtherDescText.Attributes["class"] = "RelationshipDisplayDescription";
                // Clicking the name raises the row's Selected event, which the list forwards as
                // SelectedLink.
                NameLink.ServerClick += new EventHandler(NameLink_ServerClick);
            }
            RelationCell.InnerText = ThisDescriptor;
            NameLink.InnerText = OtherName;
            NameLink.Title = DocPath;
            OtherDescText.InnerText = OtherDescriptor;
            return true;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Builds the row when it loads so the click handler is attached in time for postback
            // events.
            EnsureChildControls();
        }

		#region Link Information
		internal string OtherName
		{ 
			get
			{
			    return (string)ViewState["OtherName"];
			}
			set
			{
				ViewState["OtherName"] = value;
			}
		}
	    
		internal int OtherID
		{
			get
			{
				// Casting to int throws if the value was never set.
				return (int)ViewState["OtherID"];
			}
			set
			{
				ViewState["OtherID"] = value;
			}
		}
	    
		internal string OtherDescriptor
		{
			get
			{
				return (string)ViewState["OtherDescriptor"];
			}
			set
			{
				ViewState["OtherDescriptor"] = value;
			}
		}

		internal int OtherTemplateID
		{
			get
			{
				return (int)ViewState["OtherTemplateID"];
			}
			set
			{
				ViewState["OtherTemplateID"] = value;
			}
		}

		internal string ThisDescriptor
		{
			get
			{
				return (string)ViewState["ThisDescriptor"];
			}
			set
			{
				ViewState["ThisDescriptor"] = value;
			}
		}

        internal string DocPath
        {
            get
            {
                return (string)ViewState["DocPath"];
            }
            set
            {
                ViewState["DocPath"] = value;
            }
        }
		#endregion
		#region Event Handling
    
		private void NameLink_ServerClick(object sender, EventArgs e)
		{
            OnSelected(e);
		}
		#endregion
	}
    #endregion
}
