/*
 * Renders a document's versions as HTML. SetDocument builds an XML tree of translated labels plus
 * one Version element per version-group entry, runs it through an XSL file, and keeps the result
 * as literal markup, which CreateChildControls adds to the display div. GetVersionNode gathers
 * each version's fields, and three helpers derive its icon class, link URL and text label. The
 * markup is built only once per control instance. A designer supplies fixed sample markup for
 * design view, and VersionRow is a separate table-row control that keeps its values in view state.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using Obnevio.RepositoryAccess;
using Util;
using WebLinkCommon;
using WLConfigUtility;
using Transformation;

namespace WebLinkControls
{
    public sealed class VersionDisplay8Designer : ScrollDesigner
    {
        public override string GetDesignTimeHtml()
        {
            // Fixed sample markup using the same CSS classes the XSL output is styled with, so
            // design view shows a single version without touching a repository.
            string innerHTML = "<div class=\"Versions\"><div class=\"VersionsSectionTitle\">Versions</div><div class=\"Version\"><div class=\"VersionRow\">Version: 1</div><div class=\"VersionRow2\"><a href=\"DocView.aspx?id=2\" style=\"display:inline;\"><img class=\"IconImage\" src=\"images/DocPage5.gif\" /><span style=\"display:inline\">Document</span></a></div><div class=\"VersionRow4\"><span>Modified: 10/30/2008 3:06:43 PM</span></div><div class=\"VersionRow5\"><span>Folder: \\</span></div></div></div>";

            // The sample is wrapped in the open and close tags from ScrollDesigner.
            return RenderOpenTag() + innerHTML + RenderCloseTag();
        }
    }

    [ToolboxData("<{0}:VersionDisplay8 runat=server></{0}:VersionDisplay8>")]
    [Designer(typeof(VersionDisplay8Designer))]
    public sealed class VersionDisplay8 : DocumentDisplay
    {
        /// <summary>
        /// Set by SetDocument and read by BuildXML, so SetDocument must run before any XML is
        /// built.
        /// </summary>
        private DocumentInfo m_SourceDocument;
		/// <summary>
		/// Empty until the first transform, and it also marks whether that transform has run:
		/// SetDocument skips the rebuild once this holds text.
		/// </summary>
		private string m_innerHTML;
		private LiteralControl	m_innerControl;
        /// <summary>
        /// Stays null unless assigned through XslFilePath. SetDocument then fills it with the
        /// default path resolved against the application's physical root.
        /// </summary>
        private string m_xslFilePath;
        private string m_xslDefaultPath;
        /// <summary>
        /// Read in SetDocument for each request, then used by GetVersionNode to choose Hijri or
        /// default date formatting.
        /// </summary>
        private bool m_bUsingHijri = false;
        private Internationalizer m_strings;

        /// <summary>
        /// Each instance loads its own strings, in the language of the request that creates it.
        /// </summary>
        public VersionDisplay8()
        {
            m_innerHTML = String.Empty;
            m_xslDefaultPath = "./xsl/versions.xsl";

            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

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

        public delegate void SelectedVersionEventHandler(object sender, SelectedLinkEventArgs args);
        public event SelectedVersionEventHandler SelectedVersion;

        private void OnSelectedVersion(SelectedLinkEventArgs args)
        {
            if (SelectedVersion != null)
                SelectedVersion(this, args);
        }

        #region Public Methods

        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            m_innerControl = new LiteralControl(m_innerHTML);
            this.DisplayDiv.Controls.Add(m_innerControl);
        }

        public override void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            // The Hijri check and the default XSL path are set before the early return below, so
            // they are refreshed even when the markup is reused.
            m_bUsingHijri = Hijri.UsingHijri(Page);

            if (String.IsNullOrEmpty(m_xslFilePath))
                m_xslFilePath = Path.Combine(Page.Request.PhysicalApplicationPath, m_xslDefaultPath);

            m_SourceDocument = SourceDocument;
            // A second SetDocument on the same instance changes m_SourceDocument but keeps the
            // markup from the first call.
            if (!String.IsNullOrEmpty(m_innerHTML))
                return;

            XmlDocument xDoc = BuildXML();
            // The transform has to finish before EnsureChildControls, because CreateChildControls
            // copies m_innerHTML into the LiteralControl when it runs.
            m_innerHTML = XML2XML.xml2xml(xDoc, XslFilePath);
            EnsureChildControls();
        }
        #endregion

        #region XML Construction
        private XmlDocument BuildXML()
        {
            XmlDocument xDoc = new XmlDocument();
            XmlNode xRoot;
            XPathNavigator xCursor;
            XPathNodeIterator xIter;

            // Selecting "/" on an empty XmlDocument returns the document node itself, which is
            // where the root Versions element is appended.
            xRoot = xDoc.SelectSingleNode("/");
            xCursor = xRoot.CreateNavigator();
            xCursor.AppendChild(XmlNodeHelper.CreateXmlNode("Versions", null, null));

            // The navigator stays on the document node after AppendChild, so the new Versions
            // element is selected and the cursor is moved onto it. Everything after this is
            // appended as its children.
            xIter = xCursor.Select("/Versions");
            xIter.MoveNext();
            xCursor = xIter.Current;

            // add the translated strings
            Dictionary<string, string> translations = new Dictionary<string, string>();
            translations["LINK_GROUPS"] = m_strings.GetString("STR_LINK_GROUPS");
            translations["NO_LINK_GROUP"] = m_strings.GetString("STR_NO_LINK_GROUP");
            translations["LINK"] = m_strings.GetString("STR_LINK");
            translations["FOLDER"] = m_strings.GetString("STR_FOLDER");
            translations["PATH"] = m_strings.GetString("STR_PATH");
            translations["CREATOR"] = m_strings.GetString("STR_CREATOR");
            translations["LAST_MODIFIED"] = m_strings.GetString("STR_LAST_MODIFIED");
            translations["LINK_GROUP_NOTES"] = m_strings.GetString("STR_LINK_GROUP_NOTES");
            xCursor.AppendChild(XmlNodeHelper.CreateTranslationsNode(translations));

            // Version Array, in our case it's a VersionGroup object
            VersionGroup versions = m_SourceDocument.TryGetVersionGroup();
            // When there is no version group or it is empty, a single Version element describes
            // the source document itself, with version number 0 and empty notes, while
            // VersionCount still reports "0".
            if (versions == null || versions.Versions == null || versions.Versions.Length == 0)
            {
                Dictionary<string, string> versionCount = null;

                // Add the Version Node
                Dictionary<string, string> versionNodeData = GetVersionNode(m_SourceDocument, 0, "", m_Connection.DbOrRepoParam);

                xCursor.AppendChild(XmlNodeHelper.CreateXmlNode("VersionCount", null, "0"));
                xCursor.AppendChild(XmlNodeHelper.CreateXmlNode("Version", versionCount, versionNodeData));
            }
            else
            {
                // VersionCount is written before the Version elements. It holds the entry count,
                // e.g. "3" for three entries, each loaded by its EntryId.
                xCursor.AppendChild(XmlNodeHelper.CreateXmlNode("VersionCount", null, versions.Versions.Length.ToString()));
                foreach (VersionGroupEntry vge in versions.Versions)
                {
                    Dictionary<string, string> versionCount = null;
                    DocumentInfo docInfo = Document.GetDocumentInfo(vge.EntryId, Connection.Session);

                    //Build Attributes
                    Dictionary<string, string> versionNodeData = GetVersionNode(docInfo, vge.Version, vge.Note, m_Connection.DbOrRepoParam);
                    xCursor.AppendChild(XmlNodeHelper.CreateXmlNode("Version", versionCount, versionNodeData));
                }
            }

            return xDoc;
        }

        private Dictionary<string, string> GetVersionNode(DocumentInfo docInfo, int versionNumber, string versionNotes, string dbOrRepoParam)
        {
            Dictionary<string, string> versionNodeData = new Dictionary<string, string>();
            versionNodeData.Add("VersionNumber", versionNumber.ToString());
            versionNodeData.Add("VersionNotes", versionNotes);

            versionNodeData.Add("TargetName", docInfo.Name);
            versionNodeData.Add("TargetID", docInfo.Id.ToString());
            versionNodeData.Add("TargetFullPath", docInfo.Path);

            try
            {
                // A failed folder lookup or cast is swallowed and leaves the
                // TargetContainingFolder key out. A null result stores an empty string instead.
                FolderInfo containingFolder = (FolderInfo)Connection.OpenEntries.GetEntry(docInfo.ParentId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                versionNodeData.Add("TargetContainingFolder", containingFolder == null ? "" : containingFolder.Path);
            }
            catch (Exception)
            {
            }

            versionNodeData.Add("TargetCreator", docInfo.Creator);
            // Both timestamps are formatted with GetHijriDateTime when the request uses the Hijri
            // calendar, and with DateTime.ToString otherwise.
            versionNodeData.Add("TargetCreationTime", m_bUsingHijri ? GetHijriDateTime(docInfo.CreationTime, true) : docInfo.CreationTime.ToString());
            versionNodeData.Add("TargetLastModifiedTime", m_bUsingHijri ? GetHijriDateTime(docInfo.LastModifiedTime, true) : docInfo.LastModifiedTime.ToString());
            versionNodeData.Add("DefaultIconClass", GetDefaultIconClass(docInfo));

            TemplateInfo tt = null;
            if (!String.IsNullOrEmpty(docInfo.TemplateName))
            {
                try
                {
                    tt = Connection.FieldCache.RetrieveTemplate(Connection, docInfo.TemplateName);
                }
                catch (Exception) { };
            }

            // A missing template name, a failed lookup or a null result all give TargetTemplateID
            // "0".
            int templateId = (tt == null) ? 0 : tt.Id;
            versionNodeData.Add("TargetTemplateID", templateId.ToString());
            versionNodeData.Add("TargetMimeType", docInfo.MimeType);

            string linkUrl = GetDocumentLinkUrl(docInfo, dbOrRepoParam);
            versionNodeData.Add("LinkUrl", linkUrl);

            versionNodeData.Add("TextAlternative", GetTextAlternative(docInfo));

            return versionNodeData;
        }

        private string GetTextAlternative(DocumentInfo doc)
        {
            // Only an electronic document with a non-zero size is labelled with its extension, for
            // example "pdf". Every other document uses the translated STR_DOCUMENT string.
            string title = doc.IsElectronicDocument && doc.ElecDocumentSize > 0 ? doc.Extension : m_strings.GetString("STR_DOCUMENT");
            return title;
        }

        private string GetDocumentLinkUrl(DocumentInfo doc, string dbOrRepoParam)
        {
            // The format arguments are in swapped order. For id 42 and parameter "repo=X", this
            // gives "~/doc/42/Page1.aspx?repo=X", which is then resolved against the application
            // root.
            string linkUrl = Page.ResolveUrl(String.Format("~/doc/{1}/Page1.aspx?{0}", dbOrRepoParam, doc.Id.ToString()));

            if (doc.IsElectronicDocument && doc.ElecDocumentSize > 0)
            {
                bool isPdf = String.Equals("pdf", doc.Extension, StringComparison.OrdinalIgnoreCase);
                // A PDF is turned into a download link unless the open-PDF-as-document setting is
                // on, and any other electronic file is turned into one unless the
                // open-edoc-as-document setting is on.
                if ((isPdf && !GlobalUserSettings.GetOpenPdfAsDoc(m_Connection, Page.Request)) || (!isPdf && !GlobalUserSettings.GetOpenEdocAsDoc(m_Connection, Page.Request)))
                {
                    linkUrl = Page.ResolveUrl(UrlHelper.GetEfileDownloadLink(dbOrRepoParam, doc.Id, doc.Name, doc.Extension));
                }
            }

            return linkUrl;
        }

        private string GetDefaultIconClass(DocumentInfo docInfo)
        {
            // The result always begins with "EntryIcon " (with a trailing space), so the returned
            // value holds two CSS classes.
            string iconClass = "EntryIcon ";

            if (!String.IsNullOrEmpty(docInfo.Extension))
            {
                // An extension takes priority over any template, e.g. extension "pdf" gives
                // "EntryIcon EdocPDF".
                return iconClass + "Edoc" + docInfo.Extension.ToUpper();
            }
            if (String.IsNullOrEmpty(docInfo.TemplateName))
            {
                return iconClass + "DocNoTemplate";
            }

            // The template is looked up here by entry id, separately from the name-based
            // FieldCache lookup in GetVersionNode.
            TemplateInfo tt = MetadataUtility.GetTemplateByEntryID(Connection.Session, docInfo.Id, Connection);
            if (tt == null)
            {
                return iconClass + "DocNoTemplate";
            }

            uint bgr;

            try
            {
                // A template with no color, or a color that cannot be converted, gives a BGR value
                // of 0. The value and the template id then pick the color index appended to
                // "DocTemplate".
                bgr = (uint)(tt.Color.HasValue ? tt.Color.Value.ToBgr() : 0);
            }
            catch (Exception)
            {
                bgr = 0;
            };

            return iconClass + "DocTemplate" + IconHelper.GetTemplateColorIndex(bgr, tt.Id);
        }
        #endregion

    }

    class VersionRow : PageableRow
    {
        #region Private Vars
        protected HtmlTableCell VersionCell;
        protected HtmlGenericControl NameText;
        protected HtmlAnchor NameLink;
        #endregion

        #region Constructor
        internal VersionRow()
		{
		}
		#endregion

		#region Public Methods
		internal override bool ShowRow()
		{
			if (DisplayRow == null)
			{
				// The row's controls are built only on the first call. Later calls reuse them and
				// only refresh the text below.
				DisplayRow = new HtmlTableRow();
                DisplayRow.EnableViewState = false;

                VersionCell = new HtmlTableCell();
                HtmlTableCell nameCell = new HtmlTableCell();

                NameLink = new HtmlAnchor();
                
                DisplayRow.Cells.Add(VersionCell);
                DisplayRow.Cells.Add(nameCell);

                nameCell.Controls.Add(NameLink);
                NameText = new HtmlGenericControl("nobr");
                NameLink.Controls.Add(NameText);

                Controls.Add(DisplayRow);

                if (ShowLink)
                {
                    // The click handler and clickable class are attached only if ShowLink is true
                    // when the row is first built. Changing ShowLink later has no effect on this
                    // row.
                    NameLink.ServerClick += new EventHandler(NameLink_ServerClick);
                    NameLink.Attributes["class"] = "VersionDisplayClickableName";
                }

                // Even version numbers get the extra alternate-row class, so version 2 is shaded
                // and versions 1 and 3 are not.
                if (Version % 2 == 0)
                {
                    VersionCell.Attributes["class"] = "VersionDisplayVersionCell VersionDisplayAlternateRow";
                    nameCell.Attributes["class"] = "VersionDisplayNameCell VersionDisplayAlternateRow";
                }
                else
                {
                    VersionCell.Attributes["class"] = "VersionDisplayVersionCell";
                    nameCell.Attributes["class"] = "VersionDisplayNameCell";
                }
			}

            VersionCell.InnerText = Version.ToString();

            NameText.InnerText = DocName;
            // The full document path is shown as a tooltip over the name, which is kept on one
            // line inside a nobr element.
            NameText.Attributes["title"] = DocPath;
			
			return true;
		}
		#endregion

		#region Properties

		internal int Version
		{
			// Each property unboxes straight from view state, so reading a value-type property
			// before it has been set throws.
			get { return (int)ViewState["Version"]; }
			set { ViewState["Version"] = value; }
		}

        internal int DocID
        {
            get { return (int)ViewState["DocID"]; }
            set { ViewState["DocID"] = value; }
        }
        
		internal string DocName
		{
			get { return (string)ViewState["DocName"]; }
			set { ViewState["DocName"] = value; }
		}

		internal int TemplateID
		{
			get { return (int)ViewState["TemplateID"]; }
			set { ViewState["TemplateID"] = value; }
		}

		internal string DocPath
		{
			get { return (string)ViewState["DocPath"]; }
			set { ViewState["DocPath"] = value; }
		}

        internal bool ShowLink
        {
            get { return (bool)ViewState["ShowLink"]; }
            set { ViewState["ShowLink"] = value; }
        }
		#endregion

        private void NameLink_ServerClick(object sender, EventArgs e)
        {
            // Passes a name-link click on to OnSelected from PageableRow.
            OnSelected(e);
        }
	}
}
