/*
 * A server control that renders one toolbar icon link which starts media playback for the current
 * document through client script. CreateChildControls builds the anchor and icon. SetDocument,
 * called by the owning display, either hides the control or wires the click script. OnLoad fills
 * the tooltip from localized strings. SetDocument and OnLoad both call EnsureChildControls, so
 * StreamLink exists whichever of them runs first.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WLConfigUtility;
using Obnevio.RepositoryAccess;

using LogLevel = WLConfigUtility.WLLogLevel;
using WebLinkControls.Media;
using System.Web.UI.Design;
using WebLinkCommon;
using System.Text.RegularExpressions;

namespace WebLinkControls
{
    /// <summary>
    /// Supplies static placeholder markup for the visual designer and stops the control from being
    /// resized there.
    /// </summary>
    internal class MediaStreamLinkDesigner : System.Web.UI.Design.ControlDesigner
    {
        public override string GetDesignTimeHtml()
        {
            return "<a href=set style=\"padding-left:0px\"><img border=0 src=\"images/iEdocStream.gif\"></a>";
        }
        public override bool AllowResize
        {
            get { return false; }
        }
    }

    /// <summary>
    /// The tag template in ToolboxData is the markup added when the control is dropped onto a page.
    /// </summary>
    [
    ToolboxData("<{0}:MediaStreamLink runat=server></{0}:MediaStreamLink>"),
    Designer(typeof(MediaStreamLinkDesigner))
    ]
    public sealed class MediaStreamLink : DocumentDisplay
    {
        HtmlAnchor StreamLink = null;
        HtmlGenericControl StreamIcon = null;

        Internationalizer m_strings;

        public MediaStreamLink()
        {
            this.m_strings = new Internationalizer();
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // Inline display keeps the icon flowing with neighbouring toolbar items instead of
            // starting a new block.
            DisplayDiv.Style[HtmlTextWriterStyle.Display] = "inline";

            HtmlGenericControl ToolbarIconWrapperDiv = new HtmlGenericControl("div");
            ToolbarIconWrapperDiv.Attributes["class"] = "ToolbarIconWrapper";
            StreamLink = new HtmlAnchor();
            StreamLink.Attributes["class"] = "DocumentRightPanelToolbarLink";
            StreamLink.ID = "StreamLink";
            StreamLink.HRef = "#";
            StreamIcon = new HtmlGenericControl("div");
            StreamIcon.ID = "StreamLinkImage";
            StreamIcon.Attributes["class"] = "WLIcon16 MediaStreamIcon";
            // ASP.NET moves a control when it is added to a second parent, so the icon leaves
            // StreamLink and ends up only in the wrapper. The final tree is anchor > wrapper div >
            // icon div.
            StreamLink.Controls.Add(StreamIcon);
            ToolbarIconWrapperDiv.Controls.Add(StreamIcon);
            StreamLink.Controls.Add(ToolbarIconWrapperDiv);
            DisplayDiv.Controls.Add(StreamLink);
        }

        public override void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            try
            {
                base.SetDocument(SourceDocument, SourcePages);
                EnsureChildControls();

                // The control is hidden when the document is not electronic, has zero size, is not
                // a supported media type, or the request's user settings disallow streaming. The
                // checks short-circuit in that order.
                if (SourceDocument.IsElectronicDocument == false || SourceDocument.ElecDocumentSize == 0 || !MediaHelper.IsSupportedMedia(SourceDocument) || !GlobalUserSettings.GetAllowMediaStreaming(Page.Request))
                {
                    Visible = false;
                    return;
                }

                string connectedDbId = Connection.DBID;
                // An empty DBID falls back to "0" so the script always receives a database id.
                if (string.IsNullOrEmpty(connectedDbId)) connectedDbId = "0";

                // The href does nothing, so only the onclick handler acts.
                StreamLink.HRef = "javascript:void(0);";
                // The return URL is the page path relative to the application. For example,
                // AbsolutePath "/WebLink/DocView.aspx" with ApplicationPath "/WebLink" becomes
                // "DocView.aspx". The prefix match ignores case, and TrimStart drops the leading
                // slash before "?id=42&" plus the db/repo parameter is appended.
                StreamLink.Attributes["onclick"] = MediaHelper.GetShowMediaJavascript(Page.Request, connectedDbId, SourceDocument.Name, SourceDocument.Id, SourceDocument.Extension, string.Format("{0}?id={1}{2}", Regex.Replace(Page.Request.Url.AbsolutePath, "^" + Page.Request.ApplicationPath, "", RegexOptions.IgnoreCase).TrimStart(new char[] { '/' }), SourceDocument.Id, "&" + Connection.DbOrRepoParam));
            }
            catch (ObnevioRepositoryException repoex)
            {
                // A dropped repository connection raises the Disconnected event before the error
                // is shown, so the owner can react.
                if (LFError.IsDisconnected(repoex))
                {
                    OnDisconnected(new EventArgs());
                }
                // Errors appear to the user as an inline script alert with the message JS-escaped,
                // and are also logged.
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

            m_strings.LoadStrings();

            // Runs after LoadStrings, because the localized tooltip text is only available once
            // the strings are loaded.
            StreamLink.Title = m_strings.GetString("STR_STREAM");
        }
    }
}
