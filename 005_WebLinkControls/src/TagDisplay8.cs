using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;
using System.Xml.XPath;
using System.Web;
using System.Web.UI;
using System.Web.SessionState;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.IO;
using Obnevio.RepositoryAccess;
using Transformation;
using WLConfigUtility;
using WebLinkCommon;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// A design-time class that shows a sample tag for the tag display control.
    /// </summary>
    public sealed class TagDisplay8Designer : ScrollDesigner
    {
        /// <summary>
        /// Gets the HTML that depicts the control in the designer environment.
        /// </summary>
        /// <returns></returns>
        public override string GetDesignTimeHtml()
        {
            string HTML = "<div class=\"TagsDisplay\"><div class=\"TagsSectionTitle\">Tags</div>"
                        + "<div class=\"TagDisplay\"><div class=\"TagRow1\"><div class=\"TagImage WLIcon16 TagDisplayInformational\" />TagName</div>"
                        + "<div class=\"TagRow2\">TagNotes</div></div></div>";
            // One sample tag uses the class names that the tags stylesheet is expected to produce.
            return RenderOpenTag() + HTML + RenderCloseTag();
        }
    }

    /// <summary>
    /// A control that displays all tags of the repository, marking those assigned to a Obnevio document,
    /// by transforming them with an XSL file.
    /// </summary>
#region version
    [ToolboxData("<{0}:TagDisplay8 runat=server></{0}:TagDisplay8>")]
    [Designer(typeof(TagDisplay8Designer))]
#endregion
    public sealed class TagDisplay8 : DocumentDisplay
    {
        private string m_innerHTML;
        private LiteralControl m_innerControl;
        private string m_xslFilePath;
        private string m_xslDefaultPath;
        /// <summary>
        /// Loaded by each instance, in the language of the request that creates it.
        /// </summary>
        private Internationalizer m_strings; // message strings and resource key names

        public TagDisplay8()
            : base()
        {
            m_innerHTML = string.Empty;
            // Relative path. When no XslFilePath is set, it is combined with the application's
            // physical root.
            m_xslDefaultPath = ".\\xsl\\tags.xsl";

            // Strings are loaded on every construction and used when translations and tag
            // alternatives are built.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        #region Public Methods

        public string XslFilePath
        {
            get { return m_xslFilePath; }
            set { m_xslFilePath = value; }
        }

        //-------DOCUMENT FUNCTIONALITY AND IMAGE CHANGING FUNCTIONS-----------
        /// <summary>
        /// Sets the document that this display should use by giving the Obnevio DocumentInfo class.
        /// This must be
        /// called before the control is abled to render.
        /// </summary>
        /// <param name="SourceDocument"></param>
        /// <param name="SourcePages"></param>
        public override void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            try
            {
                //GET PATH TO XSL
                if (string.IsNullOrEmpty(m_xslFilePath))
                    m_xslFilePath = Path.Combine(this.Page.Request.PhysicalApplicationPath, m_xslDefaultPath);

                // The HTML is built only once per instance. Later calls keep the first document's
                // output and do not call the base again.
                if (!string.IsNullOrEmpty(m_innerHTML))
                    return;

                //SET THE DOCUMENT TO RETRIEVE
                base.SetDocument(SourceDocument, SourcePages);

                //SET INNER HTML
                XmlDocument oXml = BuildXML(SourceDocument);
                // The built XML is turned into markup by the stylesheet. EnsureChildControls runs
                // after this, so the literal is created with the finished HTML.
                m_innerHTML = XML2XML.xml2xml(oXml, XslFilePath);
                EnsureChildControls();
            }
            catch (ObnevioRepositoryException err)
            {
                if (LFError.IsDisconnected(err))
                    OnDisconnected(new EventArgs());

                // Failures go to a browser alert and the log. m_innerHTML stays empty, so a later
                // call tries again.
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
            catch (Exception err)
            {
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
        }

        /// <summary>
        /// Builds the (temporary) xml that will be submitted
        /// to the xsl along with the xslt to create this control's 
        /// InnerHTML.
        /// </summary>
        private XmlDocument BuildXML(DocumentInfo SourceDocument)
        {
            // Output shape: a Tags root holding a translations node, TagCount, and one Tag element
            // for every tag in the repository.
            XmlDocument oldDoc = new XmlDocument();
            XmlNode xmlNode = oldDoc.SelectSingleNode("/");
            XPathNavigator xpathNav = xmlNode.CreateNavigator();

            //add the main node
            xpathNav.AppendChild(XmlNodeHelper.CreateXmlNode("Tags", null, null));
            // The navigator is moved onto the new root so the children below are added under Tags,
            // not beside it.
            XPathNodeIterator mainNodeIterator = xpathNav.Select("/Tags");
            mainNodeIterator.MoveNext();
            xpathNav = mainNodeIterator.Current;

            // add Translations
            Dictionary<string, string> attributes = new Dictionary<string, string>();
            // Localized headings are passed in as data so the stylesheet holds no fixed text.
            attributes["TAGS"] = m_strings.GetString("STR_TAGS");
            attributes["DESCRIPTION"] = m_strings.GetString("STR_DESCRIPTION");
            attributes["NOTES"] = m_strings.GetString("STR_NOTES");
            xpathNav.AppendChild(XmlNodeHelper.CreateTranslationsNode((Dictionary<string, string>)attributes));

            // EntryTagCollection is the list of tags assigned to the document.
            EntryTagCollection tags = SourceDocument.GetAssignedTags();
            // TagCount counts the document's assigned tags, not the repository tags listed below.
            TagCount = tags.Count;
            Dictionary<int, string> entryTagDictionary = new Dictionary<int, string>();
            foreach (EntryTag Tag in tags)
            {
                // Maps tag id to its comment on this document. Add throws if an id is assigned
                // twice, which falls into the general catch.
                entryTagDictionary.Add(Tag.TagId, Tag.Comment);
            }
            xpathNav.AppendChild(XmlNodeHelper.CreateXmlNode("TagCount", null, TagCount.ToString()));

            // enumerate all tags
            using (TagInfoReader tagInfoReader = Obnevio.RepositoryAccess.Tag.EnumAll(Connection.Session))
            {
                // Every tag in the repository is listed. Those assigned to the document get
                // IsApplied true and their notes; the rest get an empty TagNotes.
                foreach (TagInfo taginfo in tagInfoReader)
                {
                    // Tag elements carry no attributes; everything is written as child elements.
                    Dictionary<string, string> nodeAttributes = null;
                    Dictionary<string, string> innerElements = new Dictionary<string, string>();
                    bool Applied = entryTagDictionary.ContainsKey(taginfo.Id);
                    innerElements.Add("TagName", taginfo.Name);
                    innerElements.Add("IsApplied", Applied ? "true" : "false");
                    innerElements.Add("TagDescription", taginfo.Description);
                    innerElements.Add("TagNotes", Applied ? entryTagDictionary[taginfo.Id] : "");
                    innerElements.Add("TagId", taginfo.Id.ToString());
                    if (taginfo.IsSecure)
                    {
                        innerElements.Add("IsSecurity", "true");
                        // The text alternative matches the tag type, so the icon has a localized
                        // description.
                        innerElements.Add("TextAlternative", m_strings.GetString("SECURITY_TAG"));
                    }
                    else
                    {
                        innerElements.Add("IsSecurity", "false");
                        innerElements.Add("TextAlternative", m_strings.GetString("INFORMATIONAL_TAG"));
                    }
                    // the CSS file contains classes for the document icon IMG tag.
                    // you may change the icon by changing the CSS to a different class.
                    innerElements.Add("DefaultIconClass",
                        taginfo.IsSecure ?
                        "TagDisplaySecurity" :
                        "TagDisplayInformational");
                    xpathNav.AppendChild(
                        XmlNodeHelper.CreateXmlNode(
                            "Tag",
                            nodeAttributes,
                            innerElements));
                }
            }
            return oldDoc;
        }

        /// <summary>
        /// Creates the child controls for this control.
        /// </summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            // Built from whatever m_innerHTML holds at this point, which is empty if SetDocument
            // has not yet run.
            m_innerControl = new LiteralControl(m_innerHTML);
            DisplayDiv.Controls.Add(m_innerControl);
        }

        /// <summary>
        /// Loads the custom ViewState data of the page from a previous roundtrip.
        /// </summary>
        /// <param name="savedState">The previously saved ViewState.</param>
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
        }

        #endregion Public Methods

        #region Private Properties

        /// <summary>
        /// The number of tags on the document.
        /// </summary>
        private int TagCount
        {
            get
            {
                // Gives 0 when nothing was stored in view state.
                return ViewState["TagCount"] == null ? 0 : (int)ViewState["TagCount"];
            }

            set
            {
                ViewState["TagCount"] = value;
            }
        }

        #endregion Private Properties
    }
}
