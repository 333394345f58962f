using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using Util;
using WLConfigUtility;
using System.Web.UI.HtmlControls;
using System.Linq;
using System.Web.Script.Serialization;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Server control for the overlay video player. Child controls are built only when streaming is
    /// allowed, and the client script gets the element IDs to wire them up.
    /// </summary>
    [ToolboxData("<{0}:MediaDisplay runat=server></{0}:MediaDisplay>")]
    public class MediaDisplay : WebControl
    {
        private HtmlGenericControl m_backdrop;
        private HtmlGenericControl m_header;
        private HtmlGenericControl m_videoContainer;
        // Plain elements: the HTML5 control classes (HtmlVideo, HtmlSource, HtmlInputGenericControl) are missing
        // from Mono's System.Web, where a field of those types stops every page that holds this control from loading.
        private HtmlGenericControl m_video;
        private HtmlGenericControl m_source;
        private HtmlGenericControl m_videoFallback;
        private HtmlGenericControl m_mediaIcon;
        private HtmlGenericControl m_mediaName;
        private HtmlGenericControl m_shareButton;
        private HtmlGenericControl m_downloadButton;
        private HtmlGenericControl m_closeButton;
        private HtmlGenericControl m_urlLinkContainer;
        private HtmlInputText m_urlLinkInput;
        private WLConnection m_conn;
        private Internationalizer m_strings;

        // Override CreateChildControls to create the initial MediaDisplay Html elements. 
        // These elements will all reside within another HtmlGenericControl to act as whole. Some elements are further nested as required.
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // When streaming is off no children are created, and Javascript then emits only a null
            // global, so the script never reads the unset fields.
            if (AllowStreaming)
            {
                // Retrieve WLConnection
                WLConnection conn = WLConnectionManager.GetConnectionHelper(this.Page.Session, this.Page.Request, true);
                // m_conn must be set before CreateVideoContainer runs, because both the download
                // button and the "nodownload" video attribute depend on it. When m_conn is null,
                // neither is applied.
                m_conn = conn;

                // Instantiate and load strings
                m_strings = new Internationalizer();
                // Strings must be loaded before the header is built, since every button title and
                // label reads from m_strings.
                m_strings.LoadStrings();

                // Backdrop div to create contrast between page and MediaDisplay
                m_backdrop = new HtmlGenericControl("div");
                m_backdrop.Attributes["class"] = "media-backdrop";

                // CreateVideoContainer calls CreateMediaHeader again, so the header built here is
                // replaced and only the second one is used.
                CreateMediaHeader();
                CreateVideoContainer();

                // Add child controls to the initial nested Html elements.
                this.Controls.Add(m_backdrop);
                // The header is not added here. It reaches the page as a child of the video
                // container.
                this.Controls.Add(m_videoContainer);

                // jQuery is registered here because the startup script relies on
                // $(document).ready.
                base.Page.ClientScript.RegisterClientScriptInclude("jQuery", base.Page.ClientScript.GetWebResourceUrl(typeof(MediaDisplay), "WebLinkControls.javascript.resources.jQuery.res.js"));
                base.Page.ClientScript.RegisterClientScriptInclude("MediaDisplay", base.Page.ClientScript.GetWebResourceUrl(typeof(MediaDisplay), "WebLinkControls.javascript.resources.MediaDisplay.res.js"));
            }
        }

        // Method containing code to create header and its child controls.
        private void CreateMediaHeader()
        {
            // Create a header div to contain MediaDisplay action buttons.
            m_header = new System.Web.UI.HtmlControls.HtmlGenericControl("div");
            m_header.Attributes["class"] = "media-header";
            // The fixed IDs give each element a ClientID under this control's naming, and those
            // ClientIDs are passed to the script as constructor arguments.
            m_header.ID = "media-header";

            // Create a media icon as span div to contain an initial play icon.
            m_mediaIcon = new System.Web.UI.HtmlControls.HtmlGenericControl("span");
            m_mediaIcon.Attributes["class"] = "media-icon";
            m_mediaIcon.Controls.Add(new System.Web.UI.HtmlControls.HtmlGenericControl("i"));
            m_mediaIcon.ID = "media-icon";
            m_header.Controls.Add(m_mediaIcon);

            // Create a media name div to contain entry name.
            m_mediaName = new System.Web.UI.HtmlControls.HtmlGenericControl("div");
            m_mediaName.Attributes["class"] = "media-name";
            m_mediaName.ID = "media-name";
            m_header.Controls.Add(m_mediaName);

            // Create a share button to share the url of the current streaming video.
            m_shareButton = new System.Web.UI.HtmlControls.HtmlGenericControl("button");
            m_shareButton.Attributes["class"] = "media-share";
            m_shareButton.Attributes["title"] = m_strings.GetString("STR_SHARE");
            m_shareButton.ID = "media-share";
            m_shareButton.Controls.Add(new System.Web.UI.HtmlControls.HtmlGenericControl("i"));
            m_header.Controls.Add(m_shareButton);

            // Create the url link container that will be used for the share button click.
            m_urlLinkContainer = new System.Web.UI.HtmlControls.HtmlGenericControl("div");
            m_urlLinkContainer.Attributes["class"] = "media-url-container";
            m_urlLinkContainer.ID = "media-url-container";
            m_header.Controls.Add(m_urlLinkContainer);

            // Create a urlLinkInput label to describe the urlLinkContainer's contained url text box
            HtmlGenericControl urlLinkInputLabel = new HtmlGenericControl("label");
            urlLinkInputLabel.InnerText = m_strings.GetString("STR_VIDEO_LINK_DESCRIPTION");
            urlLinkInputLabel.Attributes["class"] = "media-url-input-label";
            m_urlLinkContainer.Controls.Add(urlLinkInputLabel);

            // Create the url link textbox control that will contain the video url.
            m_urlLinkInput = new HtmlInputText();
            m_urlLinkInput.Attributes["class"] = "media-url-input";
            m_urlLinkInput.ID = "media-url-input";
            m_urlLinkContainer.Controls.Add(m_urlLinkInput);

            // ClientID is read after the input is attached to the container, so the label's "for"
            // points at the rendered input.
            urlLinkInputLabel.Attributes["for"] = m_urlLinkInput.ClientID;

            // Downloading is only allowed if the user has the "Export" feature right (download).
            if (m_conn != null && m_conn.Session.HasAllFeatureRights(FeatureRights.Export))
            {
                // Create a download button to download the current video.
                m_downloadButton = new System.Web.UI.HtmlControls.HtmlGenericControl("button");
                m_downloadButton.Attributes["class"] = "media-download";
                m_downloadButton.Attributes["title"] = m_strings.GetString("STR_DOWNLOAD");
                m_downloadButton.ID = "media-download";
                m_downloadButton.Controls.Add(new System.Web.UI.HtmlControls.HtmlGenericControl("i"));
                // m_downloadButton stays null without the Export right, and GetJSConstructorArgs
                // uses that null to choose the shorter argument list.
                m_header.Controls.Add(m_downloadButton);
            }

            // Create a close button to close the MediaDisplay.
            m_closeButton = new System.Web.UI.HtmlControls.HtmlGenericControl("button");
            m_closeButton.Attributes["class"] = "media-close";
            m_closeButton.Attributes["title"] = m_strings.GetString("STR_CLOSE");
            m_closeButton.ID = "media-close";
            m_closeButton.Controls.Add(new System.Web.UI.HtmlControls.HtmlGenericControl("i"));
            m_header.Controls.Add(m_closeButton);
        }

        // Method containing code to create video container and its child controls.
        private void CreateVideoContainer()
        {
            // Create a video container div to hold the header and video div.
            m_videoContainer = new System.Web.UI.HtmlControls.HtmlGenericControl("div");
            m_videoContainer.Attributes["class"] = "media-container";
            m_videoContainer.ID = "media-container";

            // Check, create and add video header to the video container.
            CreateMediaHeader();
            m_videoContainer.Controls.Add(m_header);


            m_video = new HtmlGenericControl("video");
            m_video.Attributes["controls"] = "";
            m_video.ID = "video";

            // Don't display a download button for the video if the user does not have the "Export" feature right (download).
            if (m_conn != null && !m_conn.Session.HasAllFeatureRights(FeatureRights.Export))
            {
                // This hides only the browser's native download option in the player controls. The
                // header download button is handled separately in CreateMediaHeader.
                m_video.Attributes["controlsList"] = "nodownload";
            }

            m_videoContainer.Controls.Add(m_video);

            // Create an HTML source tag within the video tag.
            m_source = new HtmlGenericControl("source");
            m_source.ID = "source";
            m_video.Controls.Add(m_source);

            m_videoFallback = new System.Web.UI.HtmlControls.HtmlGenericControl("div");
            m_videoFallback.InnerText = m_strings.GetString("STR_NOT_SUPPORT_VIDEO_ERROR");
            // Content inside the video tag is shown only by browsers that cannot play it.
            m_video.Controls.Add(m_videoFallback);
        }

        /// <summary>
        /// Call child controls' create
        /// </summary>
        /// <param name="e"></param>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Children are built in OnLoad so the ClientIDs exist before OnPreRender builds the
            // script.
            this.EnsureChildControls();
        }

        /// <summary>
        /// Render the js and any child controls
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // Don't bother with the js for crawlers.  This matters because of server performance.
            if (Page.Request.Browser.Crawler) return;

            // Setup MediaDisplay js.
            Page.ClientScript.RegisterStartupScript(typeof(MediaDisplay),
                                                   "MediaDisplaySetup",
                                                   Javascript, true);
        }

        /// <summary>
        /// Returns the element ClientIDs as a comma-separated list of JSON strings, in the order
        /// the MediaDisplay script constructor expects. Without a download button that entry is
        /// dropped, so every later argument moves one position left: 12 arguments become 11.
        /// </summary>
        private string GetJSConstructorArgs()
        {
            string[] mediaDisplayHtmlElements = null;
            if (m_downloadButton != null)
            {
                mediaDisplayHtmlElements = new[] { ClientID, m_header.ClientID, m_mediaIcon.ClientID, m_mediaName.ClientID,
                    m_videoContainer.ClientID, m_video.ClientID, m_source.ClientID, m_shareButton.ClientID, m_downloadButton.ClientID, m_closeButton.ClientID,
                    m_urlLinkContainer.ClientID, m_urlLinkInput.ClientID };
            }
            else
            {
                mediaDisplayHtmlElements = new[] { ClientID, m_header.ClientID, m_mediaIcon.ClientID, m_mediaName.ClientID,
                    m_videoContainer.ClientID, m_video.ClientID, m_source.ClientID, m_shareButton.ClientID, m_closeButton.ClientID, 
                    m_urlLinkContainer.ClientID, m_urlLinkInput.ClientID };

            }            

            var ser = new JavaScriptSerializer();
            // Serializing each ID quotes and escapes it, e.g. media-close becomes "media-close",
            // so the result can be spliced straight into the JavaScript call.
            return String.Join(",", mediaDisplayHtmlElements.Select(s => ser.Serialize(s)));
        }

        /// <summary>
        /// The javascript block that sets up this control
        /// </summary>
        private string Javascript
        {
            get
            {
                // globalMediaDisplay is always assigned, even with streaming off, so client code
                // can test it for null.
                if (!AllowStreaming) return "globalMediaDisplay = null;";

                return 
            @"
$(document).ready(function() {
    globalMediaDisplay = new MediaDisplay(" + GetJSConstructorArgs() + @");
});";
            }
        }

        public bool AllowStreaming
        {
            get
            {
                // This is read again on every access, from CreateChildControls and from
                // Javascript.
                return GlobalUserSettings.GetAllowMediaStreaming(Page.Request);
            }
        }
    }
}
