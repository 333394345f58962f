/*
 * Adds a toolbar link that opens the current document's electronic file in a new window.
 * CreateChildControls builds the anchor, which holds a wrapper div with an icon div inside it.
 * SetDocument either hides the whole control or points the anchor at the download link. OnLoad
 * sets the link's tooltip from the localized strings. A failure in SetDocument is logged and shown
 * to the user as an alert script, and a lost repository connection raises OnDisconnected before
 * that.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WLConfigUtility;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using Util;

using LogLevel = WLConfigUtility.WLLogLevel;

namespace WebLinkControls
{
    /// <summary>
    /// Toolbar link of the document viewer that opens the document's electronic file
    /// (ElectronicFile.aspx?docid=...). It hides itself for documents without an electronic file,
    /// so the page can hide the separator next to it.
    /// </summary>
    [ToolboxData("<{0}:ElectFileLink8 runat=server></{0}:ElectFileLink8>")]
    public sealed class ElectFileLink8 : DocumentDisplay
    {
        /// <summary>
        /// Created in CreateChildControls and null until then, so SetDocument and OnLoad call
        /// EnsureChildControls before they use it.
        /// </summary>
        HtmlAnchor ElectFileLink = null;
        HtmlGenericControl ElectFileIcon = null;

        Internationalizer m_strings;

        public ElectFileLink8()
        {
            this.m_strings = new Internationalizer();
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // The inline display keeps the link on the same line as the toolbar's other items.
            DisplayDiv.Style[HtmlTextWriterStyle.Display] = "inline";

            HtmlGenericControl ToolbarIconWrapperDiv = new HtmlGenericControl("div");
            ToolbarIconWrapperDiv.Attributes["class"] = "ToolbarIconWrapper";
            ElectFileLink = new HtmlAnchor();
            ElectFileLink.Attributes["class"] = "DocumentRightPanelToolbarLink";
            ElectFileLink.ID = "ElectFileLink";
            // The "#" placeholder stays only while no download link is set, and the control is
            // hidden in that case.
            ElectFileLink.HRef = "#";
            ElectFileIcon = new HtmlGenericControl("div");
            ElectFileIcon.ID = "ElectFileLinkImage";
            ElectFileIcon.Attributes["class"] = "WLIcon16 ElectFileIcon";
            ToolbarIconWrapperDiv.Controls.Add(ElectFileIcon);
            ElectFileLink.Controls.Add(ToolbarIconWrapperDiv);
            DisplayDiv.Controls.Add(ElectFileLink);
        }

        public override void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            try
            {
                base.SetDocument(SourceDocument, SourcePages);
                // SetDocument can run before the child controls exist. Without this call,
                // ElectFileLink would be null and the NullReferenceException would end in the
                // generic catch below.
                EnsureChildControls();

                // Documents without an electronic file, or with an empty one, have nothing to open.
                if (SourceDocument.IsElectronicDocument == false || SourceDocument.ElecDocumentSize == 0)
                {
                    Visible = false;
                    return;
                }

                // ResolveUrl turns a "~/" application-relative link from the helper into a path
                // the browser can use.
                ElectFileLink.HRef = Page.ResolveUrl(UrlHelper.GetEfileDownloadLink(Connection.DbOrRepoParam, SourceDocument.Id, SourceDocument.Name, SourceDocument.Extension));
                ElectFileLink.Target = "_blank";
            }
            catch (ObnevioRepositoryException repoex)
            {
                // OnDisconnected handlers run first, and the alert and the log entry still follow.
                if (LFError.IsDisconnected(repoex))
                {
                    OnDisconnected(new EventArgs());
                }
                // JSEscape keeps the message from breaking out of the single-quoted JavaScript
                // string.
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + Util.StringExtensions.JSEscape(repoex.Message) + "');</script>"));
                Logger.WriteLogEntry(repoex, LogLevel.Error);
            }
            catch (Exception ex)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + Util.StringExtensions.JSEscape(ex.Message) + "');</script>"));
                Logger.WriteLogEntry(ex, LogLevel.Error);
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            EnsureChildControls();

            // Takes the thread's UI culture. A key missing from the resources comes back as the
            // key text itself.
            m_strings.LoadStrings();

            ElectFileLink.Title = m_strings.GetString("STR_EDOC_LINK_TEXT");
        }
    }
}
