/*
 * Shows the contents of a repository folder as a sortable, pageable table and lets the user move
 * between folders. An EntrySorter built in CreateChildControls and placed in the table head holds
 * the columns, the default sort and the folder/non-folder switches. It writes its sort settings
 * into each listing request, and it fills each row. The display switches and the default sort live
 * in ViewState, while the field holding the sorter is only set once child controls exist. Choosing
 * a row may change FolderID and then raises the selected-entry event.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using System.ComponentModel;
using System.ComponentModel.Design;
using WebLinkCommon;
using System.Text;
using Web.Util;

namespace WebLinkControls
{
	[
	ToolboxData("<{0}:DocumentBrowser runat=server></{0}:DocumentBrowser>"),
	Designer(typeof(DocumentBrowserDesigner))]
	public sealed class DocumentBrowser : FolderContentsList
	{
		/// <summary>
		/// Null until CreateChildControls runs, so members that use it call EnsureChildControls
		/// first, except the Default* setters, which check for null instead.
		/// </summary>
		EntrySorter m_EntrySorter;

		/// <summary>
		/// The DefaultValue attributes below only inform the designer, so OpenFoldersInPlace gets
		/// its real starting value of true here.
		/// </summary>
		public DocumentBrowser() : base()
		{
			OpenFoldersInPlace = true;
			HasSetShowLatestVersionsOnly = false;
		}

		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
		}

        #region ViewState Members
        /// <summary>
        /// Gets or sets a boolean value for latest versions only
        /// </summary>
        private bool HasSetShowLatestVersionsOnly { get; set; }

        /// <summary>
		/// Gets or sets the content of the 'ShowLatestVersionsOnly' property.
		/// </summary>
		public bool ShowLatestVersionsOnly
		{
			get
			{
				// A value that was never stored reads as false.
				if (ViewState["ShowLatestVersionsOnly"] == null)
						return false;
				return (bool) ViewState["ShowLatestVersionsOnly"]; 
			}

			set 
			{ 
				ViewState["ShowLatestVersionsOnly"] = value; 
				// Records an explicit assignment so a later SetShowLatestVersionsOnlyFromVDir call
				// cannot override it. The flag is a plain property and not ViewState, so it starts
				// as false again on each request.
				HasSetShowLatestVersionsOnly = true;
			}
		}

        #endregion

        internal override bool ShowTotal
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Applies the given value only if ShowLatestVersionsOnly has not been assigned on this
        /// instance yet. For example, if markup sets true and this is then called with false, the
        /// value stays true.
        /// </summary>
        public void SetShowLatestVersionsOnlyFromVDir(bool value)
        {
            if (HasSetShowLatestVersionsOnly == false)
            {
                ShowLatestVersionsOnly = value;
            }
        }

        /// <summary>
        /// Rows must be DocumentBrowserRow, because SetInitialRowValues and Child_Selected cast to
        /// that type.
        /// </summary>
        internal override PageableRow InstantiateChild()
        {
            DocumentBrowserRow child = new DocumentBrowserRow();

            return child;
        }

		/// <summary>
		/// The sorter writes its sort settings first and the base class runs next. Params must
		/// really be an EntryListingSettings, or the cast below throws.
		/// </summary>
		protected override void SetListingParams(EntryListingBaseSettings Params)
		{
			//let sorter handle sorting params
			m_EntrySorter.PrepareListingParams(Params);
			base.SetListingParams (Params);

			EntryListingSettings setParams = (EntryListingSettings)Params;

			EntryTypeFilter filter = 0;
			bool shortcuts = false;


			// With both switches on, the filter stays 0 and shortcuts are included. Folders only
			// gives Folders without shortcuts, and non-folders only gives DocumentAndShortcut with
			// shortcuts. With neither switch on, the filter is 0 and shortcuts are off.
			if (m_EntrySorter.ShowFolders && m_EntrySorter.ShowNonFolders)
				shortcuts = true;
			else if (m_EntrySorter.ShowFolders)
				filter = EntryTypeFilter.Folders;
			else if (m_EntrySorter.ShowNonFolders)
			{
				filter = EntryTypeFilter.DocumentAndShortcut;
				shortcuts = true;
			}
			
			setParams.EntryFilter = filter;
			setParams.IncludeShortcuts = shortcuts;
			setParams.OmitOldVersions = ShowLatestVersionsOnly;

			// Grouping follows the user's stored setting, with false passed as the fallback.
			UserSettings CurrentUserSettings = m_Connection.SettingsCache.GetUserSettings(m_Connection);
			setParams.GroupByEntryType = UserSettings.GetBooleanValue(CurrentUserSettings["[SETTINGS]ColumnGroupedByFoldersAndDocuments"],false);
		}

		/// <summary>
		/// The sorter is built after the base, so DisplayDiv and DisplayTHead already exist. It
		/// copies the switches and the sort defaults as they stand at this moment.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls ();
			
			DisplayDiv.Attributes["class"] = "DocumentBrowserDisplayDiv";

			m_EntrySorter = new EntrySorter(this);
			
			m_EntrySorter.ShowFolders = ShowFolders;
			m_EntrySorter.ShowNonFolders = ShowNonFolders;

            // Default sort column should be more than id
			m_EntrySorter.DefaultSortColumn = DefaultSortColumn;
			m_EntrySorter.DefaultSortDirection = DefaultSortDirection;
			m_EntrySorter.DefaultSortField = DefaultSortField;

            DisplayTHead.Controls.Add(m_EntrySorter);
		}
		
		/// <summary>
        /// Sets initial row Values
		/// </summary>
		internal override void SetInitialRowValues(PageableRow ChildRow, Object Listing, int ListingIndex)
		{
            // The base values are set first, and then the sorter fills the row's columns. The
            // listing must be an EntryListingBase.
            base.SetInitialRowValues(ChildRow, Listing, ListingIndex);

            this.m_EntrySorter.InitializeChildRow((DocumentBrowserRow)ChildRow, (Obnevio.RepositoryAccess.EntryListingBase)Listing, ListingIndex);
        }

        /// <summary>
        /// EnsureChildControls guarantees the sorter exists before it is initialized. If the sorter
        /// assigned no columns, the empty list goes through the Columns setter, which makes it [Id]
        /// and reopens the folder.
        /// </summary>
        internal override void Initialize()
        {
            base.Initialize();

            this.EnsureChildControls();

            this.m_EntrySorter.Initialize();

            // check if we assigned any columns, if not, then
            if(this.m_EntrySorter.AssignedColumns == false)
            {
                // this should ensure that the setter gets fired
                // to reset from defaults    
                this.Columns = new ArrayList();
            }

        }

        /// <summary>
        /// Reads the row's values before any navigation, so the event reports the row that was
        /// chosen. The event is raised in every case.
        /// </summary>
        protected override void Child_Selected(object sender, EventArgs e)
        {
            DocumentBrowserRow row = (DocumentBrowserRow)sender;

            int entryID = row.EntryID;
            uint flags = row.EntryFlags;
            int linkTo = row.LinkTo;
            string name = row.Name;
            int hitCount = row.HitCount;

            int index = row.Index;

            //if row should open in place and is a folder e.g. non-folder actions are not possible in Vroot
            if ((OpenFoldersInPlace && (row.EntryFlags & 256u) != 0u)
                || (row.EntryFlags & 64u) != 0u || (row.EntryFlags & 128u) != 0u)
            {
                // A nonzero LinkTo is opened instead of the row's own EntryID.
                if (linkTo != 0)
                    FolderID = linkTo;
                else
                    FolderID = entryID;
            }
            OnSelectedEntry(new SelectedEntryEventArgs(entryID, flags, linkTo, name, hitCount, index));
		}

		/// <summary>
		/// The inline script handles the up and down arrow keys. It finds the row holding the
		/// focused link or cell and moves focus to the first visible link in the row above or
		/// below. It needs jQuery's $ on the page. Moving above the first row returns early, and
		/// moving past the last row finds nothing, so nothing is focused.
		/// </summary>
		protected override void StyleDisplayTable(HtmlGenericControl DisplayTable)
		{
			base.StyleDisplayTable (DisplayTable);
			DisplayTable.Attributes["class"] = "DocumentBrowserDisplayTable";
            DisplayTable.Attributes["cellspacing"] = "0";
            DisplayTable.Attributes["onkeydown"] = "(function(table, e) { " +
                "var keyCode = e.keyCode || e.charCode;" +
                "switch(keyCode) {" +
                "case 38:" +
                "case 40:" +
                "var currentRow;" +
                "var anchors = $(table).find('tr > td > a:focus');" +
                "if (anchors.length) currentRow = $(anchors[0]).parent().parent();" +
                "else {" +
                "var cells = $(table).find('tr > td:focus');" +
                "if (cells.length) currentRow = $(cells[0]).parent();" +
                "else return;}" +
                "var rows = $(table).find('tr');" +
                "var idx = rows.index(currentRow) + (keyCode == 38? -1 : 1);" +
                "if (idx < 0) return;" +
                "var toFocus = $(table).find('tr:eq(' + idx + ') > td > a:visible');" +
                "if (toFocus.length) $(toFocus[0]).focus();" +
                "break;" +
                "default:break;" +
                "} " +
                "})(this, event);";
        }

        /// <summary>
        /// Child controls are ensured before FolderID changes. With no stored parent, FolderID
        /// becomes 1.
        /// </summary>
        public void OpenParent()
        {
            this.EnsureChildControls();

            FolderID = ParentFolderID;
        }

        internal int ParentFolderID
        {
            get
            {
                // An unset parent reads as 1.
                if (this.ViewState["ParentFolderID"] == null)
                    return 1;
                return (int)this.ViewState["ParentFolderID"];
            }
            set
            {
                this.ViewState["ParentFolderID"] = value;
            }
        }



        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // Every child is cast to PageableRow. Odd indices (1, 3, 5) get the alternate class
            // appended after a space, which keeps any existing class.
            for (int i = 0; i < this.ChildContainer.Controls.Count; ++i)
            {
                PageableRow row = (PageableRow)ChildContainer.Controls[i];
                if (i % 2 != 0)
                {
                    row.DisplayRow.Attributes["class"] += " DocumentBrowserAlternateRow";
                }
            }
        }

        #region Public Properties
		[Category("List"), DefaultValue(true)]
		public bool OpenFoldersInPlace  { get; set; }

		/// <summary>
		/// Read only by CreateChildControls. Unlike the Default* setters, these setters do not push
		/// a new value into a sorter that already exists.
		/// </summary>
		[Category("List"), DefaultValue(true)]
		public bool ShowFolders
		{
			get
			{
				if (ViewState["ShowFolders"] == null)
					return true;
				return (bool) ViewState["ShowFolders"]; 
			}

			set { ViewState["ShowFolders"] = value; }
		}

		[Category("List"), DefaultValue(true)]
		public bool ShowNonFolders
		{
			get
			{
				if (ViewState["ShowNonFolders"] == null)
					return true;
				return (bool) ViewState["ShowNonFolders"]; 
			}

			set { ViewState["ShowNonFolders"] = value; }
		}

		[Browsable(false)]
		public ArrayList Columns
		{
		    // Write-only. The incoming list is cloned, so the caller's list is left unchanged.
		    set
		    {
				EnsureChildControls ();				
				ArrayList columns = (ArrayList)value.Clone();

				for (int i=0; i < columns.Count; i++)
				{
					// A string entry is matched against the translated name of each column
					// definition and replaced by that column's type. Unmatched strings remain as
					// they are.
					if (columns[i].GetType() == typeof(string))
						foreach (ColumnDef colDef in ColumnDefs.AllColumnsUntranslated)
							if (object.Equals(columns[i], m_strings.GetString(colDef.Name)))
								columns[i] = colDef.Type;
				}

				if (columns.Contains(SystemColumn.Accessed) 
					)
					columns.Remove (SystemColumn.Accessed);

				//Ensure that ID is first and is not repeated twice
				if (columns.IndexOf (SystemColumn.Id) > 0)
					columns.Remove (SystemColumn.Id);
				if (columns.IndexOf (SystemColumn.Id) < 0)
					columns.Insert (0, SystemColumn.Id);

				m_EntrySorter.Columns = columns;

                // if the user is somehow switching columns between folders they need to re-open the folder
				Reopen ();
			}
		}

        /// <summary>
        /// Builds the columns from the user's settings and the folder, opened from the cache with
        /// shortcuts followed. The opened entry must be a FolderInfo. Unlike the Columns setter,
        /// this does no name translation and does not remove Accessed.
        /// </summary>
        public void UseTrusteeColumnListing(int folderId)
        {
            this.EnsureChildControls();

            List<Column> columnList = new List<Column>();
            FolderInfo openFolder = (FolderInfo)m_Connection.OpenEntries.GetEntry(folderId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
            BrowserColumnListing builder = new BrowserColumnListing();
            foreach (Column column in builder.GetBrowserColumnListing(m_Connection.SettingsCache.GetUserSettings(m_Connection), openFolder))
            {
                columnList.Add(column);
            }

            ArrayList columns = new ArrayList();
            foreach (Column column in columnList)
            {
                // needs to pass the correct Columns object to the EntrySorter.Columns setter
                columns.Add(column.ToSorterObject());
            }

            // The check uses a boxed int, so it matches only entries stored as int, not as
            // SystemColumn.
            if (!columns.Contains((int)SystemColumn.Id))
            {
                columns.Insert(0, (int)SystemColumn.Id);
            }

            m_EntrySorter.Columns = columns;

            // if the user is somehow switching columns between folders they need to re-open the folder
            Reopen();
        }

		[Category("List"), DefaultValue(SystemColumn.Id)]
		public SystemColumn DefaultSortColumn
		{
			get
			{
                if (ViewState["DefaultSortColumn"] == null)
					return SystemColumn.Id;

                return (SystemColumn)ViewState["DefaultSortColumn"];
			}

			set 
			{
                ViewState["DefaultSortColumn"] = value;
				// A sorter made before this (CreateChildControls) takes the new default too.
				if (m_EntrySorter != null) m_EntrySorter.DefaultSortColumn = value;
			}
		}

		[Category("List"), DefaultValue("")]
		public string DefaultSortField
		{
			get
			{
				if (ViewState["DefaultSortField"] == null)
					return "";

				return (string)ViewState["DefaultSortField"];
			}

			set 
			{
				// Stored and passed on to an existing sorter, the same way DefaultSortColumn is.
				ViewState["DefaultSortField"] = value;
				if (m_EntrySorter != null) m_EntrySorter.DefaultSortField = value;
			}
		}

		[Category("List"), DefaultValue(Obnevio.RepositoryAccess.SortDirection.Ascending)]
		public Obnevio.RepositoryAccess.SortDirection DefaultSortDirection
		{
			get
			{
				if (ViewState["DefaultSortDirection"] == null)
					return Obnevio.RepositoryAccess.SortDirection.Ascending;

				return (Obnevio.RepositoryAccess.SortDirection)ViewState["DefaultSortDirection"];
			}

			set 
			{
				ViewState["DefaultSortDirection"] = (Obnevio.RepositoryAccess.SortDirection)value;
				// Passed on to an existing sorter, as the other defaults are.
				if (m_EntrySorter != null) m_EntrySorter.DefaultSortDirection = value;
			}
		}
		#endregion

		#region events
		public event SortHandler Sorted;
		/// <summary>
		/// Raises Sorted only when a handler is attached, with this control as the sender.
		/// </summary>
		internal override void OnSorted(SortEventArgs args)
		{
			if(Sorted != null) 
			{ 
				Sorted(this, args);
			}
		}

		public delegate void SortHandler(Object sender, SortEventArgs args);
		#endregion
	}
}
