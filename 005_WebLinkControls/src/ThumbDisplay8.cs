/*
 * Builds the server-side markup for a thumbnail panel of the current document's pages and hands
 * the thumbnails themselves to a client-side script class. CreateChildControls builds the div
 * tree, OnLoad fills in localized text, and OnPreRender registers a script that constructs either
 * ThumbDisplay8 or ThumbDisplay8s, passing it the client IDs of those divs, the document ID, the
 * page count and the connection parameter. When the page count exceeds PagingThreshold, the panel
 * also gets previous/next set links and a jump-to-page box. FirstThumbIndex, held in ViewState,
 * decides whether those links are enabled, and SetPage moves it back when the chosen page comes
 * before it. Thumbnail is a separate control that shows one page as an image or a text excerpt
 * inside a link, and raises Selected when that link is clicked on the server.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using Obnevio.DocumentServices;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// This web control displays thumbnails of the pages of the selected document.  To specify the
    /// document, the thumbnail display control itself should not be altered... instead, use a 
    /// DocumentDefSelector tag and place it within a Document Manager.
    /// </summary>
    [ToolboxData("<{0}:ThumbDisplay runat=server></{0}:ThumbDisplay>")]
    [System.ComponentModel.Designer(typeof(ThumbDisplay8Designer), typeof(System.ComponentModel.Design.IDesigner))]
    public sealed class ThumbDisplay8 : DocumentDisplay
    {
        /// <summary>
        /// LoadStrings is called on this in OnLoad, before any GetString call made in OnLoad and
        /// OnPreRender.
        /// </summary>
        private Internationalizer m_strings;

        #region Controls

        /// <summary>
        /// Built in CreateChildControls. Only JumpPanel, Clearer and ThumbPanel are always created;
        /// every other control here exists only when UsePaging is true and stays null otherwise.
        /// </summary>
        LiteralControl JumpText;
        HtmlInputText TargetPageBox;
        HtmlInputButton GoButton;
        HtmlGenericControl ChangeSetPanel;
        HtmlAnchor PrevButton;
        HtmlAnchor NextButton;
        HtmlGenericControl ThumbPanel;
        HtmlGenericControl Clearer;
        HtmlGenericControl JumpPanel;

        #endregion

        private const int ThumbMinPageSize = 4;

        #region CONSTRUCTORS
        /// <summary>
        /// The threshold default of 200 matches the DefaultValue attribute on PagingThreshold.
        /// </summary>
        public ThumbDisplay8()
        {
            m_strings = new Internationalizer();
            PagingThreshold = 200;
            RegisterJavascriptInclude = true;
        }
        #endregion

        #region PROPERTIES
        
        /// <summary>
        /// Paging is used only when the page count is strictly greater than this value. With the
        /// default of 200, a 200-page document shows no set links, while a 201-page document does.
        /// </summary>
        [System.ComponentModel.DefaultValue(200)]
        public int PagingThreshold { get; set; }

        /// <summary>
        /// Recomputed on every read. The paging controls are created only if this was true during
        /// CreateChildControls, and the later paging branches assume it still gives the same
        /// answer.
        /// </summary>
        private bool UsePaging
        {
            get 
            {
                if (m_DocMgr.DocumentInfo == null)
                {
                    return false;
                }
                return m_DocMgr.DocumentInfo.PageCount > PagingThreshold;
            }
        }

        public bool RegisterJavascriptInclude { get; set; }
        #endregion
        #region EVENT HANDLERS

        /// <summary>
        /// Calls the base method first, then appends to DisplayDiv in this order: JumpPanel,
        /// ChangeSetPanel (paging only), Clearer, ThumbPanel.
        /// </summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // Set up the left "page jump" panel
            JumpPanel = new HtmlGenericControl("div");
            JumpPanel.Attributes["class"] = "ThumbDisplayJumpPanel";
            // The href javascript:void(0) keeps a click from navigating. The client script finds
            // these anchors by the ClientIDs passed in GetJSConstructorArgs.
            if(UsePaging)
            {
                PrevButton = new HtmlAnchor();
                PrevButton.Attributes["class"] = "ThumbDisplayPrevLink";
                PrevButton.Attributes["href"] = "javascript:void(0);";
                
                NextButton = new HtmlAnchor();
                NextButton.Attributes["class"] = "ThumbDisplayNextLink";
                NextButton.Attributes["href"] = "javascript:void(0);";

                ChangeSetPanel = new HtmlGenericControl("div");
                ChangeSetPanel.Controls.Add(PrevButton);
                ChangeSetPanel.Controls.Add(NextButton);
            }
            

            Clearer = new HtmlGenericControl("div");
            Clearer.Attributes["class"] = "clearer";
            ThumbPanel = new HtmlGenericControl("div");
            // With paging, the class becomes "ThumbDisplayThumbPanel ThumbWithJumpPanel".
            ThumbPanel.Attributes["class"] = "ThumbDisplayThumbPanel" + (UsePaging ? " ThumbWithJumpPanel" : "");

            DisplayDiv.Controls.Add(JumpPanel);
            if (UsePaging)
            {
                DisplayDiv.Controls.Add(ChangeSetPanel);
            }
            DisplayDiv.Controls.Add(Clearer);
            DisplayDiv.Controls.Add(ThumbPanel);
            
            // JumpLabel is always created but is added to JumpPanel only when paging is used.
            // Without paging, JumpPanel renders empty.
            HtmlGenericControl JumpLabel = new HtmlGenericControl("div");
            JumpLabel.Attributes["class"] = "ThumbDisplayJumpLabel";
            if(UsePaging)
            {
                JumpText = new LiteralControl();

                TargetPageBox = new HtmlInputText();
                TargetPageBox.Attributes["class"] = "ThumbDisplayTargetBox";
                TargetPageBox.Style.Add(HtmlTextWriterStyle.Width, "30px");
                GoButton = new HtmlInputButton();
                GoButton.Attributes["class"] = "ThumbDisplayGoButton";

                JumpPanel.Controls.Add(JumpLabel);
                JumpLabel.Controls.Add(JumpText);
                JumpLabel.Controls.Add(TargetPageBox);
                JumpLabel.Controls.Add(GoButton);
            }
        }

        /// <summary>
        /// EnsureChildControls must run before the texts are assigned. The texts are set only when
        /// paging is used, because otherwise these controls are null.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            m_strings.LoadStrings();
            EnsureChildControls();
            if (UsePaging)
            {
                JumpText.Text = m_strings.GetString("STR_JUMP_TO_THUMBNAIL");
                GoButton.Value = m_strings.GetString("STR_GO");
                PrevButton.InnerText = m_strings.GetString("STR_PREVIOUS_SET");
                NextButton.InnerText = m_strings.GetString("STR_NEXT_SET");
            }
        }

        /// <summary>
        /// Any exception thrown here is caught, shown to the user as a script alert and logged, so
        /// it never escapes page rendering.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            try
            {
                base.OnPreRender(e);
                // Crawlers get the bare markup, with no script registered and no link state set.
                if (this.Page.Request.Browser.Crawler)
                {
                    return;
                }

                // A document with no pages gets no thumbnail markup at all.
                if (m_DocMgr.DocumentInfo.PageCount == 0)
                {
                    HtmlGenericControl NoThumbs = new HtmlGenericControl("div");
                    NoThumbs.Attributes["class"] = "LeftPanelMessage";
                    NoThumbs.Controls.Add(new LiteralControl(m_strings.GetString("STR_DOCUMENT_NO_PAGES")));
                    // Removes every child of this control, so the message is the only thing
                    // rendered.
                    Controls.Clear();
                    Controls.Add(NoThumbs);
                    return;
                }

                // Paging normally means more pages than PagingThreshold. This branch matters only
                // for a threshold of 0 or less, for example a 1-page document with a threshold of
                // 0, where the jump box and set links are hidden.
                if (UsePaging && m_DocMgr.DocumentInfo.PageCount <= 1)
                {
                    JumpPanel.Style[HtmlTextWriterStyle.Display] = "none";
                    PrevButton.Style[HtmlTextWriterStyle.Display] = "none";
                    NextButton.Style[HtmlTextWriterStyle.Display] = "none";
                }
                // ClientScriptManager keeps only the first block for a given type and key. If the
                // page holds two of these controls, only the first one's setup script is emitted.
                this.Page.ClientScript.RegisterClientScriptBlock(typeof(ThumbDisplay8), "ThumbDisplay8Setup", Javascript, true);
                // The client class it constructs, from the site's path that DocView9 names as well.
                this.Page.ClientScript.RegisterClientScriptInclude("ThumbDisplay8", this.Page.ResolveUrl(UsePaging ? "~/javascript/resources/ThumbDisplay8.res.js" : "~/javascript/resources/ThumbDisplay8s.res.js"));
                // The script include above loads the ThumbDisplay8 class when paging and
                // ThumbDisplay8s otherwise, which matches the constructor that Javascript calls.
                if (UsePaging)
                {
                    int OldPageNumber = PageNumber;
                    // An index of 1 means the first set is already shown, so Prev is disabled and
                    // its onclick returns false.
                    if (FirstThumbIndex <= 1)
                    {
                        PrevButton.Disabled = true;
                        PrevButton.Attributes["class"] = "ThumbDisplayPrevLink ThumbDisplayLinkInactive";
                        PrevButton.Attributes["onclick"] = "return false;";
                    }
                    else
                    {
                        PrevButton.Disabled = false;
                        PrevButton.Attributes["class"] = "ThumbDisplayPrevLink ThumbDisplayLinkActive8";
                        PrevButton.Attributes.Remove("onclick");
                    }

                    // Next is disabled when four more pages would pass the end. With 201 pages, an
                    // index of 198 gives 202 > 201 and disables it, while 197 gives 201 and leaves
                    // it enabled.
                    if (FirstThumbIndex + 4 > m_DocMgr.DocumentInfo.PageCount)
                    {
                        NextButton.Disabled = true;
                        NextButton.Attributes["class"] = "ThumbDisplayNextLink ThumbDisplayLinkActive8";
                        NextButton.Attributes["onclick"] = "return false;";
                    }
                    else
                    {
                        NextButton.Disabled = false;
                        NextButton.Attributes["class"] = "ThumbDisplayNextLink ThumbDisplayLinkActive8";
                        NextButton.Attributes.Remove("onclick");
                    }
                }
            }
            catch (ObnevioRepositoryException lfRepoEx)
            {
                // A disconnected repository raises OnDisconnected before the alert is added.
                if (LFError.IsDisconnected(lfRepoEx))
                {
                    OnDisconnected(new EventArgs());
                }
                // JSEscape is applied because the message is embedded inside a single-quoted
                // JavaScript string.
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + lfRepoEx.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(lfRepoEx, WLLogLevel.ERROR);
            }
            catch (Exception ee)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + ee.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(ee, WLLogLevel.ERROR);
            }
        }
        /// <summary>
        /// Returns comma-separated JSON literals in a fixed order that must match the client
        /// constructor's parameters: display div, then (paging only) target box, Go button, Prev
        /// and Next, then thumb panel, document ID, page count and connection parameter. That gives
        /// 5 arguments without paging and 9 with it.
        /// </summary>
        private string GetJSConstructorArgs()
        {
            // Serializing each value turns it into a quoted, escaped JavaScript literal. Strings
            // such as client IDs come out quoted, and the page count comes out as a bare number.
            System.Web.Script.Serialization.JavaScriptSerializer json = new System.Web.Script.Serialization.JavaScriptSerializer();
            List<string> jsonConstructorArgs = new List<string>();
            
            // Args for the thumb control
            string controlsDivId = json.Serialize(DisplayDiv.ClientID);
            jsonConstructorArgs.Add(controlsDivId);

            if (UsePaging)
            {
                // Args for the page jumper
                string txtPageBoxId = json.Serialize(TargetPageBox.ClientID);
                jsonConstructorArgs.Add(txtPageBoxId);
                string btnGoOKId = json.Serialize(GoButton.ClientID);
                jsonConstructorArgs.Add(btnGoOKId);

                // Args for the changeset panel
                string btnPrevChangesetId = json.Serialize(PrevButton.ClientID);
                jsonConstructorArgs.Add(btnPrevChangesetId);
                string btnNextChangesetId = json.Serialize(NextButton.ClientID);
                jsonConstructorArgs.Add(btnNextChangesetId);
            }

            //Args for the image region
            string thumbsDivId = json.Serialize(ThumbPanel.ClientID);
            jsonConstructorArgs.Add(thumbsDivId);

            //Args for page info
            string pageId = json.Serialize(m_DocMgr.DocumentInfo.Id);
            jsonConstructorArgs.Add(pageId);

            string pageCount = json.Serialize(m_DocMgr.DocumentInfo.PageCount);
            jsonConstructorArgs.Add(pageCount);

            //Db/Repo param
            string dbOrRepoParam = json.Serialize(m_Connection.DbOrRepoParam);
            jsonConstructorArgs.Add(dbOrRepoParam);

            string constructorArgs = String.Join(",", jsonConstructorArgs.ToArray());
            return constructorArgs;
        }

        /// <summary>
        /// A single argument, the current page number written as a bare numeric literal, or 0 when
        /// no page is set.
        /// </summary>
        private string GetJSInitializeArgs()
        {
            List<string> jsonInitializeArgs = new List<string>();

            //Page number arg
            string pageNum = m_Page == null ? "0" : m_Page.PageNumber.ToString();
            jsonInitializeArgs.Add(pageNum);

            string initializeArgs = String.Join(",", jsonInitializeArgs.ToArray());
            return initializeArgs;
        }

        /// <summary>
        /// Produces a JSON object with three string keys, which the script passes to
        /// setLocalizedStrings.
        /// </summary>
        private string GetJSLocalizedStrings()
        {
            System.Web.Script.Serialization.JavaScriptSerializer json = new System.Web.Script.Serialization.JavaScriptSerializer();
            System.Collections.Generic.Dictionary<string, object> jsonifier = new System.Collections.Generic.Dictionary<string, object>();
            jsonifier.Add("STR_ERR_LOADING_THUMBNAIL", m_strings.GetString("STR_ERR_LOADING_THUMBNAIL"));
            jsonifier.Add("STR_LOADING", m_strings.GetString("STR_LOADING"));
            jsonifier.Add("STR_CONTEXT_PREFIX_1", m_strings.GetString("STR_CONTEXT_PREFIX_1"));
            return json.Serialize(jsonifier);
        }

        /// <summary>
        /// Both variants run on jQuery's document ready and assign the global TheThumbDisplay8.
        /// Only the paging variant checks that initialize exists before using it. The t values l
        /// and e match ThumbnailImageDefsRequestHandler, which treats t of "L" (case-insensitive)
        /// as the loading image and anything else as the error image. DbOrRepoParam is appended to
        /// the URLs as is.
        /// </summary>
        private string Javascript
        {
            get
            {
                if (UsePaging)
                {
                    return @"
// Run the image display init function
$(document).ready( function() {
    var thumbDisplay8 = new ThumbDisplay8(" + GetJSConstructorArgs() + @");
    if(thumbDisplay8.initialize) {
        TheThumbDisplay8 = thumbDisplay8; // Create reference in top level scope for debug purposes only
        TheThumbDisplay8.dummyThumbUrl = 'ThumbnailImageDefsData.aspx?t=l&" + m_Connection.DbOrRepoParam + @"';
        TheThumbDisplay8.errorThumbUrl = 'ThumbnailImageDefsData.aspx?t=e&" + m_Connection.DbOrRepoParam + @"';
        TheThumbDisplay8.setLocalizedStrings(" + GetJSLocalizedStrings() + @");
        TheThumbDisplay8.initialize(" + GetJSInitializeArgs() + @");
    }
});
";
                }
                else
                {
                    return @"
// Run the image display init function
$(document).ready( function() {
    var thumbDisplay8 = new ThumbDisplay8s(" + GetJSConstructorArgs() + @");
    TheThumbDisplay8 = thumbDisplay8; // Create reference in top level scope for debug purposes only
    TheThumbDisplay8.dummyThumbUrl = 'ThumbnailImageDefsData.aspx?t=l&" + m_Connection.DbOrRepoParam + @"';
    TheThumbDisplay8.errorThumbUrl = 'ThumbnailImageDefsData.aspx?t=e&" + m_Connection.DbOrRepoParam + @"';
    TheThumbDisplay8.setLocalizedStrings(" + GetJSLocalizedStrings() + @");
    TheThumbDisplay8.initialize(" + GetJSInitializeArgs() + @");
});
";
                }
            }
        }

        #endregion

        #region PUBLIC METHODS
        /// <summary>
        /// A 1-based index of the first thumbnail in the current set, kept in ViewState so it
        /// survives postbacks. It reads as 1 until it is set.
        /// </summary>
        private int FirstThumbIndex
        {
            get
            {
                if (ViewState["FirstThumbIndex"] == null)
                {
                    return 1;
                }
                return (int)ViewState["FirstThumbIndex"];
            }
            set
            {
                ViewState["FirstThumbIndex"] = value;
            }
        }

        #region OVERRIDE METHODS
        /// <summary>
        /// we need to override this method because our display will automatically wants to update the thumbnails every
        /// time the page number is changed.
        /// </summary>
        /// <param name="SourcePage"></param>
        /// <param name="PageNumber"></param>
        public override void SetPage(Obnevio.RepositoryAccess.PageInfo SourcePage, int PageNumber)
        {
            // Does nothing further for a null page or page 0. Otherwise, if the page comes before
            // the current set, the set start moves to that page, clamped to between 1 and
            // PageCount. For example, a start of 10 and page 3 gives 3, while page 15 leaves the
            // start at 10.
            base.SetPage(SourcePage, PageNumber);
            try
            {
                EnsureChildControls();
                if (SourcePage == null || PageNumber == 0)
                {
                    return;
                }
                if (PageNumber < FirstThumbIndex)
                {
                    FirstThumbIndex = Math.Min(Math.Max(PageNumber, 1), m_DocMgr.DocumentInfo.PageCount);
                }
            }
            catch (ObnevioRepositoryException lfRepoEx)
            {
                if (LFError.IsDisconnected(lfRepoEx))
                {
                    OnDisconnected(new EventArgs());
                }
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + lfRepoEx.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(lfRepoEx, WLLogLevel.ERROR);
            }
            catch (Exception ee)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + ee.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(ee, WLLogLevel.ERROR);
            }
        }
        #endregion
        #endregion
    }

    /// <summary>
    /// keeps track of a thumbnail, and the control that displays that thumbnail
    /// </summary>
    class Thumbnail : WebControl, INamingContainer
    {
        #region VARIABLES
        protected int m_Index;
        protected HtmlAnchor ThumbLink;
        protected HtmlImage ThumbImage;
        protected HtmlGenericControl ThumbDisplayDiv;
        protected HtmlGenericControl ThumbTextDiv;
        protected HtmlGenericControl PageNumberText;
        private Internationalizer m_strings;
        /// <summary>
        /// Set by ShowImage. selectedImage relies on it to pick between ThumbTextDiv and
        /// ThumbImage, so ShowImage must have run first.
        /// </summary>
        public bool isText = false;
        private string ThumbnailText;
        private string m_dbOrRepoParam;


        #endregion

        private const int IMAGE_PANEL_WIDTH = 135;

        /// <summary>
        /// Text excerpts are cut to this many characters before "..." is appended.
        /// </summary>
        private int ThumbnailLength = 150;
        #region CONSTRUCTORS
        internal Thumbnail(int Index)
        {
            m_Index = Index;
            m_strings = new Internationalizer();
        }
        #endregion

        #region EVENT HANDLERS
        /// <summary>
        /// The page number text is restored from ViewState, so it still shows after a postback. The
        /// connection parameter is read from the current request's session while the controls are
        /// being created.
        /// </summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            ThumbLink = new HtmlAnchor();
            // A server-side click on the link raises Selected through OnSelected.
            ThumbLink.ServerClick += new EventHandler(ThumbLink_ServerClick);
            ThumbDisplayDiv = new HtmlGenericControl("div");
            ThumbDisplayDiv.Attributes["class"] = "ThumbDisplayDiv";
            ThumbDisplayDiv.Controls.Add(ThumbLink);

            PageNumberText = new HtmlGenericControl("div");
            PageNumberText.Attributes["class"] = "ThumbDisplayPageNumber";
            ThumbDisplayDiv.Controls.Add(PageNumberText);
            if (ViewState["PageNumber"] != null)
            {
                PageNumberText.InnerText = ViewState["PageNumber"].ToString();
            }
            this.Controls.Add(ThumbDisplayDiv);
            WLConnection connection = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
            m_dbOrRepoParam = connection.DbOrRepoParam;

        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            m_strings.LoadStrings();
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
        }
        #endregion

        #region PUBLIC METHODS
        /// <summary>
        /// Stored in ViewState and reads as 0 until set. The setter calls EnsureChildControls so
        /// that PageNumberText exists before its text is written.
        /// </summary>
        internal int PageNumber
        {
            get
            {
                if (ViewState["PageNumber"] != null)
                {
                    return (int)ViewState["PageNumber"];
                }
                return 0;
            }
            set
            {
                EnsureChildControls();
                ViewState["PageNumber"] = value;
                PageNumberText.InnerText = value.ToString();
            }
        }

        /// <summary>
        /// Shows the link and number only when the cache has pages and at least PageNumber of them.
        /// Otherwise both are hidden. Any exception becomes a script alert and is not logged here.
        /// </summary>
        internal void ShowImage(DocumentPageCache SrcPages)
        {
            EnsureChildControls();
            try
            {
                if (SrcPages.GetPageCount() > 0 && SrcPages.GetPageCount() >= PageNumber)
                {
                    ThumbLink.Controls.Clear();
                    PageInfo curPage = SrcPages.GetPage(PageNumber).LFPageInfo;
                    bool isTextPage = false;

                    // A page is treated as text only when it lacks image data but has text data. A
                    // page with neither still goes to the image branch.
                    if (!curPage.HasImage || curPage.ImageDataSize == 0)
                    {
                        if (curPage.HasText && curPage.TextDataSize > 0)
                        {
                            isTextPage = true;
                        }
                    }



                    if (isTextPage)
                    {
                        isText = true;
                        string textPageContents;
                        using (StreamReader textDataReader = curPage.ReadTextPagePart())
                        {
                            textPageContents = textDataReader.ReadToEnd();
                        }
                        // For example, 400 characters become the first 150 followed by "...",
                        // while exactly 150 characters are kept whole.
                        if (textPageContents.Length > ThumbnailLength)
                        {
                            ThumbnailText = textPageContents.Substring(0, ThumbnailLength) + "...";
                        }
                        else
                        {
                            ThumbnailText = textPageContents;
                        }
                        ThumbTextDiv = new HtmlGenericControl("div");
                        ThumbTextDiv.Attributes["class"] = "ThumbDisplayText";
                        // InnerText HTML-encodes the excerpt.
                        ThumbTextDiv.InnerText = ThumbnailText;
                        ThumbLink.Controls.Add(ThumbTextDiv);
                    }
                    else
                    {
                        isText = false;
                        ThumbImage = new HtmlImage();
                        ThumbImage.Attributes["class"] = "ThumbDisplayImage";
                        ThumbImage.Alt = String.Format(m_strings.GetString("STR_PAGE_NUMBER_LABEL"), PageNumber);
                        // For example, page 7 gives the session key "WLThumb7".
                        string sessionKey = "WLThumb" + PageNumber.ToString();
                        // The shared ImageDisplay.UniqueNumber counter is incremented on every
                        // call, so each rendered URL is different even for the same page.
                        ThumbImage.Src = "~/ImageDisplay.aspx?thumb=yes&unique=" + (ImageDisplay.UniqueNumber++)
                            + "&sessionkey=" + sessionKey + "&page=" + PageNumber.ToString() + "&" + m_dbOrRepoParam;

                        ThumbLink.Controls.Add(ThumbImage);

                        // Records the image URL in an array on the top window, indexed by page
                        // number, and creates that array the first time it is needed.
                        Controls.Add(new LiteralControl(@"
                            <script language=javascript>
                            if (!top.ThumbSources)
                                top.ThumbSources = [];
                            top.ThumbSources[" + PageNumber.ToString() + "] = '" + ThumbImage.Src + @"';
                            </script>"));
                    }

                    ThumbLink.Visible = true;
                    PageNumberText.Visible = true;
                }
                else
                {
                    ThumbLink.Visible = false;
                    PageNumberText.Visible = false;
                }
            }
            catch (Exception exception)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('"+ exception.Message.JSEscape() + "');</script>"));
            }
        }
        #endregion

        #region PUBLIC PROPERTIES
        #endregion

        #region EVENTS
        /// <summary>
        /// Raised when ThumbLink is clicked on the server.
        /// </summary>
        internal event EventHandler Selected;

        protected virtual void OnSelected(EventArgs e)
        {
            if (Selected != null)
            {
                Selected(this, e);
            }
        }

        void ThumbLink_ServerClick(object sender, EventArgs e)
        {
            OnSelected(new EventArgs());
        }

        #endregion

        /// <summary>
        /// Swaps the CSS class of whichever control ShowImage created, text div or image, between
        /// its selected and normal style.
        /// </summary>
        public void selectedImage(bool selected)
        {
            if (selected)
            {
                if (isText)
                {
                    ThumbTextDiv.Attributes["class"] = "ThumbDisplaySelectedText";
                }
                else
                {
                    ThumbImage.Attributes["class"] = "ThumbDisplaySelectedImage";
                }
            }
            else
            {
                if (isText)
                {
                    ThumbTextDiv.Attributes["class"] = "ThumbDisplayText";
                }
                else
                {
                    ThumbImage.Attributes["class"] = "ThumbDisplayImage";
                }
            }
        }
    }
}
