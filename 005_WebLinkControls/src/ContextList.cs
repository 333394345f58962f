/*
 * Shows where a search matched inside one document: ContextList loads the context hits for one
 * document of a search and hands each hit to a ContextRow, which renders the line with up to two
 * highlighted spans inside a link to the document viewer. SetDocumentID must be called first. It
 * stores the search handle and document id in view state and resets scrolling. GetObjectListing
 * later fetches the listing and caches it, replacing it when the document id changes.
 * ContextListDesigner supplies a fixed placeholder table at design time.
 */
namespace WebLinkControls
{
	using System;
	using System.ComponentModel;
    using System.ComponentModel.Design;
	using System.Drawing;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
    using System.Web.UI.Design;
   	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
    using Obnevio.RepositoryAccess;
    using Util;
	using WebLinkCommon;
	using WLConfigUtility;

    // Derived from Designer class to display a placeholder design-time view of the control
    public sealed class ContextListDesigner : ScrollDesigner 
    {
		/// <summary>
		/// Builds a sample table with Size identical placeholder rows between a Previous and a Next
		/// link; for example, Size 2 gives four rows in all.
		/// </summary>
		private string RenderBranch(int Size)
		{
			string result;

			result = @"<table><tbody><tr><td><a href=set>Previous</a></td></tr>";
			for(int x = 0; x < Size; x++)
			{
				result += @"<tr><td><nobr>Page 1: context <span class=ContextHitWord>hit word</span> context <span class=ContextHitWord>hit word</span> context</nobr></td>";

				result += @"</tr>";
			}

			result += @"<tr><td><a href=set>Next</a></td></tr></tbody></table>";
			return result;
		}

        public override string GetDesignTimeHtml()
        {
			// Component is the ContextList being designed; its MaxLength decides how many
			// placeholder rows appear.
			ContextList cl = (ContextList)Component;

			return RenderOpenTag() + RenderBranch(cl.MaxLength) + RenderCloseTag();
        }
    }

    /// <summary>
    /// Displays which strings in a document fulfilled a search query
    /// </summary>
    [ToolboxData("<{0}:ContextList runat=server></{0}:ContextList>")]
    [System.ComponentModel.Designer(typeof(ContextListDesigner), typeof(IDesigner))]
	public sealed class ContextList : TabularList
	{
		// The search object
		private Search m_Search;

		//The physical listing of context hits
		public ContextHitListing Listing;

        /// <summary>
        /// Raises SelectedHit only when at least one handler is subscribed.
        /// </summary>
        private void OnSelectedHit(SelectedHitEventArgs args)
        {
            if (this.SelectedHit != null)
            {
                this.SelectedHit(this, args);
            }
        }

        public event SelectedHitHandler SelectedHit;
        public delegate void SelectedHitHandler(object sender, SelectedHitEventArgs args);

        /// <summary>
        /// Make the control for a single child
        /// </summary>
        /// <returns></returns>
		internal override PageableRow InstantiateChild()
		{
			// Each listing entry gets its own ContextRow, and SetInitialRowValues fills in its
			// values afterwards.
			ContextRow cr = new ContextRow();
	
			return cr;
		}

		internal override void SetInitialRowValues(PageableRow ChildRow, object Listing, int ListingIndex)
		{
			base.SetInitialRowValues(ChildRow, Listing, ListingIndex);
			ContextRow cr = (ContextRow)ChildRow;
			// Listing here is the parameter, the object returned by GetObjectListing; it hides the
			// field of the same name.
			ContextHit hit = ((ContextHitListing)Listing).GetContextHit(ListingIndex);

			// Every row gets the same document id and search handle, which go into its viewer
			// link; the other values come from the hit.
			cr.EntryId = DocumentIDToDisplay;
			cr.SearchId = SearchHandle;
			cr.PageNumber = hit.PageNumber;
			cr.ContextLine = hit.Context;
			cr.Offset1 = hit.Highlight1Offset;
			cr.Offset2 = hit.Highlight2Offset;
			cr.Len1 = hit.Highlight1Length;
			cr.Len2 = hit.Highlight2Length;
			cr.Offset = hit.PageOffset;
		}

        private int DocumentIDToDisplay
        {
            // Unboxing throws when the key was never set, which is why SetDocumentID reads it
            // inside a try.
            get { return (int)this.ViewState["DocumentID"]; }
            set { this.ViewState["DocumentID"] = value; }
        }

        [Browsable(false)]
        public string SearchHandle
        {
            get
            {
                // Returns empty rather than null before any search is stored, so GetObjectListing
                // can compare the result with string.Empty.
                if (this.ViewState["SearchHandle"] == null)
                {
                    return string.Empty;
                }
                return (string)this.ViewState["SearchHandle"];
            }
        }

        /// <summary>
        /// Disposes the cached listing if there is one.
        /// </summary>
        public void Close(string searchHandle)
        {
            if (Listing != null)
            {
                Listing.Dispose();
            }
        }

		public void SetDocumentID(int DocumentID, Search Search)
		{
			int LastEntryId;

            // The Search object is held only in a field for this request; on later postbacks only
            // the handle survives in view state, and GetObjectListing reloads the search from it.
            this.m_Search = Search;
            if (this.m_Search != null)
            {
                this.ViewState["SearchHandle"] = Search.SearchUuid;
            }
            else
            {
                this.ViewState["SearchHandle"] = string.Empty;
            }

			// Stays 0 when no earlier id exists, because the first read throws on unboxing and the
			// exception is swallowed; as a result, any non-zero new id counts as a change.
			LastEntryId = 0;
            try
            {
                LastEntryId = DocumentIDToDisplay;
            }
            catch
            {
            }
			DocumentIDToDisplay = DocumentID;
			Initialize();

            // If this is a new set of scrolling entries, jump to the top, otherwise,
            // remember the offset
			if(LastEntryId != DocumentIDToDisplay)
				StartIndex = 1;
			ResetScrolling();

            // If we're not supposed to retrieve any children, clear the list
			if(!RetrieveChildren)
			{
				TotalChildren = 0;
				ChildrenDisplayed = 0;
				EnsureChildControls();
			}
		}

		/// <summary>
		/// Overridden with an empty body, so selecting a row triggers nothing in this list.
		/// </summary>
		protected override void Child_Selected(object sender, EventArgs e)
		{
		}

		// Control logic
		protected override object GetObjectListing()
		{
			// A cached listing for another document is disposed and dropped so that a fresh one is
			// fetched below.
			if((Listing != null) && (Listing.EntryId != DocumentIDToDisplay))
			{
				Listing.Dispose();
				Listing = null;
			}

			if(Listing == null)
			{
				// Without a search handle, or with document id 0, there is nothing to query, so no
				// listing is returned.
				if((SearchHandle == string.Empty) || (DocumentIDToDisplay == 0))
				{
					return null;
				}

                if (m_Search == null)
                {
                    // On postbacks m_Search is null, so the search is loaded again from the Guid
                    // kept in view state; Guid.Parse throws on a malformed handle.
                    m_Search = Search.Get(Guid.Parse(SearchHandle), m_Connection.Session);
                }

				try
				{
					Listing = m_Search.GetContextHitListing(DocumentIDToDisplay, 100);
				}
				catch(ObnevioRepositoryException e)
				{
                    // A dropped connection is reported through OnDisconnected before the error
                    // code is checked.
                    if (LFError.IsDisconnected(e))
                    {
                        OnDisconnected(new EventArgs());
                    }
					// For this code null is returned, so the list shows nothing and no alert or
					// log entry is produced.
					if(e.ErrorCode == 9245)		// CErrorRec::kErrorNoHitsForEntry
					{
						return null;
					}
					else
					{
						// Other failures show a browser alert, with the message escaped for a
						// JavaScript string, and are logged; Listing stays null, so null is
						// returned.
						Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + e.Message.JSEscape() + "\");</script>"));
						WLConfigUtility.Logger.WriteLogEntry(e, WLLogLevel.Error);
					}
				}
				catch(Exception e)
				{
					Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + e.Message.JSEscape() + "\");</script>"));
					WLConfigUtility.Logger.WriteLogEntry(e, WLLogLevel.Error);
				}
			}
			// Either the cached listing, a newly fetched one, or null after a failure.
			return Listing;
		}
	}

    /// <summary>
    /// This is an single context string
    /// </summary>
	internal class ContextRow : PageableRow
	{
		/// <summary>
		/// Every row value lives in view state, so it survives postbacks without fetching the
		/// listing again; the int getters throw if read before being set.
		/// </summary>
		internal string SearchId
		{
			get { return (string)ViewState["SearchId"]; }
			set { ViewState["SearchId"] = value; }
		}

		internal int EntryId
		{
			get { return (int)ViewState["Entryid"]; }
			set { ViewState["Entryid"] = value; }
		}

		internal string ContextLine
		{
			get { return (string)ViewState["ContextLine"]; }
			set { ViewState["ContextLine"] = value; }
		}

		internal int PageNumber
		{
			get { return (int)ViewState["PageNumber"]; }
			set { ViewState["PageNumber"] = value; }
		}

		internal int Offset
		{
			get { return (int)ViewState["Offset"]; }
			set { ViewState["Offset"] = value; }
		}

		internal int Offset1
		{
			get { return (int)ViewState["Offset1"]; }
			set { ViewState["Offset1"] = value; }
		}

		internal int Offset2
		{
			get { return (int)ViewState["Offset2"]; }
			set { ViewState["Offset2"] = value; }
		}

		internal int Len1
		{
			get { return (int)ViewState["Len1"]; }
			set { ViewState["Len1"] = value; }
		}

		internal int Len2
		{
			get { return (int)ViewState["Len2"]; }
			set { ViewState["Len2"] = value; }
		}

        protected override bool ShowRowInOnLoad
        {
            get
            {
                return false;
            }
        }
        
		// UI
		private HtmlGenericControl ContextPrefix1Text;
		private HtmlGenericControl PageNumberText;
		private HtmlGenericControl ContextPrefix2Text;
		private HtmlGenericControl Sec1, Sec2, Sec3, Sec4, Sec5;

        /// <summary>
        /// The two prefix spans are created here because DisplayStrings in OnLoad sets their text
        /// whether or not ShowRow has built the rest of the row.
        /// </summary>
        internal ContextRow()
        {
			ContextPrefix1Text = new HtmlGenericControl( "span" );
			ContextPrefix2Text = new HtmlGenericControl( "span" );
		}

        internal override bool ShowRow()
		{
			// The row structure is built once per instance; later calls only refresh the text of
			// the spans.
			if(DisplayRow == null)
			{
				DisplayRow = new HtmlTableRow();
				// The generated cells keep no view state, because their content is rebuilt from
				// the stored properties.
				DisplayRow.EnableViewState = false;
				HtmlTableCell td = new HtmlTableCell();
				HtmlGenericControl nobr = new HtmlGenericControl("nobr");
				HtmlAnchor ContextLink = new HtmlAnchor();
				td.Attributes["class"] = "ContextHitLine";

				PageNumberText = new HtmlGenericControl( "span" );
				Sec1 = new HtmlGenericControl( "span" );
				Sec2 = new HtmlGenericControl( "span" );
				Sec3 = new HtmlGenericControl( "span" );
				Sec4 = new HtmlGenericControl( "span" );
				Sec5 = new HtmlGenericControl( "span" );

				DisplayRow.Cells.Add(td);
				td.Controls.Add(nobr);
				nobr.Controls.Add(ContextLink);
				ContextLink.Controls.Add(ContextPrefix1Text);
				ContextLink.Controls.Add(PageNumberText);
				ContextLink.Controls.Add(ContextPrefix2Text);
				ContextLink.Controls.Add(Sec1);
				ContextLink.Controls.Add(Sec2);
				ContextLink.Controls.Add(Sec3);
				ContextLink.Controls.Add(Sec4);
				ContextLink.Controls.Add(Sec5);
				// The link opens the document viewer at the hit's page and carries the search id.
				ContextLink.HRef=string.Format("DocView.aspx?id={0}&page={1}&searchid={2}", EntryId, PageNumber, SearchId);

				Controls.Add(DisplayRow);
			}

			// The line is split from its end, with the second highlight cut off first, so the
			// first highlight's offsets, counted from the line start, stay valid. For "abc WORD
			// def" with Offset2 4 and Len2 4, Sec5 gets " def", Sec4 gets "WORD", and "abc " is
			// left.
			string s;
			s = ContextLine;
			// The test is strict, so a highlight that reaches the very end of the line is not
			// separated and stays in the plain text.
			if(Len2>0 && Offset2+Len2 < s.Length)
			{
				Sec5.InnerText = s.Substring(Offset2+Len2);
				s = s.Substring(0, Offset2+Len2);
				Sec4.InnerText = s.Substring(Offset2);
				Sec4.Attributes.Add("class", "ContextHitWord");
				s = s.Substring(0, Offset2);
			}
			else
			{
				Sec5.InnerText = "";
				Sec4.InnerText = "";
			}
			// The same split is applied to what remains, for the first highlight.
			if(Len1>0 && Offset1+Len1 < s.Length)
			{
				Sec3.InnerText = s.Substring(Offset1+Len1);
				s = s.Substring(0, Offset1+Len1);
				Sec2.InnerText = s.Substring(Offset1);
				Sec2.Attributes.Add("class", "ContextHitWord");
				s = s.Substring(0, Offset1);
			}
			else
			{
				Sec2.InnerText = "";
				Sec1.InnerText = "";
			}
			// Sec1 always gets whatever text comes before the first split, or the whole remainder
			// when no split applied.
			Sec1.InnerText = s;

			PageNumberText.InnerText = PageNumber.ToString();

			return true;
		}

		protected override void  OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			DisplayStrings();
		}

		void DisplayStrings()
		{
            // The prefix texts are looked up by key in m_strings, the localized string table.
            ContextPrefix1Text.InnerText = this.m_strings.GetString("STR_CONTEXT_PREFIX_1");	
			ContextPrefix2Text.InnerText = this.m_strings.GetString("STR_CONTEXT_PREFIX_2");
		}

		private void ContextLink_ServerClick(object sender, EventArgs e)
		{
			OnSelected(new EventArgs());
		}
	}
}
