/*
 * Abstract ASP.NET list control that shows one window of rows from a listing, plus a pager strip
 * to move between windows. Derived classes supply the listing, the row type and selection
 * handling. LoadAndDisplayChildren counts the listing, clamps StartIndex, reuses or adds
 * PageableRow children, trims the rest and refreshes the pager. StartIndex (from 1), MaxLength (0
 * means all), TotalChildren and ChildrenDisplayed live in view state. LoadViewState recreates the
 * same number of rows on postback. Pager links post a page offset through one postback control,
 * which becomes a new StartIndex.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Util;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
	public abstract class PageableList : ScrollingControl
	{
		/// <summary>
		/// Number of numbered page links on each side of the current page. Render registers every
		/// offset from -5 to 5.
		/// </summary>
		private const int NUM_BACK_FWD_LINKS = 5;
		/// <summary>
		/// Sentinel postback arguments for the First and Last links. Like ordinary offsets they are
		/// multiplied by MaxLength, and PageUpOrDown recognises the Last one only after that
		/// multiplication.
		/// </summary>
		private const int FIRST_PAGE_ID = -1000;
		private const int LAST_PAGE_ID = 1000;
		internal HtmlGenericControl ChildContainer;

		public int ChunkSize = 1048576; // 1.0 mb

		//True by default
		public bool RetrieveChildren = true;

		protected Internationalizer m_strings = new Internationalizer();
		protected WLConnection m_Connection;
		protected WLPostbackControl PagerPostbackControl;
		protected HtmlGenericControl PageXofY;
		protected PageableJumpContainer FirstPageLink;
		protected PageableJumpContainer PrevLink;
		protected PageableJumpContainer[] BackLinks = new PageableJumpContainer[NUM_BACK_FWD_LINKS];
		protected HtmlGenericControl CurrentPageMarker;
		protected PageableJumpContainer[] FwdLinks = new PageableJumpContainer[NUM_BACK_FWD_LINKS];
		protected PageableJumpContainer NextLink;
		protected PageableJumpContainer LastPageLink;
		protected HtmlGenericControl TotalRowsDisplay;
		protected HtmlGenericControl TotalRowsLabel;

		internal PageableList()
		{
			// Strings are loaded at construction, so pager captions and error messages can be
			// looked up from the first lifecycle call.
			m_strings.LoadStrings();
		}

		#region Abstracts
		internal abstract PageableRow InstantiateChild();
		protected abstract void Child_Selected(object sender, EventArgs e);

		/// <summary>
		/// Returns a listing of all entries - Not necessarily all fields per entry
		/// </summary>
		protected abstract object GetObjectListing();
		#endregion

		#region Connection
		/// <summary>
		/// Helper to distinguish type of connection to use with list
		/// </summary>
		public virtual WLConnection Connection
		{
			get { return this.m_Connection; }
			set { this.m_Connection = value; }
		}
		#endregion

		#region Render
		protected override void Render(HtmlTextWriter writer)
		{
			if (PagerPostbackControl != null)
			{
				// Every argument the pager can post must be registered, or ASP.NET event
				// validation rejects the postback. This covers -5 through 5, including 0, plus the
				// two sentinels.
				for (int i = -1 * NUM_BACK_FWD_LINKS; i <= NUM_BACK_FWD_LINKS; i++)
				{
					this.Page.ClientScript.RegisterForEventValidation(this.PagerPostbackControl.UniqueID, i.ToString());
				}

				this.Page.ClientScript.RegisterForEventValidation(this.PagerPostbackControl.UniqueID, FIRST_PAGE_ID.ToString());
				this.Page.ClientScript.RegisterForEventValidation(this.PagerPostbackControl.UniqueID, LAST_PAGE_ID.ToString());
			}

			base.Render(writer);
		}
		#endregion

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);
			// Makes the row container and pager exist before any handler or property setter
			// touches them.
			this.EnsureChildControls();
		}

		protected virtual void InstantiateChildContainer()
		{
			ChildContainer = new HtmlGenericControl("span");
			DisplayDiv.Controls.Add(ChildContainer);
		}

		protected PageableJumpContainer CreateAndAddPageLink(HtmlContainerControl LinkContainer, int pagediff)
		{
			HtmlAnchor link = new HtmlAnchor();
			link.Attributes["class"] = "PageableListJumpToPageLink";
			// The anchor posts back with its page offset and returns false, so the browser does
			// not also follow the href.
			link.Attributes["onclick"] = this.Page.ClientScript.GetPostBackEventReference(this.PagerPostbackControl, pagediff.ToString()) + "; return false;";

			HtmlGenericControl container = new HtmlGenericControl("div");
			container.Attributes["style"] = "display: inline;";
			// Each link sits in an inline div behind a left-to-right mark entity. Visibility is
			// later toggled on the div, so the mark and the link hide together.
			container.Controls.Add(new LiteralControl("&lrm;"));
			container.Controls.Add(link);

			LinkContainer.Controls.Add(container);

			return new PageableJumpContainer(container, link);
		}

		protected void AddLinksToContainer(HtmlContainerControl LinkContainer)
		{
			this.PagerPostbackControl = new WLPostbackControl();
			this.PagerPostbackControl.Postback += new EventHandler(PagerPostbackControl_Postback);
			LinkContainer.Controls.Add(this.PagerPostbackControl);

			HtmlGenericControl LinksContainer = new HtmlGenericControl("span");
			LinksContainer.Attributes["class"] = "PagerStripContainer";

			this.PageXofY = new HtmlGenericControl("div");
			this.PageXofY.Attributes["class"] = "PageXofY";
			LinksContainer.Controls.Add(this.PageXofY);

			this.FirstPageLink = this.CreateAndAddPageLink(LinksContainer, FIRST_PAGE_ID);
			this.FirstPageLink.setFirstPageLink(m_strings);

			this.PrevLink = this.CreateAndAddPageLink(LinksContainer, -1);
			this.PrevLink.setPreviousLink(m_strings);

			// Built from the farthest-back link to the nearest, so the strip reads current-5
			// through current-1 from left to right, while BackLinks[i] still holds offset -(i+1).
			for (int i = PageableList.NUM_BACK_FWD_LINKS - 1; i >= 0; i--)
			{
				this.BackLinks[i] = this.CreateAndAddPageLink(LinksContainer, -(i + 1));
			}

			this.CurrentPageMarker = new HtmlGenericControl("div");
			this.CurrentPageMarker.Attributes["class"] = "PageableListCurrentPageDiv";

			HtmlGenericControl currentPageContainer = new HtmlGenericControl("span");
			currentPageContainer.Controls.Add(new LiteralControl("&lrm;"));
			currentPageContainer.Controls.Add(this.CurrentPageMarker);
			LinksContainer.Controls.Add(currentPageContainer);

			for (int i = 0; i < PageableList.NUM_BACK_FWD_LINKS; i++)
			{
				this.FwdLinks[i] = this.CreateAndAddPageLink(LinksContainer, i + 1);
			}

			this.NextLink = this.CreateAndAddPageLink(LinksContainer, 1);
			this.NextLink.setNextLink(m_strings);

			this.LastPageLink = this.CreateAndAddPageLink(LinksContainer, LAST_PAGE_ID);
			this.LastPageLink.setLastPageLink(m_strings);

			LinkContainer.Controls.Add(LinksContainer);

			// Both total spans are always created, even when ShowTotal is false and they are never
			// added. SetPreviousNextLinkVisibility treats a null TotalRowsDisplay as meaning there
			// is no pager.
			this.TotalRowsDisplay = new HtmlGenericControl("span");
			this.TotalRowsLabel = new HtmlGenericControl("span");
			if (this.ShowTotal)
			{
				this.TotalRowsDisplay.Attributes["class"] = "PageableListTotal";
				this.TotalRowsLabel.Attributes["class"] = "PageableListTotal";
				LinkContainer.Controls.Add(this.TotalRowsDisplay);
				LinkContainer.Controls.Add(this.TotalRowsLabel);
			}
		}

		internal virtual bool ShowTotal
		{
			get { return false; }
		}

		/// <summary>
		/// The default builds no pager; a derived override can call AddLinksToContainer to build
		/// one.
		/// </summary>
		protected virtual void InstantiateNextAndPreviousLinks()
		{
			return;
		}

		protected override void CreateChildControls()
		{
			base.CreateChildControls();
			// The row container is created before the pager hook runs, so it exists for
			// LoadViewState and LoadAndDisplayChildren, which both add rows to it.
			this.InstantiateChildContainer();
			this.InstantiateNextAndPreviousLinks();
		}

		private void PagerPostbackControl_Postback(object sender, EventArgs e)
		{
			// Offset defaults to one page forward when there are no event arguments. An unparsable
			// argument makes TryParse set 0, so the list stays put. Example: argument -3 with
			// MaxLength 25 moves StartIndex back by 75.
			int offset = 1;
			if (e != null)
				Int32.TryParse(((WLPostbackControlEventArgs)e).EventArgument, out offset);
			
			PageUpOrDown(offset * this.MaxLength);
		}

		private void PageUpOrDown(int AmountToPageBy)
		{
			// The last-page sentinel is recognised after multiplication by MaxLength. The start
			// becomes the first row of the last page, e.g. 60 rows at 25 per page gives
			// 51.
			if (AmountToPageBy == (LAST_PAGE_ID * this.MaxLength))
			{
				this.StartIndex = ((this.TotalChildren - 1) / this.MaxLength) * this.MaxLength + 1;
			}
			else
			{
				// Every other move, including the First sentinel of -1000 pages, is floored at 0.
				// When the StartIndex setter reloads, LoadAndDisplayChildren lifts 0 to 1.
				this.StartIndex = Math.Max(0, this.StartIndex + AmountToPageBy);
			}
			ResetScrolling();
		}

		internal PageableRow InitializeChild()
		{
			PageableRow ConstructedChild = this.InstantiateChild();
			// Each row is tied to this list, shares its connection and reports selection to
			// Child_Selected before it is added to the container.
			ConstructedChild.ParentList = this;
			ConstructedChild.Connection = this.Connection;
			ConstructedChild.Selected += new System.EventHandler(this.Child_Selected);
			return ConstructedChild;
		}

		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState (savedState);
			this.EnsureChildControls();
			// On a first request nothing was saved, so no rows are recreated.
			if (this.ViewState["ChildrenDisplayed"] == null)
				return;
			// Rows are rebuilt in the same count as the last render, so ASP.NET can match each one
			// with its saved view state by position.
			for (int i = 0; i < this.ChildrenDisplayed; i++)
			{
				PageableRow NewRow = this.AddRow();
			}
			this.SetPreviousNextLinkVisibility();
		}

		internal virtual void ChildInitialized(PageableRow MyRow)
		{
			return;
		}

		protected virtual void EnsureConnection()
		{
			return;
		}

		internal virtual void SetInitialRowValues(PageableRow ChildRow, System.Object Listing, int ListingIndex)
		{
			ChildRow.Index = ListingIndex;
		}

		protected virtual int GetChildCountFromListing(System.Object Listing)
		{			
			// The default count casts the listing to IEnumerable<object> and walks it to the end.
			// A listing of any other type throws here, and the cost grows with the listing's size;
			// derived lists can override this.
			var EntryInfoEnumerable = (System.Collections.Generic.IEnumerable<object>)Listing;
			var EntryInfoEnumerator = EntryInfoEnumerable.GetEnumerator();
			int NumElements = 0;
			while (EntryInfoEnumerator.MoveNext())
			{
				NumElements++;
			}
			return NumElements;
		}

		/// <summary>
		/// Derived Controls should implement this method to preload any data that may be required for children in the display range.
		/// </summary>
		protected virtual void PreloadListingData(object Listing, int Start, int Count)
		{
		}
		public event EventHandler StartIndexChanged;
		protected virtual void OnStartIndexChanged(EventArgs args)
		{
			if (this.StartIndexChanged != null)
				this.StartIndexChanged(this, args);
		}

		public virtual void SelectChild(int Index)
		{
			// Index counts from the listing's first entry, like PageableRow.Index. For example,
			// StartIndex 26 and Index 28 give position 2, the third displayed row.
			int ProperIndex = Index - this.StartIndex;
			if (ProperIndex < ChildrenDisplayed)
			{
				this.Child_Selected(this.ChildContainer.Controls[ProperIndex], new EventArgs());
			}
			else
			{
				// An index past the displayed window throws with a localized message.
				throw new Exception(m_strings.GetString("STR_INVALID_INDEX"));
			}
		}

		public void LoadAndDisplayChildren()
		{
			try
			{
				this.EnsureChildControls();

				this.EnsureConnection();
				object Listing = this.GetObjectListing();
				if (Listing == null)
				{
					// A null listing counts as empty: both counts are zeroed, and the trim loop
					// below removes every existing row.
					TotalChildren = 0;
					this.ChildrenDisplayed = 0;
				}
				else
				{
					this.TotalChildren = this.GetChildCountFromListing(Listing);
					//check start index boundary
					if (this.StartIndex > this.TotalChildren)
					{
						// Clamps are written straight into view state, bypassing the StartIndex
						// setter, which would raise StartIndexChanged and re-enter this method.
						// With TotalChildren 0, the first clamp gives 0 and the second lifts it to
						// 1.
						this.ViewState["StartIndex"] = this.TotalChildren;
					}
					if (this.StartIndex < 1)
					{
						this.ViewState["StartIndex"] = 1;
					}

					//check max length boundary
					this.MaxLength = Math.Max(this.MaxLength, 0);	//max length of 0 means show all entries

					// The assignment above goes through the MaxLength setter, so a negative value
					// changed to 0 triggers a nested reload before this one continues.
					if (this.MaxLength == 0)
					{
						// Example: 60 entries from StartIndex 51 show 10 rows, whether MaxLength
						// is 0 or 25.
						this.ChildrenDisplayed = (this.TotalChildren - this.StartIndex + 1);
					}
					else
					{
						this.ChildrenDisplayed = Math.Min((this.TotalChildren - this.StartIndex + 1), this.MaxLength);
					}

					//allow derived classes to preload any data that's common across children to be displayed
					if (this.TotalChildren > 0)
						PreloadListingData(Listing, this.StartIndex, this.ChildrenDisplayed);

					for (int i = 0; i < this.ChildrenDisplayed; i++)
					{
						PageableRow CurrentRow;
						// Rows left from an earlier page are reused in place, and only the
						// shortfall is appended. Each row gets its absolute listing index, i +
						// StartIndex.
						if (this.ChildContainer.Controls.Count <= i)
						{
							CurrentRow = this.AddRow();
						}
						else
						{
							CurrentRow = (PageableRow)this.ChildContainer.Controls[i];
						}
						this.SetInitialRowValues(CurrentRow, Listing, i + this.StartIndex);
						CurrentRow.ShowRow();
					}					
				}

				//get rid of entries cached from last page
				while (ChildContainer.Controls.Count > ChildrenDisplayed)
				{
					// Removes from the end, so the retained rows keep their positions.
					ChildContainer.Controls.RemoveAt(ChildContainer.Controls.Count - 1);
				}

				this.SetPreviousNextLinkVisibility();
			}
			catch (Obnevio.RepositoryAccess.ObnevioRepositoryException ex)
			{
				//check if we are disconnected....
				if (WebLinkCommon.LFError.IsDisconnected(ex))
				{
					//we are disconnected....

					//fire event!																	
					OnDisconnected(new EventArgs());					
				}

				// The failure is shown to the user as a script alert, with the message escaped for
				// a JavaScript string, and logged at debug level.
				this.Controls.Add(new LiteralControl("<script language=javascript>" +
					"alert(\"" + ex.Message.JSEscape()  + "\");</script>"));
				Logger.WriteLogEntry(ex,WLLogLevel.Debuginfo);
			}
			catch (Exception ex)
			{				
				this.Controls.Add(new LiteralControl("<script language=javascript>" +
					"alert(\"" + ex.Message.JSEscape() + "\");</script>"));
				Logger.WriteLogEntry(ex, WLLogLevel.Debuginfo);
			}
		}

		internal PageableRow AddRow()
		{
			this.EnsureChildControls();
			PageableRow NewChild = this.InitializeChild();
			this.ChildContainer.Controls.AddAt(this.ChildContainer.Controls.Count, NewChild);
			return NewChild;
		}

		internal PageableRow AddMissingChild()
		{
			// Appends one row past the window and grows both counts, so the new row's index
			// continues the sequence. With StartIndex 26 and 10 rows shown, the new row gets 36.
			PageableRow NewChild = this.AddRow();
			this.TotalChildren++;
			this.ChildrenDisplayed++;
			NewChild.Index = this.ChildrenDisplayed + this.StartIndex - 1;
			return NewChild;
		}

		private void SetPreviousNextLinkVisibility()
		{
			// A null TotalRowsDisplay means AddLinksToContainer never ran, so there is no pager to
			// update.
			if (this.TotalRowsDisplay == null)
				return;

			if (this.TotalChildren <= 0)
			{
				if (this.TotalRowsLabel != null)
					this.TotalRowsLabel.Visible = false;

				this.TotalRowsDisplay.Visible = false;
				this.PageXofY.InnerText = m_strings.GetString("STR_NO_ENTRIES");
				this.FirstPageLink.changeVisibility(false);
				this.PrevLink.changeVisibility(false);
				for (int i = 0; i < PageableList.NUM_BACK_FWD_LINKS; i++)
				{
					this.BackLinks[i].changeVisibility(false);
					this.FwdLinks[i].changeVisibility(false);
				}
				this.NextLink.changeVisibility(false);
				this.LastPageLink.changeVisibility(false);
				this.CurrentPageMarker.Visible = false;
				return;
			}

			this.TotalRowsDisplay.InnerText = $"{this.TotalChildren.ToString()} {((this.TotalChildren == 1) ? m_strings.GetString("STR_ENTRY") : m_strings.GetString("STR_ENTRIES"))}";

			// MaxLength 0 shows everything on one page, so every navigation link and the page
			// marker are hidden.
			if (this.MaxLength < 1)
			{
				this.FirstPageLink.changeVisibility(false);
				this.PrevLink.changeVisibility(false);
				foreach (PageableJumpContainer ReversePagingLink in this.BackLinks)
					ReversePagingLink.changeVisibility(false);
				this.CurrentPageMarker.Visible = false;
				foreach (PageableJumpContainer ForwardPagingLink in this.FwdLinks)
					ForwardPagingLink.changeVisibility(false);
				this.NextLink.changeVisibility(false);
				this.LastPageLink.changeVisibility(false);
				return;
			}

			// BaseUrl is used as a format string whose {0} takes a start index. With the default
			// empty BaseUrl, every href is empty.
			string UrlFormat = this.BaseUrl;
			// Page numbers start at 1. StartIndex 51 with MaxLength 25 is page 3, and 60 entries
			// make ceil(60/25) = 3 pages.
			int CurrentPage = ((this.StartIndex - 1) / this.MaxLength) + 1;

			this.PageXofY.InnerText = m_strings.GetString("STR_PAGE_NUM_CAPTION_1") + CurrentPage.ToString() + m_strings.GetString("STR_PAGE_NUM_CAPTION_2") + ((int)Math.Ceiling((double)this.TotalChildren / (double)this.MaxLength)).ToString();

			this.FirstPageLink.changeVisibility(this.StartIndex > 1);
			this.FirstPageLink.changeLink(String.Format(UrlFormat, "1", ""));

			this.PrevLink.changeVisibility(this.StartIndex > 1);
			this.PrevLink.changeLink(String.Format(UrlFormat, (this.StartIndex - this.MaxLength)));

			for (int CurrentLink = 0; CurrentLink < PageableList.NUM_BACK_FWD_LINKS; CurrentLink++)
			{
				// Back link k, for page CurrentPage-k-1, shows only if that page exists. From
				// StartIndex 51 at 25 per page, pages 2 and 1 show but not page 0, since 51 > 51
				// fails. Forward link k shows only if page CurrentPage+k+1 holds at least one
				// entry.
				this.BackLinks[CurrentLink].changeVisibility(this.StartIndex > ((CurrentLink * this.MaxLength) + 1));
				this.FwdLinks[CurrentLink].changeVisibility(this.StartIndex + this.ChildrenDisplayed <= this.TotalChildren - (CurrentLink * this.MaxLength));
				this.BackLinks[CurrentLink].changeText(Convert.ToString(CurrentPage - (CurrentLink + 1)), m_strings);
				this.BackLinks[CurrentLink].changeLink(String.Format(UrlFormat, this.StartIndex - ((CurrentLink + 1) * this.MaxLength)));
				this.FwdLinks[CurrentLink].changeText(Convert.ToString(CurrentPage + (CurrentLink + 1)), m_strings);
				this.FwdLinks[CurrentLink].changeLink(String.Format(UrlFormat, this.StartIndex + ((CurrentLink + 1) * this.MaxLength)));
			}

			// Next and Last show while rows remain past the current window; for example, 60
			// entries with StartIndex 26 and 25 shown gives 51 <= 60.
			this.NextLink.changeVisibility(this.StartIndex + this.ChildrenDisplayed <= this.TotalChildren);
			this.NextLink.changeLink(String.Format(UrlFormat, (this.StartIndex + this.MaxLength)));

			this.LastPageLink.changeVisibility(this.StartIndex + this.ChildrenDisplayed <= this.TotalChildren);
			this.LastPageLink.changeLink(String.Format(UrlFormat, (((this.TotalChildren - 1) / this.MaxLength) * this.MaxLength + 1).ToString()));

			// The current-page marker appears only when there is more than one page, that is, when
			// a previous or next link is visible.
			this.CurrentPageMarker.Visible = this.PrevLink.isVisible() | this.NextLink.isVisible();
			this.CurrentPageMarker.InnerText = CurrentPage.ToString();
		}

		internal virtual void Initialize()
		{
			return;
		}

		/// <summary>
		/// Pairs the wrapper div with its anchor: visibility is set on the wrapper, while text,
		/// title and href go on the anchor.
		/// </summary>
		protected class PageableJumpContainer
		{
			public HtmlGenericControl Container;
			public HtmlAnchor Link;

			public PageableJumpContainer(HtmlGenericControl container, HtmlAnchor link)
			{
				this.Container = container;
				this.Link = link;
			}

			public void setPreviousLink (Internationalizer strings)
			{
				// Appends to the existing class, so the shared PageableListJumpToPageLink style
				// set in CreateAndAddPageLink is kept.
				this.Link.Attributes["class"] = this.Link.Attributes["class"] + " PageableListPrevPageLink";
				this.Link.Attributes["title"] = strings.GetString("STR_PREVIOUS_PAGE");
			}

			public void setNextLink (Internationalizer strings)
			{
				this.Link.Attributes["class"] = this.Link.Attributes["class"] + " PageableListNextPageLink";
				this.Link.Attributes["title"] = strings.GetString("STR_NEXT_PAGE");
			}

			public void setFirstPageLink (Internationalizer strings)
			{
				this.Link.Attributes["class"] = this.Link.Attributes["class"] + " FirstPageLink";
				this.Link.InnerText = strings.GetString("STR_FIRST");
				this.Link.Attributes["title"] = strings.GetString("STR_FIRST");
			}

			public void setLastPageLink (Internationalizer strings)
			{
				this.Link.Attributes["class"] = this.Link.Attributes["class"] + " LastPageLink";
				this.Link.InnerText = strings.GetString("STR_LAST");
				this.Link.Attributes["title"] = strings.GetString("STR_LAST");
			}

			public void changeVisibility(bool visible)
			{
				if (visible)
				{
					this.Container.Visible = true;
				}
				else
				{
					this.Container.Visible = false;
				}
			}

			public bool isVisible()
			{
				return this.Container.Visible;
			}

			public void changeLink(string url)
			{
				this.Link.HRef = url;
			}

			public void changeText(string text, Internationalizer strings)
			{
				this.Link.InnerText = text;
				// The tooltip is the localized page-label format with the page number filled in.
				this.Link.Attributes["title"] = string.Format(strings.GetString("STR_PAGE_NUMBER_LABEL"),text);
			}
		}

		#region Properties
		protected int ChildrenDisplayed
		{
			// This is an unboxing cast, so reading before LoadAndDisplayChildren or LoadViewState
			// has stored a value throws.
			get { return ((int)this.ViewState["ChildrenDisplayed"]); }
			set { this.ViewState["ChildrenDisplayed"] = value; }
		}

		public int ChildCount { get { return this.TotalChildren; } }

		protected int TotalChildren
		{
			// Same precondition as ChildrenDisplayed: a value must have been stored before it is
			// read.
			get { return ((int)this.ViewState["TotalChildren"]); }
			set { this.ViewState["TotalChildren"] = value; }
		}

		public string BaseUrl
		{
			get { return (this.ViewState["BaseUrl"] == null) ? "" : (string)this.ViewState["BaseUrl"]; }
			set { this.ViewState["BaseUrl"] = value; }
		}

		[System.ComponentModel.Category("List")]
		public int StartIndex
		{
			// Defaults to 1. Setting it stores the value, raises StartIndexChanged, and reloads
			// the rows only when RetrieveChildren is true.
			get { return ((this.ViewState["StartIndex"] == null) ? 1 : (int)this.ViewState["StartIndex"]); }
			set
			{
				this.ViewState["StartIndex"] = value;
				this.OnStartIndexChanged(new EventArgs());
				if (this.RetrieveChildren)
					this.LoadAndDisplayChildren();
			}
		}

		/// <summary>
		/// Maximum number of rows to show at a time. 0 indicates show all
		/// </summary>
		[System.ComponentModel.Category("List"),
		System.ComponentModel.DefaultValue(25)]
		public int MaxLength
		{
			get { return ((this.ViewState["MaxLength"] == null) ? 25 : (int)this.ViewState["MaxLength"]); }

			set
			{
				// The first assignment never reloads; later ones reload only when the value
				// actually changes.
				bool ValueChanged = false;
				//if we are not initializing the value, and it is different, then we will need to retrieve children next time
				if (this.ViewState["MaxLength"] != null)
					ValueChanged = ((int)this.ViewState["MaxLength"] != value);

				this.ViewState["MaxLength"] = value;
				if (ValueChanged)
				{
					this.LoadAndDisplayChildren();
				}				
			}
		}

		[System.ComponentModel.Category("List"),
		System.ComponentModel.DefaultValue(false)]
		public bool ShowDownloadEdocButton
		{
			// This and the following flags only store and return view-state values with their
			// stated defaults; this class does not read them itself.
			get { return ((this.ViewState["ShowDownloadEdocButton"] == null) ? false : (bool)this.ViewState["ShowDownloadEdocButton"]); }
			set { this.ViewState["ShowDownloadEdocButton"] = value; }
		}

		[System.ComponentModel.Category("Selection"),
		System.ComponentModel.DefaultValue(false)]
		public bool UsePostbackSelection
		{
			get { return ((this.ViewState["UsePostbackSelection"] == null) ? false : (bool)this.ViewState["UsePostbackSelection"]); }
			set { this.ViewState["UsePostbackSelection"] = value; }
		}

		/// <summary>
		/// Optional feature to use epeek to view children entries
		/// </summary>
		[System.ComponentModel.Category("Selection"),
		System.ComponentModel.DefaultValue(true)]
		public bool UseNativeViewerEdoc
		{
			get { return ((this.ViewState["UseNativeViewerEdoc"] == null) ? true : (bool)this.ViewState["UseNativeViewerEdoc"]); }
			set { this.ViewState["UseNativeViewerEdoc"] = value; }
		}

		/// <summary>
		/// Optional feature to use epeek to view children entries that are pdfs
		/// </summary>
		[System.ComponentModel.Category("Selection"),
		System.ComponentModel.DefaultValue(true)]
		public bool UseNativeViewerPdf
		{
			get { return ((this.ViewState["UseNativeViewerPdf"] == null) ? true : (bool)this.ViewState["UseNativeViewerPdf"]); }
			set { this.ViewState["UseNativeViewerPdf"] = value; }
		}

		/// <summary>
		/// Should be set to the id of the control on the same page to select this control. Set to empty string for no update target
		/// </summary>
		[System.ComponentModel.Category("Selection"),
		System.ComponentModel.DefaultValue("")]
		public string Target
		{
			get { return ((this.ViewState["Target"] == null) ? "" : (string)this.ViewState["Target"]); }
			set { this.ViewState["Target"] = value; }
		}
		#endregion
	}
}
