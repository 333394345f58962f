using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// The page image of the document viewer (DocView9): the current page as one image from the
    /// page image handler (PageImageData.aspx), drawn at the display's scale, with the annotations
    /// when they are shown and the hits of the source search marked. The page applies the zoom and
    /// mouse mode of the virtual directory only while the display has none of its own. The pages
    /// that the pager and the thumbnails publish in the browser ("PageChange") are shown by the
    /// client script PageDisplay8.res.js.
    /// </summary>
    [ToolboxData("<{0}:ImageDisplay8 runat=server></{0}:ImageDisplay8>"),
    Designer(typeof(ImageDisplay8Designer), typeof(System.ComponentModel.Design.IDesigner))]
    public class ImageDisplay8 : DocumentDisplayWithSearch
    {
        /// <summary>
        /// Width in pixels that an unscaled page is fitted to, as in ImageDisplay.
        /// </summary>
        const int DEFAULT_WIDTH = 611;

        HtmlImage m_PageImage;
        HtmlGenericControl m_ErrorText;
        Internationalizer m_strings;

        public ImageDisplay8() : base()
        {
        }

        /// <summary>
        /// The mobile display asks the handler for the larger mobile image.
        /// </summary>
        internal virtual bool Mobile
        {
            get { return false; }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            // The page changes of the viewer's pager reach the page through the publish/subscribe
            // plug-in of PageDisplay8.res.js, which needs jQuery before it; both are included before
            // the controls' setup scripts, which they register later, at PreRender.
            Page.ClientScript.RegisterClientScriptInclude("jQuery", Page.ClientScript.GetWebResourceUrl(typeof(ImageDisplay8), "WebLinkControls.javascript.resources.jQuery.res.js"));
            Page.ClientScript.RegisterClientScriptInclude("PageDisplay8", Page.ClientScript.GetWebResourceUrl(typeof(ImageDisplay8), "WebLinkControls.javascript.resources.PageDisplay8.res.js"));
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            DisplayDiv.Attributes["class"] = "ImageDisplayDiv";

            m_ErrorText = new HtmlGenericControl("span");
            m_ErrorText.Attributes["class"] = "ImageDisplayError";
            DisplayDiv.Controls.Add(m_ErrorText);

            m_PageImage = new HtmlImage();
            m_PageImage.ID = "PageImage";
            m_PageImage.Attributes["class"] = "PageImage";
            DisplayDiv.Controls.Add(m_PageImage);
        }

        /// <summary>
        /// Keeps what the image needs of the page, since later postbacks get the document again
        /// but not the page.
        /// </summary>
        public override void SetPage(PageInfo SourcePage, int PageNum)
        {
            base.SetPage(SourcePage, PageNum);
            if (SourcePage == null)
            {
                return;
            }
            ViewState["PageHasImage"] = SourcePage.HasImage && SourcePage.ImageDataSize > 0;
            // A page stored at 90 or 270 degrees is shown with width and height swapped.
            int rotation = SourcePage.ImageRotationAngle;
            ViewState["PageWidth"] = (rotation == 90 || rotation == 270) ? SourcePage.ImageHeight : SourcePage.ImageWidth;
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            EnsureChildControls();

            try
            {
                if (!Visible || m_DocMgr.DocumentInfo == null)
                {
                    return;
                }

                string error = null;
                if (PageNumber == 0 || m_DocMgr.DocumentInfo.PageCount == 0)
                {
                    error = m_strings.GetString("STR_DOC_NO_PAGES");
                }
                else if (ViewState["PageHasImage"] != null && !(bool)ViewState["PageHasImage"])
                {
                    error = m_strings.GetString("STR_IMAGE_NOT_AVAILABLE");
                }
                if (error != null)
                {
                    m_ErrorText.InnerText = error;
                    m_ErrorText.Visible = true;
                    m_PageImage.Visible = false;
                    return;
                }
                m_ErrorText.Visible = false;
                m_PageImage.Visible = true;

                // The scale is a percentage times 100 (10000 is 100%). Without one the page is
                // fitted to DEFAULT_WIDTH, at most at 100%: a 2550 pixel wide page gives 2396.
                int scale = Scale;
                int pageWidth = ViewState["PageWidth"] == null ? 0 : (int)ViewState["PageWidth"];
                if (scale <= 0)
                {
                    scale = pageWidth > 0 ? Math.Min(10000, DEFAULT_WIDTH * 10000 / pageWidth) : 10000;
                }

                // The page number stays a {0} placeholder here, for the client script that shows the
                // other pages.
                string src = string.Format("~/PageImageData.aspx?dId={0}&pageNum={1}&scale={2}&ann={3}&{4}",
                    m_DocMgr.DocumentInfo.Id, "{0}", scale, ShowAnnotations ? 1 : 0, Connection.DbOrRepoParam);
                if (SourceSearch != null)
                {
                    src += "&search=" + HttpUtility.UrlEncode(Convert.ToString(SourceSearch.SearchUuid));
                }
                if (Mobile)
                {
                    src += "&m=1";
                }
                m_PageImage.Src = src.Replace("{0}", PageNumber.ToString());
                m_PageImage.Alt = m_strings.GetString("STR_DOCUMENT_IMAGE");

                // A page the pager publishes as "PageChange" gets the same image of that page.
                Page.ClientScript.RegisterStartupScript(typeof(ImageDisplay8), "PageDisplay8" + ClientID,
                    "$(document).ready(function() { new PageDisplay8(\"" + m_PageImage.ClientID + "\", \"" + Util.StringExtensions.JSEscape(ResolveUrl(src)) + "\"); });", true);
            }
            catch (ObnevioRepositoryException Err)
            {
                if (LFError.IsDisconnected(Err))
                {
                    OnDisconnected(new EventArgs());
                }
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + Util.StringExtensions.JSEscape(Err.Message) + "');</script>"));
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
            }
            catch (Exception Err)
            {
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + Util.StringExtensions.JSEscape(Err.Message) + "');</script>"));
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
            }
        }

        /// <summary>
        /// The client viewer reads the starting mouse mode from the control's tag.
        /// </summary>
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute("data-cursormode", DefaultCursorMode.ToString().ToLowerInvariant());
        }

        #region Properties

        /// <summary>
        /// Scale of the image, a percentage times 100 (10000 is 100%); 0 fits the page width.
        /// </summary>
        [Category("Appearance"), DefaultValue(0)]
        public int Scale
        {
            get
            {
                return ViewState["Scale"] == null ? 0 : (int)ViewState["Scale"];
            }
            set
            {
                ViewState["Scale"] = value;
            }
        }

        /// <summary>
        /// True once a scale is stored, by the markup, the page or an earlier request.
        /// </summary>
        [Browsable(false)]
        public bool HasSetScale
        {
            get { return ViewState["Scale"] != null; }
        }

        /// <summary>
        /// The mouse mode the viewer starts in; Pan unless set.
        /// </summary>
        [Category("Behavior"), DefaultValue(ImageDisplay8Mode.PAN)]
        public ImageDisplay8Mode DefaultCursorMode
        {
            get
            {
                if (ViewState["DefaultCursorMode"] == null)
                {
                    return ImageDisplay8Mode.PAN;
                }
                return (ImageDisplay8Mode)ViewState["DefaultCursorMode"];
            }
            set
            {
                ViewState["DefaultCursorMode"] = value;
            }
        }

        /// <summary>
        /// True once a mouse mode is stored, by the markup, the page or an earlier request.
        /// </summary>
        [Browsable(false)]
        public bool HasSetCursorMode
        {
            get { return ViewState["DefaultCursorMode"] != null; }
        }

        /// <summary>
        /// Indicates whether the image annotations are drawn on the page.
        /// </summary>
        [Category("Appearance"), DefaultValue(true)]
        public bool ShowAnnotations
        {
            get
            {
                if (ViewState["ShowAnnotations"] == null)
                {
                    return true;
                }
                return (bool)ViewState["ShowAnnotations"];
            }
            set
            {
                ViewState["ShowAnnotations"] = value;
            }
        }

        #endregion
    }

    /// <summary>
    /// The page image of the mobile document viewer (DocViewM).
    /// </summary>
    [ToolboxData("<{0}:ImageDisplay8M runat=server></{0}:ImageDisplay8M>"),
    Designer(typeof(ImageDisplay8Designer), typeof(System.ComponentModel.Design.IDesigner))]
    public sealed class ImageDisplay8M : ImageDisplay8
    {
        internal override bool Mobile
        {
            get { return true; }
        }
    }
}
