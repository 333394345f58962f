using System;
using System.Collections;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using SortDirection = Obnevio.RepositoryAccess.SortDirection;

namespace WebLinkControls
{
    /// <summary>
    /// Search results as a grid: one row per result with the columns the user chose, sorted by
    /// clicking a column header and paged like the folder browser. The search is kept by
    /// SearchResultsBrowserBase (its handle in view state, the search in the connection's open
    /// search cache), so paging and sorting on a postback list the same search again.
    /// </summary>
    [ToolboxData("<{0}:SearchResultsBrowser runat=server></{0}:SearchResultsBrowser>"),
    Designer(typeof(DocumentBrowserDesigner))]
    public sealed class SearchResultsBrowser : EntryList, ISearchResultsBrowser
    {
        EntrySorter m_EntrySorter;
        private SearchResultsBrowserBase m_searchBase;
        private SearchResultListing m_Listing;
        private HtmlGenericControl m_SummaryDiv;
        private Boolean? m_allowImageEnable = null;
        private Boolean? m_GridViewEnabled = null;
        /// <summary>
        /// Set when a search is assigned on this request, so a single result is opened only then.
        /// </summary>
        private bool m_SearchAssigned = false;

        public SearchResultsBrowser() : base()
        {
            // The search helper keeps its state in this control's view state.
            m_searchBase = new SearchResultsBrowserBase(ViewState);
            m_searchBase.SearchExpiration = 30;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // The pages hide the browser they do not use; only the shown one keeps its search
            // alive in the open search cache.
            if (Visible)
            {
                m_searchBase.OnLoad();
            }
        }

        public override WLConnection Connection
        {
            get
            {
                return base.Connection;
            }
            set
            {
                base.Connection = value;
                m_searchBase.Connection = value;
            }
        }

        /// <summary>
        /// The pages show this grid in place of the list of results only while it is enabled. The
        /// virtual directory turns the grid on per page: the welcome page, the custom search page
        /// and the search page each have their own setting, all off by default.
        /// </summary>
        public override bool Enabled
        {
            get
            {
                if (!base.Enabled)
                {
                    return false;
                }
                if (!m_GridViewEnabled.HasValue)
                {
                    m_GridViewEnabled = false;
                    try
                    {
                        WLVirtualDirectory vdir;
                        WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);
                        if (vdir != null)
                        {
                            // e.g. "~/Welcome.aspx" gives "Welcome"
                            string pageName = System.IO.Path.GetFileNameWithoutExtension(Page.AppRelativeVirtualPath);
                            if (pageName.StartsWith("Welcome", StringComparison.OrdinalIgnoreCase))
                                m_GridViewEnabled = vdir.EnableWelcomeGridView;
                            else if (pageName.StartsWith("CustomSearch", StringComparison.OrdinalIgnoreCase))
                                m_GridViewEnabled = vdir.EnableCustomSearchGridView;
                            else
                                m_GridViewEnabled = vdir.EnableSearchGridView;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLogEntry(ex, WLLogLevel.Warning);
                    }
                }
                return m_GridViewEnabled.Value;
            }
            set
            {
                base.Enabled = value;
            }
        }

        internal override bool ShowTotal
        {
            get
            {
                return true;
            }
        }

        internal override PageableRow InstantiateChild()
        {
            return new DocumentBrowserRow();
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            DisplayDiv.Attributes["class"] = "DocumentBrowserDisplayDiv";

            m_SummaryDiv = new HtmlGenericControl("div");
            m_SummaryDiv.Attributes["class"] = "SearchResultsSummary";
            DisplayDiv.Controls.AddAt(0, m_SummaryDiv);

            m_EntrySorter = new EntrySorter(this);
            // Without a sort set on this control, the sorter keeps the search results sort of the
            // virtual directory, which it reads itself.
            if (ViewState["DefaultSortColumn"] != null)
                m_EntrySorter.DefaultSortColumn = DefaultSortColumn;
            if (ViewState["DefaultSortDirection"] != null)
                m_EntrySorter.DefaultSortDirection = DefaultSortDirection;
            m_EntrySorter.DefaultSortField = DefaultSortField;

            DisplayTHead.Controls.Add(m_EntrySorter);
        }

        protected override void StyleDisplayTable(HtmlGenericControl DisplayTable)
        {
            base.StyleDisplayTable(DisplayTable);
            DisplayTable.Attributes["class"] = "DocumentBrowserDisplayTable";
            DisplayTable.Attributes["cellspacing"] = "0";
        }

        protected override void SetListingParams(EntryListingBaseSettings Params)
        {
            //let sorter handle sorting params
            m_EntrySorter.PrepareListingParams(Params);
            base.SetListingParams(Params);
        }

        internal override void SetInitialRowValues(PageableRow ChildRow, Object Listing, int ListingIndex)
        {
            // The rows' document links carry the search.
            SetInitialRowValues(ChildRow, Listing, ListingIndex, SearchHandle);

            m_EntrySorter.InitializeChildRow((DocumentBrowserRow)ChildRow, (EntryListingBase)Listing, ListingIndex);
        }

        protected override int GetChildCountFromListing(object Listing)
        {
            return ((EntryListingBase)Listing).RowCount;
        }

        /// <summary>
        /// The listing is opened once per request and dropped by Reopen, when the search, the
        /// columns or the sort change.
        /// </summary>
        protected override object GetObjectListing()
        {
            try
            {
                Search search = Search;
                if (search == null)
                {
                    return null;
                }
                if (m_Listing == null)
                {
                    SearchListingSettings settings = new SearchListingSettings();
                    SetListingParams(settings);

                    settings.AddColumn(SystemColumn.EntryName);
                    settings.AddColumn(SystemColumn.EntryType);
                    settings.OmitOldVersions = Connection.ShowLatestVersionOnly;

                    m_Listing = search.GetResultListing(settings);
                }
                return m_Listing;
            }
            catch (ObnevioRepositoryException leex)
            {
                if (LFError.IsDisconnected(leex))
                {
                    OnDisconnected(new EventArgs());
                }
                this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(leex.Message) + "\");</script>"));
                Logger.WriteLogEntry(leex, WLLogLevel.WARNING);
                return null;
            }
            catch (Exception e)
            {
                this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(e.Message) + "\");</script>"));
                Logger.WriteLogEntry(e, WLLogLevel.WARNING);
                return null;
            }
        }

        public override void Reopen()
        {
            m_Listing = null;
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // A search just run that finds one entry opens it: folders in the browser, everything
            // else in the document viewer.
            if (m_SearchAssigned && AllowImageEnable && ViewState["TotalChildren"] != null && TotalChildren == 1 && ChildContainer.Controls.Count == 1)
            {
                int id = ((DocumentBrowserRow)ChildContainer.Controls[0]).EntryID;
                EntryInfo entry = Connection.OpenEntries.GetEntry(id, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                if (entry.EntryType == EntryType.Folder || entry.EntryType == EntryType.Shortcut)
                    Page.Response.Redirect(string.Format("~/Browse.aspx?id={0}&{1}", entry.Id, Connection.DbOrRepoParam));
                else
                    Page.Response.Redirect(string.Format("~/DocView.aspx?id={0}&{1}", entry.Id, Connection.DbOrRepoParam));
                return;
            }

            m_SummaryDiv.InnerText = Summary;
            m_SummaryDiv.Visible = !string.IsNullOrEmpty(Summary);

            for (int i = 0; i < this.ChildContainer.Controls.Count; ++i)
            {
                PageableRow row = (PageableRow)ChildContainer.Controls[i];
                // Odd-indexed rows get the alternate style appended after the rows' own classes.
                if (i % 2 != 0)
                {
                    row.DisplayRow.Attributes["class"] += " DocumentBrowserAlternateRow";
                }
            }
        }

        #region ISearchResultsBrowser

        [Browsable(false)]
        public Search Search
        {
            get
            {
                return m_searchBase.Search;
            }
            set
            {
                m_searchBase.Search = value;
                m_Listing = null;
                m_SearchAssigned = (value != null);

                // Written directly: the StartIndex setter would raise StartIndexChanged, which the
                // pages answer by storing the start index of the search they are restoring.
                ViewState["StartIndex"] = 1;
                ResetScrolling();
                LoadAndDisplayChildren();
            }
        }

        [Browsable(false)]
        public string SearchHandle
        {
            get { return m_searchBase.SearchHandle; }
        }

        /// <summary>
        /// Shown above the results.
        /// </summary>
        public string Summary
        {
            get
            {
                return ViewState["Summary"] as string;
            }
            set
            {
                ViewState["Summary"] = value;
            }
        }

        public new int ChunkSize
        {
            get { return base.ChunkSize; }
            set { base.ChunkSize = value; }
        }

        [Browsable(false)]
        public ArrayList Columns
        {
            set
            {
                EnsureChildControls();
                // The list is cloned so that the caller's list is not changed by the mapping and
                // reordering below.
                ArrayList columns = (ArrayList)value.Clone();

                // String entries are matched against the translated column names and replaced by
                // their column type. Strings that match nothing stay as strings (field names).
                for (int i = 0; i < columns.Count; i++)
                {
                    if (columns[i].GetType() == typeof(string))
                        foreach (ColumnDef colDef in ColumnDefs.AllColumnsUntranslated)
                            if (object.Equals(columns[i], m_strings.GetString(colDef.Name)))
                                columns[i] = colDef.Type;
                }

                if (columns.Contains(SystemColumn.Accessed))
                    columns.Remove(SystemColumn.Accessed);

                //Ensure that ID is first and is not repeated twice
                if (columns.IndexOf(SystemColumn.Id) > 0)
                    columns.Remove(SystemColumn.Id);
                if (columns.IndexOf(SystemColumn.Id) < 0)
                    columns.Insert(0, SystemColumn.Id);

                // The sorter stores the columns, reopens the listing and shows the rows again.
                m_EntrySorter.Columns = columns;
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
                ViewState["DefaultSortField"] = value;
            }
        }

        [Category("List"), DefaultValue(SystemColumn.RelevanceRanking)]
        public SystemColumn DefaultSortColumn
        {
            get
            {
                if (ViewState["DefaultSortColumn"] == null)
                    return SystemColumn.RelevanceRanking;
                return (SystemColumn)ViewState["DefaultSortColumn"];
            }
            set
            {
                ViewState["DefaultSortColumn"] = value;
            }
        }

        [Category("List"), DefaultValue(SortDirection.Ascending)]
        public SortDirection DefaultSortDirection
        {
            get
            {
                if (ViewState["DefaultSortDirection"] == null)
                    return SortDirection.Ascending;
                return (SortDirection)ViewState["DefaultSortDirection"];
            }
            set
            {
                ViewState["DefaultSortDirection"] = value;
            }
        }

        /// <summary>
        /// Whether a search that finds one entry opens it; from the user's settings unless set.
        /// </summary>
        public bool AllowImageEnable
        {
            get
            {
                if (m_allowImageEnable.HasValue)
                    return m_allowImageEnable.Value;

                try
                {
                    var settings = Connection.SettingsCache.GetUserSettings(Connection);
                    // A missing setting counts as true.
                    m_allowImageEnable = UserSettings.GetBooleanValue(settings["[Search]OpenIfOneResult"], true);
                    return m_allowImageEnable.Value;
                }
                catch (Exception)
                {
                    return true;
                }
            }
            set
            {
                m_allowImageEnable = value;
            }
        }

        /// <summary>
        /// The listing index of the row whose hits were last selected.
        /// </summary>
        public int SelectedRowIndex
        {
            get
            {
                return ViewState["SelectedRowIndex"] == null ? 0 : (int)ViewState["SelectedRowIndex"];
            }
            set
            {
                ViewState["SelectedRowIndex"] = value;
            }
        }

        /// <summary>
        /// Raises SelectedHits for the row with the given listing index, if it is on the current
        /// page; the page then lists that entry's hits.
        /// </summary>
        public void SelectChildHits(int Index)
        {
            EnsureChildControls();
            int DispRow = Index - StartIndex;
            if (DispRow < 0 || DispRow >= ChildContainer.Controls.Count)
            {
                return;
            }
            EntryRow row = (EntryRow)ChildContainer.Controls[DispRow];
            SelectedRowIndex = Index;
            if (SelectedHits != null)
            {
                SelectedHits(this, new SelectedEntryEventArgs(row.EntryID, row.EntryFlags, row.LinkTo, row.Name, row.HitCount, row.Index));
            }
        }

        /// <summary>
        /// Shows an error on the row of the entry; an id that is not a number is ignored.
        /// </summary>
        public void ShowError(string id, string msg)
        {
            int entryId;
            if (int.TryParse(id, out entryId))
            {
                ShowError(entryId, msg);
            }
        }

        public event EntryList.SelectedEventHandler SelectedHits;

        private EventHandler m_Disconnected;

        event EventHandler ISearchResultsBrowser.Disconnected
        {
            add { m_Disconnected += value; }
            remove { m_Disconnected -= value; }
        }

        internal override void OnDisconnected(EventArgs args)
        {
            base.OnDisconnected(args);
            if (m_Disconnected != null)
            {
                m_Disconnected(this, args);
            }
        }

        public event SortHandler Sorted;
        internal override void OnSorted(SortEventArgs args)
        {
            if (Sorted != null)
            {
                Sorted(this, args);
            }
        }

        public delegate void SortHandler(Object sender, SortEventArgs args);

        #endregion
    }
}
