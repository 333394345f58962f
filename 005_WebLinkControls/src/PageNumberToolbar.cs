namespace WebLinkControls
{
	using System;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.ComponentModel;
	using System.ComponentModel.Design; 
	using System.Web.UI.Design;

	using WLConfigUtility;

	using Obnevio.RepositoryAccess; 
	using Obnevio.RepositoryAccess.WebControls;   

	using WebLinkCommon;
	using Util;

	/// <summary>
	///		Page Number Toolbar with Previous,Next,Page Number (Txt) and Page Count
	/// </summary>
	/// 
	[ToolboxData("<{0}:PageNumberToolbar runat=server></{0}:PageNumberToolbar>")]
	[Designer(typeof(PageNumberToolbarDesigner))]
	public sealed class PageNumberToolbar : WebControl, INamingContainer
	{
		/// <summary>
		/// Connection is not kept in view state and must be assigned on every request before the
		/// document can be fetched.
		/// </summary>
		public WLConnection Connection;

		public PageNumberToolbar()
		{ 
			m_strings = new Internationalizer();
			m_ReInitialize = false;
			m_DocMgr = new DocumentMgr();
			m_DocumentExpiration = 5;
		}

		private Internationalizer m_strings;

		private HtmlInputText		PageNumberInput;
		private HtmlGenericControl	PageCountText;
		private HtmlGenericControl	PageNumCaption1;
		private HtmlGenericControl	PageNumCaption2;
		private HtmlAnchor			PrevPageTBLink;
		private Button				PrevPageButton;
		private HtmlAnchor			NextPageTBLink;
		private Button				NextPageButton;
		private HtmlInputButton		GoButton; 
		
		// Cached objects for the Images the control is currently rendering.
		internal DocumentMgr		m_DocMgr;
		internal PageInfo			m_Page;
		private bool				m_ReInitialize;
		private int					m_DocumentExpiration;

		private const string EnabledClass = "PageToolbarLink TextButton";
		private const string DisabledClass = "PageToolbarLink TextButtonDisabled";

		protected override void CreateChildControls()
		{

			base.CreateChildControls();
			PrevPageTBLink					= new HtmlAnchor();
			PrevPageButton					= new Button();

			NextPageTBLink					= new HtmlAnchor();
			NextPageButton					= new Button();

			// For use with when no JavaScript is present..
			PrevPageTBLink.Attributes["class"] = EnabledClass; 
			PrevPageTBLink.ID				= "PrevPageButton";
			// The hidden button is the postback target of the link's onclick. It must stay in
			// Controls so its Click event is raised on postback.
			PrevPageButton.Style["display"]	= "none";

			// And again for the next page link...
			NextPageTBLink.Attributes["class"] = EnabledClass;   
			NextPageTBLink.ID				= "NextPageButton";
			NextPageButton.Style["display"]	= "none";

			PageNumberInput					= new HtmlInputText();
			PageNumberInput.Size			= 3;
			PageNumberInput.Attributes["class"] = "PageNumberToolbarInput";

			PageCountText					= new HtmlGenericControl("span");
			PageCountText.Attributes["class"] = "PageNumberToolbarCount";

			PageNumCaption1					= new HtmlGenericControl("span");
			PageNumCaption1.Attributes["class"] = "PageNumberToolbarCaption1";

			PageNumCaption2					= new HtmlGenericControl("span");
			PageNumCaption2.Attributes["class"] = "PageNumberToolbarCaption2";

			GoButton						= new HtmlInputButton();
			GoButton.Attributes["class"]	= "btn PageNumberToolbarGoButton";

			// The order of Controls.Add is the render order: Previous, Next, caption, input,
			// caption, count, Go.
			this.Controls.Add(PrevPageButton);
			this.Controls.Add(PrevPageTBLink);        
			this.Controls.Add(new LiteralControl(" "));

			this.Controls.Add(NextPageButton);
			this.Controls.Add(NextPageTBLink); 
			this.Controls.Add(new LiteralControl(" "));

			this.Controls.Add(PageNumCaption1);
			this.Controls.Add(PageNumberInput);
			this.Controls.Add(PageNumCaption2);
			this.Controls.Add(PageCountText);
			this.Controls.Add(GoButton);

			PrevPageButton.Click += new EventHandler(PrevPageButton_ServerClick);
			NextPageButton.Click += new EventHandler(NextPageButton_ServerClick); 
			GoButton.ServerClick += new EventHandler(GoButton_ServerClick);
		}

		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState(savedState);
			// DocumentID is read from view state, so the document can only be opened after
			// base.LoadViewState has run. Disconnected handlers are not kept across requests, so
			// they are attached again here on every postback.
			OpenDocument();
			foreach (string ControlID in this.ControlsToCommand)
			{
				IDocumentDisplay disp = (IDocumentDisplay)this.Page.FindControl(ControlID);
				if (disp != null)
				{
					disp.Disconnected += new ScrollingControl.DisconnectedHandler(NextControl_Disconnected);
				}
			}
		}

		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			// This runs before LoadViewState, so the document manager is bound to view state and
			// session before OpenDocument uses it.
			m_DocMgr.Initialize(this.ViewState, this.Page.Session);
		}

		/// <summary> Replaces the toolbar with a plain caption for single-page documents. </summary>
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			// This runs after postback events, so the page has already been changed. Clearing
			// Controls drops the links, hidden buttons, input and Go button from the output.
			if (m_DocMgr.DocumentInfo.PageCount == 1)
			{
				Controls.Clear();
				Controls.Add(new LiteralControl("Page 1 of 1"));
			}
		}

		/// <summary> Loads the control.</summary>
		/// <param name="e"> Event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);

			m_strings.LoadStrings();

			EnsureChildControls();

			PrevPageTBLink.InnerText = m_strings.GetString("STR_PREVIOUS_PAGE"); 
			NextPageTBLink.InnerText = m_strings.GetString("STR_NEXT_PAGE");

			// The titles, captions and Go text live in the controls' view state, so they are set
			// only on the first request. The link texts are set on every load.
			if (!Page.IsPostBack)
			{
				PrevPageTBLink.Title = m_strings.GetString("STR_PREVIOUS_PAGE"); 
				NextPageTBLink.Title = m_strings.GetString("STR_NEXT_PAGE");

				PageNumCaption1.InnerText = m_strings.GetString("STR_PAGE_NUM_CAPTION_1"); 
				PageNumCaption2.InnerText = m_strings.GetString("STR_PAGE_NUM_CAPTION_2");

				GoButton.Value = m_strings.GetString("STR_GO");
			}
			try
			{
				// This is set only when OpenDocument ran without a Connection during
				// LoadViewState.
				if (m_ReInitialize)
					Initialize(PageNumber);

				UpdateControlsDocument();  
			}
			catch (ObnevioRepositoryException lfe)
			{
				// Disconnected is raised first. Then the message is JS-escaped into an alert
				// script and logged, and the exception goes no further.
				if (LFError.IsDisconnected(lfe))
				{
					OnDisconnected(new EventArgs());
				}
				// $65967 unacceptable to throw unhandled exceptions to page.
				Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + lfe.Message.JSEscape() + "\");</script>"));
				// log error
				Logger.WriteLogEntry(lfe, WLLogLevel.FlowSummary);
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Gets the DocumentID being used
		/// </summary>
		public int DocumentID
		{
			get
			{
				// Initialize must have stored a DocumentID first. Unboxing a missing entry to int
				// throws.
				return (int)ViewState["DocumentID"];
			}
		}

		public string BaseUrl
		{
			get
			{
				return (string)ViewState["BaseUrl"];
			}
			set
			{
				ViewState["BaseUrl"] = value;
			}
		}

		/// <summary>
		/// DefaultValue affects only the designer and serialization. The constructor sets the same
		/// 5.
		/// </summary>
		[DefaultValue(5)]
		public int DocumentExpiration
		{
			get
			{
				return m_DocumentExpiration;
			}
			set
			{
				m_DocumentExpiration = value;
			}
		}

		/// <summary>
		/// Initialize the PageNumberToolbar and the Controls it controls (duh!)
		/// </summary>
		/// <param name="DocumentIDToOpen">Document you want to view</param>
		/// <param name="PageNumberToOpen">The Page # you want to view</param>
		/// <param name="ControlIDsToCommand">The other controls on the Form which implement IDocumentDisplay</param>
		public void Initialize(int DocumentIDToOpen, int PageNumberToOpen, string[] ControlIDsToCommand, string _baseUrl)
		{
			// These must be stored before Initialize(page), because OpenDocument and the link URLs
			// read DocumentID, ControlsToCommand and BaseUrl from view state.
			ViewState["DocumentID"]			= DocumentIDToOpen;
			ViewState["ControlsToCommand"]	= ControlIDsToCommand;
			BaseUrl = _baseUrl;
			Initialize(PageNumberToOpen);
		}

		private void Initialize(int PageNumberToOpen)
		{
			try
			{
				OpenDocument();
				UpdateControlsDocument();
				// An empty document asked for page 1 is shown as page 0. Then PageNumber <= 1
				// disables Previous and PageNumber == PageCount (0 == 0) disables Next.
				if (m_DocMgr.DocumentInfo.PageCount == 0 && PageNumberToOpen == 1)
					PageNumberToOpen = 0;
				PageNumber = PageNumberToOpen;
			}
			catch (ObnevioRepositoryException lfe)
			{
				if (LFError.IsDisconnected(lfe))
				{
					OnDisconnected(new EventArgs());
				}
				// $65967 unacceptable to throw unhandled exceptions to page.
				Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + lfe.Message.JSEscape() + "\");</script>"));
				// log error
				Logger.WriteLogEntry(lfe, WLLogLevel.FlowSummary);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Returns the DocumentInfo of the document being displayed.
		/// </summary>
		public DocumentInfo SourceDocument
		{
			get
			{
				return m_DocMgr.DocumentInfo;
			}
		}

		/// <summary>
		/// Returns the PageInfo of the page current being displayed.</summary>
		public PageInfo SourcePage
		{
			get
			{
				if (m_Page == null && m_DocMgr.DocumentInfo != null && PageNumber > 0)
				{
					m_Page = m_DocMgr.DocumentInfo.GetPageInfo(PageNumber);
				}
				return m_Page;
			}
		}

		/// <summary>
		/// Returns or sets what page number is selected.</summary>
		public int PageNumber
		{
			get
			{
				// Until a page is set, the toolbar reports page 1.
				if (ViewState["PageNumber"] == null) {return 1;}
				return (int)ViewState["PageNumber"];
			}
			set 
			{ 
				try
				{
					// OldValue is read before the store so ChangedPage fires only on a real
					// change. A missing entry counts as 1, matching the getter, so setting 1 on a
					// fresh control raises no event.
					int OldValue = (ViewState["PageNumber"] == null) ? 1 : (int)ViewState["PageNumber"];
					ViewState["PageNumber"] = value;
					// Pages 0 and below have no PageInfo. SourcePage and UpdateControlsPage then
					// see null.
					if (PageNumber > 0)
						m_Page = m_DocMgr.DocumentInfo.GetPageInfo(PageNumber);
					else
						m_Page = null;
					EnsureChildControls();
					PageNumberInput.Value = value.ToString();
					PageCountText.InnerText = m_DocMgr.DocumentInfo.PageCount.ToString();

					if (PageNumber <= 1)
					{
						// it's so much easier to deal with Client-Side Javascript
						PrevPageTBLink.HRef = "";
						PrevPageTBLink.Attributes["onclick"] = "return false;";
						PrevPageTBLink.Attributes["class"] = DisabledClass;
					}
					else
					{
						// BaseUrl is a format string: {0} takes the document id and {1} the page
						// number. The href serves clients without JavaScript. With script, onclick
						// posts back through the hidden button and returns false so the href is
						// not followed.
						PrevPageTBLink.HRef = String.Format(BaseUrl, DocumentID, PageNumber-1);
						PrevPageTBLink.Attributes["onclick"] = this.Page.ClientScript.GetPostBackEventReference(PrevPageButton, "") + "; return false;";
						PrevPageTBLink.Attributes["class"] = EnabledClass;
					}

					// Next is disabled only when the page equals PageCount exactly.
					if (PageNumber == m_DocMgr.DocumentInfo.PageCount)
					{
						// it's so much easier to deal with Client-Side Javascript
						NextPageTBLink.HRef = "";
						NextPageTBLink.Attributes["onclick"] = "return false;";
						NextPageTBLink.Attributes["class"] = DisabledClass;
					}
					else
					{
						// only render if the page is valid.
						NextPageTBLink.HRef = String.Format(BaseUrl, DocumentID, PageNumber+1);
						NextPageTBLink.Attributes["onclick"] = this.Page.ClientScript.GetPostBackEventReference(NextPageButton, "") + "; return false;";
						NextPageTBLink.Attributes["class"] = EnabledClass;
					}

					UpdateControlsPage();

					if (OldValue != value)
						OnChangedPage(new ChangePageEventArgs(value));
				}
				catch (ObnevioRepositoryException lfe)
				{
					if (LFError.IsDisconnected(lfe))
					{
						OnDisconnected(new EventArgs());
					}
					// $65967 unacceptable to throw unhandled exceptions to page.
					Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + lfe.Message.JSEscape() + "\");</script>"));
					// log error
					Logger.WriteLogEntry(lfe, WLLogLevel.FlowSummary);
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// These Controls will be commanded whenever the page/document changes.</summary>
		[Browsable(false)]
		public string[] ControlsToCommand
		{
			get
			{
				// An empty array lets the callers' loops run zero times when no controls were
				// given.
				if (ViewState["ControlsToCommand"] == null) {return new string[0];}
				return (string[])ViewState["ControlsToCommand"]; 
			}
		}

		public delegate void ChangePageHandler(object sender, ChangePageEventArgs args);
		/// <summary>
		/// The page has changed and the event will be fired. This does not fire when the document has changed.</summary>
		public event ChangePageHandler ChangedPage;

		private void OnChangedPage(ChangePageEventArgs args)
		{
			if (ChangedPage != null)
			{ 
				ChangedPage(this, args);
			}
		}

		private void UpdateControlsPage()
		{
			int pagenum = 0;
			// When no page is loaded, the displays receive page number 0.
			if (m_Page != null) {pagenum = m_Page.PageNumber;}

			foreach (string ControlID in this.ControlsToCommand)
			{
				IDocumentDisplay disp = (IDocumentDisplay)this.Page.FindControl(ControlID);
				if (disp != null)
				{
					disp.Disconnected += new ScrollingControl.DisconnectedHandler(NextControl_Disconnected);
					disp.Connection = Connection;
					disp.SetPage(m_Page, pagenum);
				}
			}
		}

		private void UpdateControlsDocument()
		{
			// The document is fetched from the connection only when the manager holds none.
			// Connection must then be non-null.
			if (m_DocMgr.DocumentInfo == null)
				m_DocMgr.DocumentInfo = (DocumentInfo)Connection.OpenEntries.GetEntry(this.DocumentID, OpenOption.UseCached, ShortcutOption.FollowShortcut);

			foreach (string ControlID in this.ControlsToCommand)
			{
				IDocumentDisplay disp = (IDocumentDisplay)this.Page.FindControl(ControlID);
				if (disp != null)
				{
					disp.Connection = Connection;
					disp.SetDocument(m_DocMgr.DocumentInfo, m_DocMgr.DocumentPages);
				}
			}
		}

		private void PrevPageButton_ServerClick(object sender, EventArgs e)
		{
			// Page 0 means an empty document, and Previous keeps it at 0 instead of moving to 1.
			if (PageNumber == 0)
				return;
			PageNumber = Math.Max(1, PageNumber-1);
		}  
		private void NextPageButton_ServerClick(object sender, EventArgs e)
		{
			// Min caps the result at PageCount. For an empty document this sets page 0.
			PageNumber = Math.Min(m_DocMgr.DocumentInfo.PageCount, PageNumber+1);
		}

	
		private void OpenDocument()
		{
			DocumentInfo di = m_DocMgr.DocumentInfo;
			bool sameDoc = false;
			if (di != null)
			{
				try
				{
					// Any exception while reading Id is treated as a different document, which is
					// then fetched again.
					if (di.Id == this.DocumentID)
						sameDoc = true;
				}
				catch{}
			}
			if (!sameDoc)
			{
				// Without a connection nothing can be fetched yet. m_ReInitialize makes OnLoad
				// call Initialize(PageNumber) with the stored page.
				if (Connection != null)
				{
					try
					{
						di = (DocumentInfo)Connection.OpenEntries.GetEntry(this.DocumentID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
						m_DocMgr.DocumentInfo = di;
					}
					catch (ObnevioRepositoryException lfe)
					{								
						// LFE Code 9001, DB.NoSuchEntry
						if (lfe.ErrorCode == 9001)
						{
							OnInvalidDocument(new EventArgs());								
						} 
						else if (LFError.IsDisconnected(lfe))
						{
							OnDisconnected(new EventArgs());
						}
						else // $65967 unacceptable to throw unhandled exceptions to page.
						{
							Controls.Add(new LiteralControl("<script>alert('" + lfe.Message.JSEscape() + "');</script>")); 
							Logger.WriteLogEntry(lfe, WLLogLevel.FlowSummary);
						}
					}
					catch (Exception eee)
					{
						Controls.Add(new LiteralControl("<script>alert('" + eee.Message.JSEscape() + "');</script>")); 
						Logger.WriteLogEntry(eee, WLLogLevel.FlowSummary);
					}
				}
				else
				{
					m_ReInitialize = true;
					return;
				}
			}
		}

		private void GoButton_ServerClick(object sender, EventArgs e)
		{
			try
			{
				PageNumber = Math.Min(m_DocMgr.DocumentInfo.PageCount, Math.Max(1, Convert.ToInt32(PageNumberInput.Value)));
			}
			catch{}
			PageNumberInput.Value = PageNumber.ToString();
		}

		/// <summary>
		/// The connection to the repository has been closed. 
		/// Catch this event to prompt the user to login and then
		/// call the DocumentViewer.Initialize method to reset the
		/// document viewer display.
		///</summary>
		/// <remarks>
		/// The ASP.NET session has timed out.
		/// The web server went off-line and restarted (perhaps because it was updated)
		/// The Weblink Repository Account became unlicensed. 
		/// </remarks>
		public event System.EventHandler Disconnected;

		private void OnDisconnected(System.EventArgs args)
		{
			if (Disconnected != null)
			{
				Disconnected(this, args);
			}
        }

        /// <summary>
        /// Invalid Document has been Closed. 
        /// This should only happen if: 
        /// 1. The URL Document ID parameter is invalid.
        /// 2. (rare) The document was deleted after the document Structure was downloaded.
        /// The appropriate view should catch this before proceeding any further.
        ///</summary>      
        public event System.EventHandler InvalidDocument;

		private void OnInvalidDocument(System.EventArgs args)
		{
			if (InvalidDocument != null)
			{
				InvalidDocument(this, args);
			}
		}


		private void NextControl_Disconnected(object sender, EventArgs args)
		{
			OnDisconnected(args);
		}

		private LiteralControl MakeStringControl(string key)
		{			
			return new LiteralControl(Page.Server.HtmlEncode(m_strings.GetString(key)));
		}

	}

	/// <summary>
	///		Page Number Toolbar with Previous,Next,Page Number (Txt) and Page Count (DesignTime Control)
	///		This is only used for Design mode (Customization and Editing)
	/// </summary>
	public sealed class PageNumberToolbar8Designer : ControlDesigner
	{
		/// <summary>
		/// This is fixed markup for the designer. No document or repository is touched at design
		/// time.
		/// </summary>
		public override string GetDesignTimeHtml()
		{
			string PNTB = "" +
				"<a class=PageNumberToolbarUp href=set style=\"padding-left:0px\"><img border=0 src=\"images/iTBpgPrvG.gif\"></a>" +
				"<a class=PageNumberToolbarDown href=set style=\"padding-left:0px\"><img border=0 src=\"images/iTBpgNxt.gif\"></a>" + 
				"<span class=PageNumberToolbarCaption1>Page </span>" +
				"<input type=text size=1 class=PageNumberToolbarInput value=1 />" + 
				"<span class=PageNumberToolbarCaption2> of </span>" +
				"<span class=PageNumberToolbarCount>2</span>" +
				"<input type=button class=PageNumberToolbarGoButton value=Go />";
			return PNTB;
		}

		public override bool AllowResize
		{
			get
			{
				return false;
			}
		}
	}
}
