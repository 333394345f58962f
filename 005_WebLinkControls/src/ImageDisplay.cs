/*
 * Renders one page of a repository document as a zoomable, draggable image viewer with sticky-note
 * and attachment annotation layers, or shows an error message or an electronic-document download
 * link in its place. SetPage is where a page enters: it records the rotation, the unrotated
 * dimensions and the page-info values, and it builds or reuses one child control per sticky or
 * attachment annotation. It catches failures into m_ErrorMessage. OnPreRender then chooses between
 * error output and the viewer, resolves a search hit offset to a hit index, registers the client
 * script and queues a background request that fills the bitmap cache. Scale, annotation counts and
 * dimensions live in ViewState, so LoadViewState can rebuild the annotation controls on postback
 * before their state is restored.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Drawing;
using System.Web;
using System.Web.UI;
using Obnevio.DocumentServices;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using System.Collections.Generic;
using WLConfigUtility;
using WebLinkCommon;
using Util;
using System.Threading.Tasks;
using WebLinkControls.Tiling;
using Task = System.Threading.Tasks.Task;
using Error = WebLinkCommon.LFError;

namespace WebLinkControls
{
    /// <summary>
    /// DisplaySearchHit version of an image display panel, which also supports sticky note and attachment annotations.
    /// </summary>

    [ToolboxData("<{0}:ImageDisplay runat=server></{0}:ImageDisplay>"),
    Designer(typeof(ImageDisplayDesigner), typeof(System.ComponentModel.Design.IDesigner))]
    public sealed class ImageDisplay : DocumentDisplayWithSearch
    {
        /// <summary>
        /// A Scale of 0 or less means no zoom was chosen. The Scale getter then derives one from
        /// DefaultWidth and the unrotated image width the first time it is read.
        /// </summary>
        const int DEFAULT_SCALE = 0;

        /// <summary>
        /// Target display width in pixels used by that derivation. For example, 611 across a page
        /// 2550 pixels wide gives a Scale of 611 * 10000 / 2550 = 2396.
        /// </summary>
        const int DEFAULT_WIDTH = 611;

        /// <summary>
        /// Viewer container whose ClientID the registered script uses to create the client-side
        /// viewer. It holds the sticky-note and attachment layers.
        /// </summary>
        HtmlGenericControl m_ImageViewerDiv;
        HtmlGenericControl m_ErrorText;
        HtmlAnchor m_DownloadLink;
        Internationalizer m_strings;
        HtmlGenericControl StickySpan;
        HtmlGenericControl AttachmentSpan;
        /// <summary>
        /// Set by SetPage's catch blocks or by OnPreRender. While it is non-null, OnPreRender shows
        /// it, or a download link, instead of the viewer.
        /// </summary>
        string m_ErrorMessage;
        /// <summary>
        /// Text offset of a search hit, set through HitOffset, where -1 means none. It is a plain
        /// field and not ViewState, so it applies only to the request in which it was set.
        /// </summary>
        int m_HitOffset = -1;
        /// <summary>
        /// Values for the current page, filled by BuildPageInfo from SetPage or GetPageInfo and
        /// serialized to JSON for the client script.
        /// </summary>
        Dictionary<string, object> m_PageInfo = new Dictionary<string, object>();
        internal static int UniqueNumber = 0;

        public ImageDisplay()
        {
            m_HitOffset = -1;
        }
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // The localized strings are loaded here and read in OnPreRender, so OnLoad must run
            // before OnPreRender for the error texts to be available.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            try
            {
                // An invisible control renders nothing, so script registration, hit lookup and
                // cache warming are all skipped.
                if (!Visible)
                {
                    return;
                }

                // Register the Javascript
                Page.ClientScript.RegisterClientScriptBlock(typeof(ImageDisplay), "ivsetup", Javascript, true);

                // Get entry and page info
                PageInfo pageInfo = m_DocMgr.DocumentPages.GetPage(PageNumber).LFPageInfo;
                // The registered script is built when it is registered, so GetPageInfo runs at
                // that point. In the browser it runs on dom:loaded and finds the viewer div by
                // ClientID, retrying after 100 ms if the div is missing. It sizes the viewer to
                // the window height minus 140, or 540 when the height is unknown. It passes Scale
                // / 100, an integer division, so a stored 2396 becomes 23. It starts the page load
                // and makes the image and annotation layers draggable. Its StartImageViewer
                // function hands the page-info JSON to a callback.
                Obnevio.RepositoryAccess.Search Search = SourceSearch;

                // Display an error message if an occurred
                if (m_ErrorMessage == null && m_DocMgr.DocumentInfo.PageCount == 0)
                {
                    // An empty document counts as an error only when SetPage stored none, so an
                    // exception message from SetPage takes priority over this text.
                    m_ErrorMessage = m_strings.GetString("STR_DOC_NO_PAGES");
                }

                if (m_ErrorMessage != null)
                {
                    m_ErrorText.InnerText = m_ErrorMessage;
                    m_ErrorText.Visible = true;

                    // For an electronic document, the download link is shown in place of the error
                    // text, so the user can still get the file.
                    if (m_DocMgr != null && m_DocMgr.DocumentInfo != null && m_DocMgr.DocumentInfo.IsElectronicDocument)
                    {
                        // The link is built from the connection's repository parameter and the
                        // document's id, name and extension, then resolved against the application
                        // root by ResolveUrl.
                        m_DownloadLink.HRef = Page.ResolveUrl(UrlHelper.GetEfileDownloadLink(Connection.DbOrRepoParam, m_DocMgr.DocumentInfo.Id, m_DocMgr.DocumentInfo.Name, m_DocMgr.DocumentInfo.Extension));
                        m_ErrorText.Visible = false;
                        m_DownloadLink.Visible = true;
                        m_DownloadLink.InnerText = m_strings.GetString("STR_DOWNLOAD_EDOC");
                    }
                    else
                    {
                        m_DownloadLink.Visible = false;
                    }
                    // The script is already registered at this point; only the hit lookup and the
                    // background cache request are skipped.
                    return;
                }
                // make sure no error text is shown
                m_ErrorText.Visible = false;
                // Both controls keep their settings in view state across postbacks, so they are
                // reset on every render that reaches the viewer.
                m_DownloadLink.Visible = false;

                // Display an error if the image is empty
                if (!pageInfo.HasImage || pageInfo.ImageDataSize == 0)
                {
                    // A page with no image or with zero image bytes is treated as unavailable.
                    // Unlike the error case above, the viewer div is also hidden here.
                    m_ErrorMessage = m_strings.GetString("STR_IMAGE_NOT_AVAILABLE");
                    m_ErrorText.InnerText = m_ErrorMessage;
                    m_ErrorText.Visible = true;

                    // show download link if it's an efile
                    if (m_DocMgr.DocumentInfo.IsElectronicDocument)
                    {
                        m_DownloadLink.HRef = Page.ResolveUrl(UrlHelper.GetEfileDownloadLink(Connection.DbOrRepoParam, m_DocMgr.DocumentInfo.Id, m_DocMgr.DocumentInfo.Name, m_DocMgr.DocumentInfo.Extension));
                        m_ErrorText.Visible = false;
                        m_DownloadLink.Visible = true;
                        m_DownloadLink.InnerText = m_strings.GetString("STR_DOWNLOAD_EDOC");
                    }

                    // Hiding through CSS rather than Visible keeps the div in the markup, so the
                    // registered script still finds it by ClientID.
                    m_ImageViewerDiv.Style[HtmlTextWriterStyle.Display] = "none";
                    return;
                }

                // The lookup runs only while no hit index is stored. Once HitIndex is in
                // ViewState, later requests skip the search even if HitOffset is set again.
                if (m_HitOffset > -1 && HitIndex == -1)
                {
                    // Highlights are read for the whole document of the current search and walked
                    // in reader order.
                    SearchHitHighlightReader hits = Search.GetHitHighlights(m_DocMgr.DocumentInfo.Id);
                    // The counter is the position of each highlight. With offsets 10, 42 and 97
                    // and m_HitOffset 42, HitIndex becomes 1. If nothing matches, HitIndex stays
                    // -1.
                    int hitIndex = 0;
                    foreach (SearchHitHighlight highlight in hits)
                    {
                        if (highlight.TextOffset == m_HitOffset)
                        {
                            HitIndex = hitIndex;
                            break;
                        }
                        hitIndex++;
                    }
                }

                var context = HttpContext.Current; // Store it because the request may finish before the task

                // The work item is fire-and-forget: the page does not wait for it, and the async
                // lambda gives up its pool thread at the first await. The cache entry is keyed by
                // this render's page id, rotation, scale key, document, page number, search,
                // annotation setting and the JpegTc page format.
                System.Threading.ThreadPool.QueueUserWorkItem(async _ => {
                                // Before the image loads, request the bitmap cache for performance
                                // This will cache the bitmap and make the page load faster
                                try
                                {
                                    // Any failure is swallowed, so the background request cannot
                                    // affect the response that has already been produced.
                                    await Connection.BitmapCache.GetBitmapCacheEntryPath(context, Connection.DisplayName, pageInfo.PageId.ToString(), ActualRotationAmount, TileRequestHandler.CalculateKeyScale(Scale), m_DocMgr.DocumentInfo.Id, PageNumber, Search.SearchUuid, ShowAnnotations, DocumentPageFormat.JpegTc);
                                }
                                catch (Exception) { }
                            });
            }
            catch (ObnevioRepositoryException Err)
            {
                // A disconnected session first raises the Disconnected event; the alert and the
                // log entry follow in either case.
                if (Error.IsDisconnected(Err))
                {
                    OnDisconnected(new EventArgs());
                }
                // The message is escaped with JSEscape before it goes inside the single-quoted
                // alert string. The script is added as a child control, so it appears where this
                // control renders.
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + Err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
            }
            catch (Exception Err)
            {
                // Other exceptions get the same alert and log entry, without the disconnect check.
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + Err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
            }
        }

        protected override void CreateChildControls()
        {
            // DisplayDiv, used below for the error text and download link, is supplied by the base
            // class, so the base children must be created first.
            base.CreateChildControls();

            // this div was the existing clickable area for placing annotations
            HtmlGenericControl ClickableImageDiv = new HtmlGenericControl("div");
            // The clipping box: hidden overflow cuts off any part of the viewer that is dragged
            // outside it.
            ClickableImageDiv.Style["overflow"] = "hidden";
            ClickableImageDiv.Style["position"] = "relative";
            this.Controls.Add(ClickableImageDiv);

            // Relative positioning makes the two annotation layers, which are absolutely
            // positioned at 0,0, anchor at this div's top-left corner.
            m_ImageViewerDiv = new HtmlGenericControl("div");
            m_ImageViewerDiv.Style["position"] = "relative";
            // A fixed ID gives a stable ClientID across requests, which the script relies on to
            // locate the viewer.
            m_ImageViewerDiv.ID = "ImageViewerDiv";
            ClickableImageDiv.Controls.Add(m_ImageViewerDiv);

            // The error text and download link sit in DisplayDiv, outside the viewer, so hiding
            // the viewer div leaves them visible.
            m_ErrorText = new HtmlGenericControl("span");
            m_ErrorText.Attributes["class"] = "ImageDisplayError";
            DisplayDiv.Controls.Add(m_ErrorText);

            m_DownloadLink = new HtmlAnchor();
            m_DownloadLink.Attributes["class"] = "DownloadLink";
            DisplayDiv.Controls.Add(m_DownloadLink);

            // there can be many annotations, one group of controls for each annotation
            StickySpan = new HtmlGenericControl("div");
            // The script looks the layers up as TheImageDisplay_StickyNoteLayer and
            // TheImageDisplay_AttachmentAnnLayer. These match the client IDs only when this
            // control's ID is TheImageDisplay; otherwise the script skips making the layers
            // draggable.
            StickySpan.ID = "StickyNoteLayer";
            // z-index 3 places the annotations above the image layers, which the script makes
            // draggable with zindex 2.
            StickySpan.Style[HtmlTextWriterStyle.ZIndex] = "3";
            StickySpan.Style[HtmlTextWriterStyle.Position] = "absolute";
            StickySpan.Style[HtmlTextWriterStyle.Left] = "0px";
            StickySpan.Style[HtmlTextWriterStyle.Top] = "0px";
            // AddNote and LoadViewState append only StickyNote controls here, and
            // RepositionAnnotations and SetPage read them back by position, so the layer must hold
            // nothing else.
            m_ImageViewerDiv.Controls.Add(StickySpan);

            AttachmentSpan = new HtmlGenericControl("div");
            AttachmentSpan.ID = "AttachmentAnnLayer";
            AttachmentSpan.Style[HtmlTextWriterStyle.ZIndex] = "3";
            AttachmentSpan.Style[HtmlTextWriterStyle.Position] = "absolute";
            AttachmentSpan.Style[HtmlTextWriterStyle.Left] = "0px";
            AttachmentSpan.Style[HtmlTextWriterStyle.Top] = "0px";
            // The attachment layer follows the same rules with AttachmentAnnotation controls.
            m_ImageViewerDiv.Controls.Add(AttachmentSpan);

            DisplayDiv.Attributes["class"] = "ImageDisplayDiv";

            // Client side scripts, for image viewer and scriptaculous javascript controls
            Page.ClientScript.RegisterClientScriptInclude("ImageViewer", Page.ClientScript.GetWebResourceUrl(typeof(ImageDisplay), "WebLinkControls.javascript.ImageViewer.js"));
            Page.ClientScript.RegisterClientScriptInclude("prototype", GetScriptaculousPath("prototype.js"));
            // The load parameter asks scriptaculous for its effects and dragdrop modules, and
            // dragdrop supplies the Draggable class used by the viewer script.
            Page.ClientScript.RegisterClientScriptInclude("scriptaculous", GetScriptaculousPath("scriptaculous.js?load=effects,dragdrop"));
        }

        private string GetScriptaculousPath(string filename)
        {
            // ApplicationPath is "/" at the site root and "/app" in a virtual directory.
            String applicationPath = HttpContext.Current.Request.ApplicationPath;

            // Checking the length avoids a double slash: "/" gives
            // "/script/scriptaculous/prototype.js", while "/app" gives
            // "/app/script/scriptaculous/prototype.js".
            if (applicationPath.Length <= 1)
                return "/script/scriptaculous/" + filename;
            return applicationPath + "/script/scriptaculous/" + filename;
        }

        /// <summary>
        /// These are javascript to initialize the image viewer with each load
        /// </summary>
        private String Javascript => @"

// Run the image display init function
document.observe('dom:loaded',
function() {

    var div = document.getElementById('" + m_ImageViewerDiv.ClientID + @"');
    if (!div)
    {   
        alert('Error loading image viewer.');
        // page not loaded yet, try again later
        setTimeout(arguments.callee, 100);
        return;
    }

    var screenHeight = window.innerHeight || document.documentElement.clientHeight || document.body.clientHeight || 540;
    var imDisplayHeight = screenHeight - 140;

    var width = 600, height = imDisplayHeight, scale = " + (Scale / 100).ToString() + @";
    var imageviewer = new LF.ImageViewer(div, width, height, scale, 'myImageViewer', 'TheImageDisplay_StickyNoteLayer', 'TheImageDisplay_AttachmentAnnLayer');
    ImageViewer = imageviewer; // Create reference in top level scope for debug purposes only
    imageviewer.initialize('" + Connection.Session.Repository.Name + "'," + m_DocMgr.DocumentInfo.Id.ToString() + "," + (ShowAnnotations ? "1" : "0") + @");
    imageviewer.StartImageLoad(" + PageNumber.ToString() + @", null);
    imageviewer.ErrorTileUrl = '" + Page.ClientScript.GetWebResourceUrl(typeof(ImageDisplay), "WebLinkControls.Tiling.errorTile.png") + @"';
    imageviewer.TransparentTileUrl = '" + Page.ClientScript.GetWebResourceUrl(typeof(ImageDisplay), "WebLinkControls.Tiling.transparent.gif") + @"';
    imageviewer.setScaleSelector(document.getElementById('ZoomDropDown'));

    var dragOptions = {
        onDrag: function(target, event){
            var div = target.element;
            var x = Element.getStyle(div,'left'), y = Element.getStyle(div,'top');
            var deltaX = Number(x.substring(0, x.length-2));
            var deltaY = Number(y.substring(0, y.length-2));
            imageviewer.setPosition( deltaX , deltaY );
        },
        starteffect: false,
        endeffect: false,
        onEnd: function() { imageviewer.endDragCursor(); },
        zindex:2
    };
    var dragOptionsAnn = {
        onDrag: function(target, event){
            var div = target.element;
            var x = Element.getStyle(div,'left'), y = Element.getStyle(div,'top');
            var deltaX = Number(x.substring(0, x.length-2));
            var deltaY = Number(y.substring(0, y.length-2));
            imageviewer.setPosition( deltaX , deltaY );
        },
        starteffect: false,
        endeffect: false,
        onEnd: function() { imageviewer.endDragCursor(); },
        zindex:3
    };

    top.myDraggable1 = new Draggable('myImageViewerlayer1', dragOptions);
    top.myDraggable2 = new Draggable('myImageViewerlayer2', dragOptions);
    if($('TheImageDisplay_StickyNoteLayer')) {
        top.myDraggableStickyNotes = new Draggable('TheImageDisplay_StickyNoteLayer', dragOptionsAnn);
        // Grabby hand stuff
        $('TheImageDisplay_StickyNoteLayer').onmousedown = function() {imageviewer.startDragCursor(); }
        $('TheImageDisplay_StickyNoteLayer').onmouseup = function() {imageviewer.endDragCursor(); }
    }

    if($('TheImageDisplay_AttachmentAnnLayer')) {
        top.myDraggableAttachments = new Draggable('TheImageDisplay_AttachmentAnnLayer', dragOptionsAnn);
        // Grabby hand stuff
        $('TheImageDisplay_AttachmentAnnLayer').onmousedown = function() {imageviewer.startDragCursor(); }
        $('TheImageDisplay_AttachmentAnnLayer').onmouseup = function() {imageviewer.endDragCursor(); }
    }

    // Grabby hand stuff
    $('myImageViewerlayer1').onmousedown = function() {imageviewer.startDragCursor(); }
    $('myImageViewerlayer1').onmouseup = function() {imageviewer.endDragCursor(); }
    $('myImageViewerlayer2').onmousedown = function() {imageviewer.startDragCursor(); }
    $('myImageViewerlayer2').onmouseup = function() {imageviewer.endDragCursor(); }

    imageviewer.endDragCursor();

});

StartImageViewer = function(successCallback)
{
    var pageInfo = " + GetPageInfo() + @";
    successCallback(pageInfo);
}
";

        private string GetPageInfo()
        {
            // Without a document manager or document info, no page values are added, and the
            // client receives only the Empty flag.
            if (m_DocMgr != null && m_DocMgr.DocumentInfo != null)
            {
                // UseCached reuses an existing page cache for the document when one exists.
                DocumentPageCache Cache = m_Connection.PageCache.GetPages(m_Connection, m_DocMgr.DocumentInfo.Id, OpenOption.UseCached);
                // Only the current page's values are recorded.
                if (PageNumber >= 1 && PageNumber <= Cache.GetPageCount())
                {
                    // BuildPageInfo overwrites the keys SetPage may already have written, so the
                    // dictionary never mixes values from two pages.
                    BuildPageInfo(Cache.GetPage(PageNumber));
                }
            }
            // With nothing recorded, the client still gets an object, one whose only key is Empty
            // with value true.
            if (m_PageInfo.Count == 0) m_PageInfo["Empty"] = true;
            System.Web.Script.Serialization.JavaScriptSerializer js = new System.Web.Script.Serialization.JavaScriptSerializer();
            // The JSON object literal is pasted straight into the script text as the value of
            // pageInfo.
            return js.Serialize(m_PageInfo);
        }

        private void BuildPageInfo(WLPageInfo wlPage)
        {
            // Dimensions come from the wrapper and resolution and id from the underlying page
            // info. Rotation is the combined rotation, not the page's own angle.
            m_PageInfo["PageNum"] = PageNumber;
            m_PageInfo["ImageHeight"] = wlPage.ImageHeight;
            m_PageInfo["ImageWidth"] = wlPage.ImageWidth;
            m_PageInfo["Xdpi"] = wlPage.LFPageInfo.ImageXResolution;
            m_PageInfo["Ydpi"] = wlPage.LFPageInfo.ImageYResolution;
            m_PageInfo["Rotation"] = ActualRotationAmount;
            m_PageInfo["Empty"] = false;
            m_PageInfo["PageID"] = wlPage.LFPageInfo.PageId;
            // Empty ends up as the negation of HasImage; the false written two lines above is
            // always overwritten.
            m_PageInfo["Empty"] = !wlPage.LFPageInfo.HasImage;
        }

        #region Properties

        /// <summary>
        /// Scale of the image.
        /// </summary>
        [Category("Appearance"), DefaultValue(DEFAULT_SCALE)]
        public int Scale
        {
            // Scale is a percentage times 100, so 10000 means 100% and 2396 means 23.96%.
            get
            {
                int v;
                if (ViewState["Scale"] == null)
                {
                    v = DEFAULT_SCALE;
                }
                else
                {
                    v = (int)ViewState["Scale"];
                }
                // A Scale of 0 or less is replaced only once the image width is known. With
                // DefaultWidth 611 and width 2550 the result is 2396; with width 400 it would be
                // 15275, which is capped to 10000.
                if (v <= 0 && OriginalImageWidth > 0)
                {
                    int defaultScale = DefaultWidth * 10000 / OriginalImageWidth;
                    // Scale cannot be greater than 100
                    v = Math.Min(10000, defaultScale);
                    // Writing straight to ViewState, rather than through the setter, stores the
                    // derived value for later reads without repositioning annotations.
                    ViewState["Scale"] = v;
                }

                return v;
            }
            set
            {
                bool bChanged = false;

                // The first assignment always counts as a change, even when it equals the derived
                // value.
                if (ViewState["Scale"] == null)
                {
                    bChanged = true;
                }
                else if ((int)ViewState["Scale"] != value)
                {
                    bChanged = true;
                }
                if (bChanged)
                {
                    ViewState["Scale"] = value; //stored in % format
                    
                    // Annotation controls hold their own Scale, so each one is refreshed whenever
                    // the zoom changes.
                    RepositionAnnotations();
                }
            }
        }

        /// <summary>
        /// Desired width of ImageDisplay.
        /// </summary>
        [Category("Appearance"), DefaultValue(DEFAULT_WIDTH)]
        public int DefaultWidth
        {
            get
            {
                // The default is 611 pixels while nothing is stored.
                if (ViewState["DefaultWidth"] == null)
                    return DEFAULT_WIDTH;
                else
                    return (int)ViewState["DefaultWidth"];
            }
            set
            {
                bool bChanged = false;

                if (ViewState["DefaultWidth"] == null)
                {
                    bChanged = true;
                }
                else if ((int)ViewState["DefaultWidth"] != value)
                {
                    bChanged = true;
                }
                if (bChanged)
                {
                    ViewState["DefaultWidth"] = value;
                    
                    // A Scale that is already stored is not rederived, so a new DefaultWidth
                    // affects the zoom only while no positive Scale has been stored.
                    RepositionAnnotations();
                }
            }
        }
        /// <summary>
        /// Width of displayed image.
        /// </summary>
        [Category("Appearance"), DefaultValue(0), Browsable(false)]
        public int ImageWidth
        {
            // Make sure this returns the size of the image as it is displayed.
            get
            {
                // The displayed width is derived from the unrotated width and the stored scale:
                // 2550 * 2396 / 10000 = 610 pixels.
                return (OriginalImageWidth * Scale) / 10000;
            }

            // Also make sure that OriginalImageWidth is set before you use this.
            set
            {
                // With no known width the assignment is ignored, which also avoids dividing by
                // zero.
                if (OriginalImageWidth > 0)
                {
                    // For example, setting 1275 on a 2550-wide page gives 12750000 / 2550 = 5000,
                    // which is 50%. Larger requests are capped at 10000, because the scale never
                    // exceeds 100%.
                    int newScale = value * 10000;
                    Scale = Math.Min(10000, newScale / OriginalImageWidth);
                }
            }
        }

        /// <summary>
        /// Height of displayed image.
        /// </summary>
        [Category("Appearance"), DefaultValue(0), Browsable(false)]
        public int ImageHeight
        {
            // Make sure this returns the height of the image as it is displayed.
            get
            {
                // Same derivation as ImageWidth, using the unrotated height.
                return (OriginalImageHeight * Scale) / 10000;
            }

            // Also make sure that OriginalImageHeight is set before you use this
            set
            {
                if (OriginalImageHeight > 0)
                {
                    int newScale = value * 10000;
                    // This replaces any scale set through ImageWidth, so whichever of the two was
                    // assigned last decides the zoom.
                    Scale = Math.Min(10000, newScale / OriginalImageHeight); //Scale values are stored as a percentage*100
                }
            }
        }

        /// <summary>
        /// Indicates whether the high quality image should be displayed or not. The default is false, so a faster but lower resolution thumbnail is used.
        /// </summary>
        [Category("Appearance"), DefaultValue(false)]
        public bool HighImageQuality
        {
            get
            {
                if (ViewState["HighImageQuality"] == null)
                {
                    return false;
                }
                return ((bool)ViewState["HighImageQuality"]);
            }

            set
            {
                ViewState["HighImageQuality"] = value;
            }
        }

        /// <summary>
        /// Displays the image at the hit highlight
        /// </summary>
        [DefaultValue(-1)]
        public int HitOffset
        {
            // Write-only. The value is consumed by OnPreRender's hit lookup in the same request.
            set { m_HitOffset = value; }
        }

        int HitIndex
        {
            // Private and persisted, so a hit resolved once stays selected across postbacks. It is
            // -1 until a match is found.
            get
            {
                if (ViewState["HitIndex"] == null)
                {
                    return -1;
                }
                return ((int)ViewState["HitIndex"]);
            }
            set
            {
                ViewState["HitIndex"] = value;
            }
        }

        /// <summary>
        /// Displays the image at the hit highlight
        /// </summary>
        [DefaultValue(-1)]
        public int HitPage
        {
            get
            {
                // The default is -1 while nothing is stored.
                if (ViewState["HitPage"] == null)
                {
                    return -1;
                }
                return ((int)ViewState["HitPage"]);
            }
            set
            {
                ViewState["HitPage"] = value;
            }
        }

        /// <summary>
        /// rotate the page an additional amount
        /// </summary>
        [DefaultValue(0)]
        public int AdditionalRotation
        {
            get
            {
                if (ViewState["AdditionalRotation"] == null)
                {
                    return 0;
                }
                return ((int)ViewState["AdditionalRotation"]);
            }
            // The value is always stored, but it reaches ActualRotationAmount only on the next
            // SetPage call, where it is added to the page's own angle modulo 360.
            set
            {
                bool bChanged = false;
                if (ViewState["AdditionalRotation"] == null)
                    bChanged = value != 0;
                else if ((int)ViewState["AdditionalRotation"] != value)
                {
                    bChanged = true;
                }
                ViewState["AdditionalRotation"] = value;
            }
        }

        /// <summary>
        /// Indicates whether the image annotations be displayed as well.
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
                return ((bool)ViewState["ShowAnnotations"]);
            }

            set
            {
                // The comparison is made against the getter before storing, so on a new control,
                // where the default is true, setting true is not a change.
                bool bChanged = (value!=ShowAnnotations);

                ViewState["ShowAnnotations"] = value;

                if (bChanged)
                {
                    // Visibility is updated first. RepositionAnnotations then returns at once when
                    // annotations are hidden.
                    ResetAnnotationVisibility();
                    RepositionAnnotations();
                }
            }
        }

        /// <summary>
        /// If set, a watermark with this text will be displayed on the image.
        /// </summary>
        [Category("Appearance"), DefaultValue(null)]
        public string WatermarkText
        {
            get
            {
                return ((string)ViewState["WatermarkText"]);
            }

            set
            {
                ViewState["WatermarkText"] = value;
            }
        }

        /// <summary>
        /// The original width of thte page.  Not reduced by scale and not affected by rotation.  Do not use this to specifiy the size of the control.
        /// </summary>
        public int OriginalImageWidth
        {
            get
            {
                // Stays 0 until SetPage records a page. Scale and the size setters test for a
                // value above 0 before dividing by it.
                if (ViewState["OriginalImageWidth"] == null) return 0;
                return ((int)ViewState["OriginalImageWidth"]);
            }
            set
            {
                ViewState["OriginalImageWidth"] = value;
            }
        }

        /// <summary>
        /// The original height of the page.  Not reduced by scale and not affected by rotation.  Do not use this to specifiy the size of the control.
        /// </summary>
        public int OriginalImageHeight
        {
            get
            {
                if (ViewState["OriginalImageHeight"] == null) return 0;
                return ((int)ViewState["OriginalImageHeight"]);
            }
            set
            {
                ViewState["OriginalImageHeight"] = value;
            }
        }

        public int ActualRotationAmount
        {
            get
            {
                // Read-only from outside. It is 0 until SetPage stores the page angle plus
                // AdditionalRotation.
                if (ViewState["ActualRotationAmount"] == null) return 0;
                return ((int)ViewState["ActualRotationAmount"]);
            }
        }

        private void SetActualRotationAmount(int NewValue)
        {
            ViewState["ActualRotationAmount"] = NewValue;
        }

        //number of sticky notes encountered during this iteration
        private int TotalStickies
        {
            get
            {
                // Unboxing a missing entry throws, so callers check ViewState["TotalStickies"] for
                // null before reading this property.
                return (int)ViewState["TotalStickies"];
            }
            set
            {
                ViewState["TotalStickies"] = value;
            }
        }

        //number of attachment notes encountered during this iteration
        private int TotalAttachments
        {
            get
            {
                // As with TotalStickies, callers check the ViewState entry for null before
                // reading.
                return (int)ViewState["TotalAttachments"];
            }
            set
            {
                ViewState["TotalAttachments"] = value;
            }
        }
        #endregion

        private void ResetAnnotationVisibility()
        {
            // The counts exist only after SetPage or after restored view state, so before then the
            // layers keep their default visibility.
            if (ViewState["TotalStickies"] != null)
            {
                StickySpan.Visible = ShowAnnotations;
            }
            if (ViewState["TotalAttachments"] != null)
            {
                AttachmentSpan.Visible = ShowAnnotations;
            }
        }

        private void RepositionAnnotations()
        {
            // While annotations are hidden, their controls are left at their previous scale.
            if (!ShowAnnotations) return;
            if (ViewState["TotalStickies"] != null)
            {
                // The cast relies on the first TotalStickies children of the layer being
                // StickyNote controls, as SetPage and LoadViewState arrange.
                for (int x = 0; x < TotalStickies; x++)
                {
                    StickyNote s = (StickyNote) StickySpan.Controls[x];
                    s.Scale = Scale;
                    s.ShowNote();
                }
            }
            if (ViewState["TotalAttachments"] != null)
            {
                for (int x = 0; x < TotalAttachments; x++)
                {
                    // Attachments are refreshed the same way, by position in their own layer.
                    AttachmentAnnotation attAnn = (AttachmentAnnotation) AttachmentSpan.Controls[x];
                    attAnn.Scale = Scale;
                    attAnn.ShowAttachment();
                }
            }
        }

        public override void SetPage(Obnevio.RepositoryAccess.PageInfo SourcePage, int PageNumber)
        {
            // Base state is updated before the early returns, so the base class sees every page
            // even when this control shows no image.
            base.SetPage(SourcePage, PageNumber);

            try
            {
                // Early returns leave the previous dimensions, rotation and annotation controls in
                // place.
                if (SourcePage == null || PageNumber == 0) return;
                if(!SourcePage.HasImage) return;
                // SourcePage is dereferenced only after the null check above.
                WLPageInfo wlPage = new WLPageInfo{LFPageInfo = SourcePage, ImageHeight = SourcePage.ImageHeight, ImageWidth = SourcePage.ImageWidth};
                // Records this page's values for the client script's page-info JSON.
                BuildPageInfo(wlPage);
                // Creates the annotation layers if needed, so the loop below can reuse or append
                // annotation controls.
                EnsureChildControls();

                // Get the back the scale information
                int entryRotation = SourcePage.ImageRotationAngle;
                // Example: a page stored at 90 degrees with AdditionalRotation 270 gives (90 +
                // 270) % 360 = 0.
                SetActualRotationAmount((entryRotation + AdditionalRotation) % 360);

                // Only the page's own angle decides the swap, not AdditionalRotation. A page at 90
                // degrees stored as 2550 by 3300 is recorded as width 3300 and height 2550; any
                // angle other than 0 or 180 swaps the dimensions.
                if (entryRotation == 0 || entryRotation == 180)
                {
                    OriginalImageWidth = SourcePage.ImageWidth;
                    OriginalImageHeight = SourcePage.ImageHeight;
                }
                else
                {
                    OriginalImageHeight = SourcePage.ImageWidth;
                    OriginalImageWidth = SourcePage.ImageHeight;
                }

                // get base annotations
                TotalStickies = 0;
                // The counts double as 1-based positions while the loop runs, and they are
                // persisted for LoadViewState.
                TotalAttachments = 0;

                // Each sticky note or attachment gets the control at its position in the matching
                // layer. Controls left by a previous page or a view-state rebuild are reused, and
                // a new one is appended only when the layer is short. Other annotation types are
                // skipped.
                ICollection<AnnotationBase> Annotations = m_DocMgr.DocumentInfo.GetAnnotations();
                foreach (AnnotationBase ann in Annotations)
                {
                    if (ann.AnnotationType == AnnotationType.StickyNote)
                    {
                        TotalStickies++;
                        StickyNote s;
                        // Example: the third sticky note with two controls present calls AddNote;
                        // with three present, it reuses Controls[2].
                        if (StickySpan.Controls.Count < TotalStickies)
                        {
                            s = AddNote();
                        }
                        else
                        {
                            s = (StickyNote)StickySpan.Controls[TotalStickies - 1];
                        }
                        // The values are set on the control first; rotation, the unrotated
                        // dimensions and then ShowNote follow, so the note is placed with the
                        // final values.
                        SetNoteValues(s, (NoteAnnotation)ann, TotalStickies);
                        s.Rotation = ActualRotationAmount;
                        s.ImageWidth = OriginalImageWidth;
                        s.ImageHeight = OriginalImageHeight;
                        s.ShowNote();
                        
                    }
                    else if (ann.AnnotationType == AnnotationType.AttachmentAnnotation)
                    {
                        TotalAttachments++;
                        AttachmentAnnotation a;
                        if (AttachmentSpan.Controls.Count < TotalAttachments)
                        {
                            a = AddAttachment();
                        }
                        else
                        {
                            a = (AttachmentAnnotation)AttachmentSpan.Controls[TotalAttachments - 1];
                        }
                        // The attachment control gets the same treatment as a sticky note: values,
                        // rotation, dimensions, then ShowAttachment.
                        SetAttachmentValues(a, (Obnevio.RepositoryAccess.AttachmentAnnotation)ann, TotalAttachments);
                        a.Rotation = ActualRotationAmount;
                        a.ImageWidth = OriginalImageWidth;
                        a.ImageHeight = OriginalImageHeight;
                        a.ShowAttachment();
                    }
                }
                //Remove stale annotation controls
                while (StickySpan.Controls.Count > TotalStickies) StickySpan.Controls.RemoveAt(StickySpan.Controls.Count - 1);
                while (AttachmentSpan.Controls.Count > TotalAttachments) AttachmentSpan.Controls.RemoveAt(AttachmentSpan.Controls.Count - 1);
            }
            catch (ObnevioRepositoryException Err)
            {
                if (Error.IsDisconnected(Err))
                {
                    OnDisconnected(new EventArgs());
                }
                // The message is kept so that OnPreRender shows it in place of the viewer.
                m_ErrorMessage = Err.Message;
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
            }
            catch (Exception Err)
            {
                // Any other failure is reported the same way, without the disconnect check.
                m_ErrorMessage = Err.Message;
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
            }
        }

        private StickyNote AddNote()
        {
            // The call is kept here so the layer exists even when AddNote is reached before
            // CreateChildControls has run.
            EnsureChildControls();
            StickyNote DisplayObject = new StickyNote();
            // Inserting at Count appends, which keeps the child order equal to the annotation
            // order that SetPage and RepositionAnnotations rely on.
            StickySpan.Controls.AddAt(StickySpan.Controls.Count, DisplayObject);
            return DisplayObject;
        }

        private void SetNoteValues(StickyNote DisplayObject, NoteAnnotation DataObject, int Index)
        {
            // The color is passed to the control as the string form of the annotation's color
            // value.
            string sColor = DataObject.Color.ToString();
            DisplayObject.Text = DataObject.Text;
            DisplayObject.XPosition = DataObject.Position.X;
            DisplayObject.YPosition = DataObject.Position.Y;
            DisplayObject.Color = sColor;
            DisplayObject.Scale = Scale;
            // Index is the 1-based count from SetPage, so the first note gets 1.
            DisplayObject.Index = Index;
        }

        private AttachmentAnnotation AddAttachment()
        {
            EnsureChildControls();
            AttachmentAnnotation DisplayObject = new AttachmentAnnotation();
            // Appends in order, as AddNote does for sticky notes.
            AttachmentSpan.Controls.AddAt(AttachmentSpan.Controls.Count, DisplayObject);
            return DisplayObject;
        }

        private void SetAttachmentValues(AttachmentAnnotation DisplayObject, Obnevio.RepositoryAccess.AttachmentAnnotation DataObject, int Index)
        {
            // The attachment shows its file name and has no color; position, scale and index
            // follow the sticky-note pattern.
            DisplayObject.Text = DataObject.FileName;
            DisplayObject.XPosition = DataObject.Position.X;
            DisplayObject.YPosition = DataObject.Position.Y;
            DisplayObject.Scale = Scale;
            DisplayObject.Index = Index;
        }

        /// <summary>
        /// Sets up the contol heirarchy so that LoadViewState properly restores the child controls.
        /// </summary>
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);

            // The layers must exist before annotation controls can be appended to them.
            EnsureChildControls();

            // Both counts are written together by SetPage, so each is required; if either is
            // missing, no controls are rebuilt.
            if (ViewState["TotalStickies"] == null) return;
            if (ViewState["TotalAttachments"] == null) return;

            // Empty controls are appended in the same number and order that SetPage produced, so
            // each child's saved state is restored onto the control at the same position.
            for (int x = 0; x < TotalStickies; x++)
            {
                StickyNote s = AddNote();
            }

            for (int x = 0; x < TotalAttachments; x++)
            {
                AttachmentAnnotation attAnn = AddAttachment();
            }
        }
    }
}
