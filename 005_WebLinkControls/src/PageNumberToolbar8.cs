/*
 * Renders a page-number toolbar for a repository document and keeps a set of display controls on
 * the same page in step with the current page. Document ID, page number and the IDs of the display
 * controls live in view state, and a document manager bound to view state and session holds the
 * open document and its page cache. The public Initialize stores these values, and later requests
 * rebuild the state in LoadViewState and OnLoad; setting PageNumber moves every display control to
 * that page. On the client, an emitted script class handles Prev, Next and Go, and announces each
 * move as a "PageChange" publication. Repository disconnects are raised as the Disconnected event,
 * whether they occur here or in a display control.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using WLConfigUtility;
using System.Web.UI.HtmlControls;
using WebLinkCommon;
using WebLinkCommon.Provider;
using Obnevio.RepositoryAccess;
using Util;


//Suppress "completeness" warnings - actually use them all
#pragma warning disable 168

namespace WebLinkControls
{
    /// <summary>
    /// Web control for document paging; as a naming container its child controls get client IDs
    /// prefixed with this control's ID, and those IDs are what the client script receives.
    /// </summary>
    [ToolboxData("<{0}:PageNumberToolbar8 runat=server></{0}:PageNumberToolbar8>")]
    [System.ComponentModel.Designer(typeof(WebLinkControls.PageNumberToolbarDesigner), typeof(System.ComponentModel.Design.IDesigner))]
    public sealed class PageNumberToolbar8 : WebControl, INamingContainer
    {
        /// <summary>
        /// Repository connection supplied by the host page, which it hands on to each display
        /// control; while it is null, OpenDocument cannot load the document and instead flags a
        /// retry.
        /// </summary>
        public WLConnection Connection;

        /// <summary>
        /// Localized strings; OnLoad calls LoadStrings before any GetString call in that method.
        /// </summary>
        private Internationalizer m_strings;
        /// <summary>
        /// Sets defaults only; the document, page and display controls are set later through
        /// Initialize or restored from view state.
        /// </summary>
        public PageNumberToolbar8()
        {
            m_strings = new Internationalizer();
            m_ReInitialize = false;
            m_DocMgr = new DocumentMgr();
            m_DocumentExpiration = 5;
            this.JumpToTopOnClick = false;
        }

        public bool JumpToTopOnClick
        {
            get;
            set;
        }

        // Child Controls
        private HtmlInputText PageNumberInput;
        /// <summary>
        /// Shows the document's total page count after the "/ " caption.
        /// </summary>
        private HtmlGenericControl PageCountText;
        private HtmlGenericControl PageNumCaption2;
        
        /// <summary>
        /// The previous-page anchor wraps PrevPageImage, while PrevPageButton is a server button
        /// that is never shown; the Next controls follow the same pattern.
        /// </summary>
        private HtmlAnchor PrevPageTBLink;
        private HtmlImage PrevPageImage;
        private Button PrevPageButton;

        private HtmlAnchor NextPageTBLink;
        private Button NextPageButton;
        private HtmlImage NextPageImage;
        private HtmlInputButton GoButton;

        /// <summary>
        /// Holds the open DocumentInfo and its page cache; OnInit binds it to this control's view
        /// state and the session.
        /// </summary>
        internal DocumentMgr m_DocMgr;
        /// <summary>
        /// Cached info for the current page; the PageNumber setter fills it, SourcePage fills it on
        /// demand, and it stays null when there are no pages or the page number is 0.
        /// </summary>
        internal PageInfo m_Page;
        /// <summary>
        /// Set when OpenDocument runs without a Connection, so OnLoad repeats initialization; it is
        /// a plain field, so it lasts only for the current request.
        /// </summary>
        private bool m_ReInitialize;
        private int m_DocumentExpiration;

        /// <summary>
        /// The disabled class keeps the base class and adds PageToolbarLinkDisabled, the same class
        /// the client script adds and removes.
        /// </summary>
        private const string EnabledClass = "PageToolbarLink";
        private const string DisabledClass = "PageToolbarLink PageToolbarLinkDisabled";

        // Required control contruction function - generates required child controls
        protected override void CreateChildControls()
        {
            // Builds the toolbar from the start on every request; the PageNumber setter and OnLoad
            // call EnsureChildControls before they touch these fields.
            base.CreateChildControls();

            // Create the child controls
            PrevPageTBLink = new HtmlAnchor();
            PrevPageImage = new HtmlImage();
            PrevPageButton = new Button();

            NextPageTBLink = new HtmlAnchor();
            NextPageImage = new HtmlImage();
            NextPageButton = new Button();

            PrevPageTBLink.Attributes["class"] = EnabledClass;
            // These fixed IDs go on the anchors rather than the hidden buttons, so the link client
            // IDs passed to the script end in PrevPageButton and NextPageButton.
            PrevPageTBLink.ID = "PrevPageButton";
            PrevPageButton.Style["display"] = "none";
            NextPageTBLink.Attributes["class"] = EnabledClass;
            NextPageTBLink.ID = "NextPageButton";
            NextPageButton.Style["display"] = "none";

            PageNumberInput = new HtmlInputText();
            // Wide enough for three characters of page number.
            PageNumberInput.Size = 3;
            PageNumberInput.Attributes["class"] = "PageNumberToolbarInput";

            PageCountText = new HtmlGenericControl("span");
            PageCountText.Attributes["class"] = "PageNumberToolbarCount";

            PageNumCaption2 = new HtmlGenericControl("span");
            PageNumCaption2.Attributes["class"] = "PageNumberToolbarCaption2";

            GoButton = new HtmlInputButton();
            GoButton.Attributes["class"] = "btn PageNumberToolbarGoButton";

            GoButton.Attributes["style"] = "position:relative;left:3px";
            
            // Add child controls
            this.Controls.Add(PrevPageButton);
            // The order of adding sets the rendered order: Prev, space, Next, space, the page
            // input, "/ ", the page count, then Go.
            this.Controls.Add(PrevPageTBLink);
            this.Controls.Add(new LiteralControl(" "));
            this.Controls.Add(NextPageButton);
            this.Controls.Add(NextPageTBLink);
            this.Controls.Add(new LiteralControl(" "));

            this.Controls.Add(PageNumberInput);
            this.Controls.Add(PageNumCaption2);
            this.Controls.Add(PageCountText);
            this.Controls.Add(GoButton);

            // Each image is its anchor's only child; the client script reads and swaps the
            // anchor's childNodes[0].src to switch between the normal and "_d" images.
            PrevPageTBLink.Controls.Add(PrevPageImage);
            NextPageTBLink.Controls.Add(NextPageImage);
        }

        // Use the viewstate to store the display info and restore the display on postback
        protected override void LoadViewState(object savedState)
        {
            // Runs only on postback, after view state is restored, so OpenDocument can read
            // DocumentID; the Disconnected handlers are attached again because event subscriptions
            // do not survive between requests.
            base.LoadViewState(savedState);

            // Restore the state
            OpenDocument();
	        foreach (string ControlID in ControlsToCommand)
	        {
		        IDocumentDisplay ctrl = (IDocumentDisplay) Page.FindControl(ControlID);
		        if (ctrl != null)
		        {
		            ctrl.Disconnected += NextControl_Disconnected;
		        }
	        }
        }

        protected override void OnInit(EventArgs e)
        {
            // OnInit runs before LoadViewState, so the document manager is ready by the time
            // OpenDocument uses it on postback.
            base.OnInit(e);

            // Initialize the document manager
            m_DocMgr.Initialize(this.ViewState, Page.Session);
        }

        protected override void OnPreRender(EventArgs e)
        {
            // Call base method
            base.OnPreRender(e);

            // Register our JavaScript class
            Page.ClientScript.RegisterClientScriptBlock(typeof(PageNumberToolbar8), "Pager8", PagerClassSource, true);
            // The class script is keyed once per page, while the setup script is keyed by ClientID
            // so that each toolbar instance emits its own setup.
            Page.ClientScript.RegisterClientScriptBlock(typeof(PageNumberToolbar8), "Pager8Setup" + this.ClientID, JavascriptSetup, true);
            
            // Edge cases
            if (m_DocMgr.DocumentInfo.PageCount == 0)
            {
                // Don't show anything
                Controls.Clear();
            }
            // With exactly one page, the toolbar becomes a single localized string; with none,
            // nothing renders, although the scripts are still registered and the client
            // constructor returns early for both counts.
            if (m_DocMgr.DocumentInfo.PageCount == 1)
            {
                Controls.Clear();
                Controls.Add(new LiteralControl(m_strings.GetString("STR_PAGE_1_1")));
            }
        }

        // Load method - arrange child controls
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Strings must be loaded before any of the GetString calls below.
            m_strings.LoadStrings();
            // Make sure our controls are created
            EnsureChildControls();

            // Captions and images are set only on the first request; on postbacks the values kept
            // in view state are used.
            if (!this.Page.IsPostBack)
            {
                PrevPageImage.Src = this.Page.ResolveUrl(@"~\images\new_sprite\tb_prev.gif");
                PrevPageImage.Alt = m_strings.GetString("STR_PREVIOUS_PAGE");
                NextPageImage.Src = this.Page.ResolveUrl(@"~\images\new_sprite\tb_next.gif");
                NextPageImage.Alt = m_strings.GetString("STR_NEXT_PAGE");

                PrevPageTBLink.Title = m_strings.GetString("STR_PREVIOUS_PAGE");
                NextPageTBLink.Title = m_strings.GetString("STR_NEXT_PAGE");

                // Sits between the input and the count, so page 3 of 12 reads as "3 / 12".
                PageNumCaption2.InnerText = "/ ";
                GoButton.Value = m_strings.GetString("STR_GO");
            }

            try
            {	
                // If we got disconnected on the last access, reinitialize
                if (m_ReInitialize)
                {
                    // Reapplies the stored page number now that a connection may exist, which
                    // reloads the document and pushes it to the display controls.
                    Initialize(this.PageNumber);
                }

                // Send the document / page to the display controls
                UpdateControlsDocument();
            }
            // Handle disconnect.
            catch (ObnevioRepositoryException LER)
            {
                // A disconnect is forwarded to subscribers, and the error is still shown in a
                // browser alert and logged.
                if (LFError.IsDisconnected(LER))
                {
                    // Forward disconnect event
                    OnDisconnected(new EventArgs());
                }
                Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + LER.Message.JSEscape() + "\");</script>"));
                Logger.WriteLogEntry(LER, WLLogLevel.Error);
                // Leaves the toolbar as it stands after the failed load.
                return; // Abort page number control construction
            }
            catch
            {
            }
        }

        // -------------------------
        // Public member functions

        // Accessor functions, to avoid casting code
        public int DocumentID
        {
            get
            {
                // Unboxes the stored ID, so it needs the public Initialize to have run on an
                // earlier or current request.
                return (int) ViewState["DocumentID"];
            }
        }

        public string BaseUrl
        {
            get
            {
                // Used as a composite format string: {0} receives DocumentID and {1} receives the
                // target page number.
                return (string)ViewState["BaseUrl"];
            }

            set
            {
                ViewState["BaseUrl"] = value;
            }
        }

        /// <summary>
        /// Default of 5, matching the value set in the constructor.
        /// </summary>
        [System.ComponentModel.DefaultValue(5)]
        public int DocumentExpiration
        {
            get
            {
                return this.m_DocumentExpiration;
            }
            set
            {
                this.m_DocumentExpiration = value;
            }
        }

        // Do the initialize work.  This will instruct all instances of the control.
        public void Initialize(int DocumentIDToOpen, int PageNumberToOpen, string[] ControlIDsToCommand, string _baseUrl)
        {
            // Save the document to persistence
            this.ViewState["DocumentID"] = DocumentIDToOpen;
            // DocumentID must be stored before the private Initialize runs, because OpenDocument
            // compares against it; the control IDs go into view state so postbacks can find the
            // display controls again.
            this.ViewState["ControlsToCommand"] = ControlIDsToCommand;
            this.BaseUrl = _baseUrl;

            // Chain to the common code to complete initialize tasks
            Initialize(PageNumberToOpen);
        }

        /// <summary>
        /// Opens the document, hands it to the display controls, then sets PageNumber, which
        /// updates links and pushes the page; it is called from the public Initialize and from
        /// OnLoad after a missed connection.
        /// </summary>
        private void Initialize(int PageNumberToOpen)
        {
            try
            {
                // Open the document
                OpenDocument();

                // Send the document to the display controls
                UpdateControlsDocument();

                // Adjust page number if there are no pages
                if (m_DocMgr.DocumentInfo.PageCount == 0 && PageNumberToOpen == 1)
                {
                    // An empty document asked for page 1 gets page 0 instead; PageNumber then
                    // clears m_Page, and both links disable, since 0 <= 1 and 0 equals a PageCount
                    // of 0.
                    PageNumberToOpen = 0;
                }

                // Set our page number
                PageNumber = PageNumberToOpen;
            }
            // Handle disconnect.
            catch (ObnevioRepositoryException LER)
            {
                if (LFError.IsDisconnected(LER))
                {
                    // Forward disconnect event
                    OnDisconnected(new EventArgs());
                }
                Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + LER.Message.JSEscape() + "\");</script>"));
                Logger.WriteLogEntry(LER, WLLogLevel.Error);
                return; // Abort page number control construction
            }
            catch
            {
            }
        }

        /// <summary>
        /// The document currently held by the document manager, null if none has been loaded.
        /// </summary>
        public DocumentInfo SourceDocument
        {
            get
            {
                return m_DocMgr.DocumentInfo;
            }
        }

        public PageInfo SourcePage
        {
            get
            {
                // Loads the page info only when a document is loaded and the page number is
                // positive; otherwise it returns whatever is cached, possibly null.
                if (m_Page == null && m_DocMgr.DocumentInfo != null && PageNumber > 0)
                {
                    m_Page = m_DocMgr.DocumentInfo.GetPageInfo(PageNumber); 
                }
                return m_Page;
            }
        }

        public WebLinkCommon.DocumentPageCache SourcePages
        {
            get
            {
                return m_DocMgr.DocumentPages;
            }
        }

        /// <summary>
        /// Defaults to 1 until a page number has been stored.
        /// </summary>
        public int PageNumber
        {
            get
            {
                if (ViewState["PageNumber"] == null)
                {
                    return 1;
                }
                else
                {
                    return (int)ViewState["PageNumber"];
                }
            }
            set
            {
                try
                {
                    int oldPageNumber = ViewState["PageNumber"] != null ? (int)ViewState["PageNumber"] : 1;
                    // Stored first, because every step below reads it back through the getter.
                    ViewState["PageNumber"] = value;

                    // Fill m_Page
                    if (m_DocMgr.DocumentInfo.PageCount == 0)
                    {
                        // No pages means no page info, whatever number was requested.
                        m_Page = null;
                    }
                    else if (PageNumber > 0)
                    {
                        m_Page = m_DocMgr.DocumentInfo.GetPageInfo(PageNumber); 
                    }
                    else
                    {
                        m_Page = null;
                    }

                    // Make sure the child controls have been created
                    EnsureChildControls();

                    // Update the text box
                    PageNumberInput.Value = value.ToString();
                    // The count is refreshed with every page change as well as the number.
                    PageCountText.InnerText = m_DocMgr.DocumentInfo.PageCount.ToString();

                    // Update the links
                    if (PageNumber <= 1)
                    {
                        // Disable first and prev
                        PrevPageTBLink.HRef = "";
                        // Page 1 or lower disables Prev: the anchor gets no target, the disabled
                        // class and the "_d" image.
                        PrevPageTBLink.Attributes["onclick"] = "return false;";
                        PrevPageTBLink.Attributes["class"] = DisabledClass;
                        PrevPageImage.Src = this.Page.ResolveUrl(@"~\images\new_sprite\tb_prev_d.gif");
                    }
                    else
                    {
                        // Enable first and prev
                        PrevPageTBLink.HRef = String.Format(BaseUrl, DocumentID, (PageNumber - 1));
                        // With DocumentID 42 and page 3, BaseUrl is formatted with 42 and 2 for
                        // the previous link.
                        PrevPageTBLink.Attributes["onclick"] = "return false;";
                        PrevPageTBLink.Attributes["class"] = EnabledClass;
                        PrevPageImage.Src = this.Page.ResolveUrl(@"~\images\new_sprite\tb_prev.gif");
                    }

                    // Next disables only when the page equals the page count, for example page 12
                    // of 12; the client script applies the same equality test.
                    if (PageNumber == m_DocMgr.DocumentInfo.PageCount)
                    {
                        // Disable next and last
                        NextPageTBLink.HRef = "";
                        NextPageTBLink.Attributes["onclick"] = "return false;";
                        NextPageTBLink.Attributes["class"] = DisabledClass;
                        NextPageImage.Src = this.Page.ResolveUrl(@"~\images\new_sprite\tb_next_d.gif");
                    }
                    else
                    {
                        // Enable next and last
                        NextPageTBLink.HRef = String.Format(BaseUrl, DocumentID, (PageNumber + 1));
                        NextPageTBLink.Attributes["onclick"] = "return false;";
                        NextPageTBLink.Attributes["class"] = EnabledClass;
                        NextPageImage.Src = this.Page.ResolveUrl(@"~\images\new_sprite\tb_next.gif");
                    }

                    // Send the page to the display controls
                    UpdateControlsPage();
                }
                // Handle disconnect.
                catch (ObnevioRepositoryException LER)
                {
                    // Same disconnect handling as in OnLoad: forward, alert, log, then stop
                    // updating.
                    if (LFError.IsDisconnected(LER))
                    {
                        // Forward disconnect event
                        OnDisconnected(new EventArgs());
                    }
                    Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + LER.Message.JSEscape() + "\");</script>"));
                    Logger.WriteLogEntry(LER, WLLogLevel.Error);
                    return; // Abort page care about updating
                }
                catch
                {
                }
            }
        }

        [System.ComponentModel.Browsable(false)]
        public string[] ControlsToCommand
        {
            get
            {
                // An empty array when nothing was stored, so the loops over display controls
                // simply do nothing.
                if (ViewState["ControlsToCommand"] == null)
                {
                    return new string[0];
                }
                else
                {
                    return (string[])ViewState["ControlsToCommand"];
                }
            }
        }

        // Send the page object to the display controls
        private void UpdateControlsPage()
        {
            // Find the controls
            int CurrentPageNumber = 0;
            // Display controls receive page number 0 when there is no current page.
            if (m_Page != null)
            {
                CurrentPageNumber = m_Page.PageNumber;
            }
            foreach (string ControlID in this.ControlsToCommand)
            {
                IDocumentDisplay ctrl = (IDocumentDisplay) Page.FindControl(ControlID);
                if (ctrl != null)
                {
                    // Each display control's disconnects are relayed through this toolbar's own
                    // Disconnected event before the page is handed over.
                    ctrl.Disconnected += NextControl_Disconnected;
                    ctrl.Connection = this.Connection;
                    ctrl.SetPage(m_Page, CurrentPageNumber);
                }
            }
        }

        // Send the document object to the display controls
        private void UpdateControlsDocument()
        {
	        // Loads the document through the connection if the manager has none yet, then gives
	        // each display control the document and the shared page cache.
	        if (m_DocMgr.DocumentInfo == null)
		    {
		        m_DocMgr.DocumentInfo = (DocumentInfo) Connection.OpenEntries.GetEntry(this.DocumentID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
		    }

            // Find the controls
		    foreach (string ControlID in ControlsToCommand)
		    {
		        // IDs not found on the page give null and are skipped.
		        IDocumentDisplay ctrl = (IDocumentDisplay) Page.FindControl(ControlID);
		        if (ctrl != null)
		        {
		            ctrl.Connection = this.Connection;
		            ctrl.SetDocument(m_DocMgr.DocumentInfo, m_DocMgr.DocumentPages);
		        }
		    }
        }

        /// <summary>
        /// Loads the document only when the manager holds none or holds a different ID, so a cached
        /// document is reused across postbacks.
        /// </summary>
        private void OpenDocument()
        {
            DocumentInfo di = m_DocMgr.DocumentInfo;

            // Check if the document info is actually the one that we want
            bool Matches = false;
            if (di != null)
            {
                try
                {
                    // Any exception here, including reading a DocumentID that was never stored,
                    // counts as a mismatch and leads to a reload.
                    if (di.Id == this.DocumentID)
                    {
                        Matches = true;
                    }
                }
                // Anything goes wrong, it doesn't match
                catch
                {
                }
            }

            if (!Matches)
            {
                if (Connection != null)
                {
                    try
                    {
                        di = (DocumentInfo) Connection.OpenEntries.GetEntry(DocumentID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                        m_DocMgr.DocumentInfo = di;
                    }
                    catch (ObnevioRepositoryException LER)
                    {
                        // Error code 9001 raises InvalidDocument rather than showing an alert.
                        if (LER.ErrorCode == 9001)
                        {
                            OnInvalidDocument(new EventArgs());
                        }
                        else if (LFError.IsDisconnected(LER))
                        {
                            OnDisconnected(new EventArgs());
                        }
                        else
                        {
                            // Errors other than 9001 and disconnects are shown in a browser alert
                            // and logged.
                            Controls.Add(new LiteralControl("<script>alert('" + LER.Message.JSEscape() + "');</script>"));
                            Logger.WriteLogEntry(LER, WLLogLevel.Error);
                        }
                    }
                    catch (Exception eee)
                    {
                        Controls.Add(new LiteralControl("<script>alert('" + eee.Message.JSEscape() + "');</script>"));
                        Logger.WriteLogEntry(eee, WLLogLevel.Error);
                    }
                }
                else
                {
                    // Without a connection, OnLoad will retry initialization in this request.
                    m_ReInitialize = true;
                }
            }
        }

        // Sends the events of the controls 
        public event EventHandler Disconnected;
        /// <summary>
        /// Raises Disconnected only when a subscriber is attached.
        /// </summary>
        private void OnDisconnected(EventArgs args)
        {
            if (Disconnected != null)
            {
                Disconnected(this, args);
            }
        }

        public event EventHandler InvalidDocument;
        private void OnInvalidDocument(EventArgs args)
        {
            if (InvalidDocument != null)
            {
                InvalidDocument(this, args);
            }
        }

        /// <summary>
        /// Relays a display control's disconnect as this control's own event.
        /// </summary>
        private void NextControl_Disconnected(object sender, EventArgs args)
        {
            OnDisconnected(args);
        }

        /// <summary>
        /// HTML-encodes the localized string before wrapping it as a literal.
        /// </summary>
        private LiteralControl MakeStringControl(string key)
        {
            return new LiteralControl(Page.Server.HtmlEncode(m_strings.GetString(key)));
        }

        /// <summary>
        /// Client-side pager class. Its arguments are the prev link, next link, page input and Go
        /// button IDs, then the page count and a rights flag. It stops at once for 0 or 1 pages and
        /// disables every control when the flag is false. Otherwise Prev, Next and Go clamp the
        /// page to the range 1..count, update the input and link states, optionally scroll to the
        /// top, and publish "PageChange". Enter in the input acts as a Go click, and PageChange
        /// messages from elsewhere update the input.
        /// </summary>
        private string PagerClassSource
        {
            get
            {
                return "function PagerControl(f,j,c,b,d,i){var f=$('#' + f)[0];var j=$('#' + j)[0];var c=$('#' + c)[0];var b=$('#' + b)[0];var a=this;var h=\"ThePagerControl\";var e=$(c).val()-0;this.initialize=function(){};this.enableJumpTop=false;if(d==0||d==1){return}if(!i){if(f){$(f).addClass(\"PageToolbarLinkDisabled\").attr(\"href\",\"javascript:void(0)\");var g=f.childNodes[0].src;if(g.indexOf(\"_d\")<0){f.childNodes[0].src=g.replace(\".gif\",\"_d.gif\")}}if(j){$(j).addClass(\"PageToolbarLinkDisabled\").attr(\"href\",\"javascript:void(0)\");var g=j.childNodes[0].src;if(g.indexOf(\"_d\")<0){j.childNodes[0].src=g.replace(\".gif\",\"_d.gif\")}}if(c){$(c).attr(\"disabled\",\"disabled\")}if(b){$(b).attr(\"disabled\",\"disabled\")}return}var k=function(m){if(m==1){$(f).addClass(\"PageToolbarLinkDisabled\").attr(\"href\",\"javascript:void(0)\");var l=f.childNodes[0].src;if(l.indexOf(\"_d\")<0){f.childNodes[0].src=l.replace(\".gif\",\"_d.gif\")}}else{$(f).removeClass(\"PageToolbarLinkDisabled\").attr(\"href\",\"javascript:void(0)\");var l=f.childNodes[0].src;f.childNodes[0].src=l.replace(\"_d.gif\",\".gif\")}if(m==d){$(j).addClass(\"PageToolbarLinkDisabled\").attr(\"href\",\"javascript:void(0)\");var l=j.childNodes[0].src;if(l.indexOf(\"_d\")<0){j.childNodes[0].src=l.replace(\".gif\",\"_d.gif\")}}else{$(j).removeClass(\"PageToolbarLinkDisabled\").attr(\"href\",\"javascript:void(0)\");var l=j.childNodes[0].src;j.childNodes[0].src=l.replace(\"_d.gif\",\".gif\")}};this.OnPageChange=function(m,l){e=Math.min(Math.max(1,l.newPage-0||m),d);$(c).val(e);k(e)};$(f).click(function(){e=Math.max(1,e-1);$(c).val(e);k(e);if(a.enableJumpTop){$(window).scrollTop(0)}$.publish(\"PageChange\",h,{newPage:e});return false});$(j).click(function(){e=Math.min(d,e+1);$(c).val(e);k(e);if(a.enableJumpTop){$(window).scrollTop(0)}$.publish(\"PageChange\",h,{newPage:e});return false});$(b).click(function(){e=$(c).val()-0||e;e=Math.min(Math.max(1,e),d);$(c).val(e);if(a.enableJumpTop){$(window).scrollTop(0)}$.publish(\"PageChange\",h,{newPage:e});return false});$(c).keydown(function(m){var l=m.which||m.keyCode;if(l==10||l==13){$(b).click();return false}});$.subscribe(\"PageChange\",a,\"OnPageChange\")};";
            }
        }

        /// <summary>
        /// Produces the six constructor arguments in the order PagerControl expects;
        /// JavaScriptSerializer turns the IDs into quoted string literals, the count into a number
        /// and the flag into true or false.
        /// </summary>
        private string GetJSConstructorArgs()
        {
            System.Web.Script.Serialization.JavaScriptSerializer j = new System.Web.Script.Serialization.JavaScriptSerializer();

            List<string> l = new List<string>();
            l.Add(j.Serialize(this.PrevPageTBLink.ClientID));
            l.Add(j.Serialize(this.NextPageTBLink.ClientID));
            l.Add(j.Serialize(this.PageNumberInput.ClientID));
            l.Add(j.Serialize(this.GoButton.ClientID));
            l.Add(j.Serialize(m_DocMgr.DocumentInfo.PageCount));
            VolumeRights rights = Volume.GetEffectiveRights(m_DocMgr.DocumentInfo.VolumeName, (Obnevio.RepositoryAccess.ISession)this.Connection.Session);
            // Only users whose effective rights on the document's volume include SetPageImage get
            // working client-side navigation.
            bool hasSetPageImageRights = rights.HasFlag(VolumeRights.SetPageImage);
            l.Add(j.Serialize(hasSetPageImageRights));
            
            return string.Join(",", l.ToArray());
        }

        /// <summary>
        /// Empty, so the client initialize call receives no arguments.
        /// </summary>
        private string GetJSInitializeArgs()
        {
            return string.Empty;
        }

        /// <summary>
        /// Creates the pager when the DOM is ready and stores it under a variable named after this
        /// control's ClientID; the shared ThePagerControl global ends up pointing at whichever
        /// instance ran last.
        /// </summary>
        private string JavascriptSetup
        {
            get
            {
                // With a ClientID of ctl00_Pager the variable is thePagerControl_ctl00_Pager, so
                // each instance's variable name is different.
                string name = string.Format("{0}_{1}", "thePagerControl", this.ClientID);
                return
@"
// Run the image display init function
$(document).ready( function() {
    var " + name + @" = new PagerControl(" + GetJSConstructorArgs() + @");
    ThePagerControl = " + name + @"; // Create reference in top level scope for debug purposes only
    ThePagerControl.initialize(" + GetJSInitializeArgs() + @");" + (this.JumpToTopOnClick ? name + @".enableJumpTop = true;" : "") + @" 
});
";
            }
        }

    }
}
