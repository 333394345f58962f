using System;
using System.Text;
using System.Resources;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Common;
using Util;
using SortDirection = Obnevio.RepositoryAccess.SortDirection;

namespace WebLinkControls
{
    /// <summary>
    /// sub-classes need to implement RowData so that it can be used by FLVPanel
    /// </summary>
    internal abstract class EntryRow : PageableRow
    {
        /// <summary>
        /// This flag communicates whether the row should be clickable or not in the case of a non hyperlinked
        /// child entry row.
        /// </summary>
        internal bool _wholeRowClickable = true;
        /// <summary>
        /// Empty means no search context; ShowRow appends a searchid query parameter to document
        /// links only when this is non-empty.
        /// </summary>
        private string searchUUID = string.Empty;
        public EntryRow()
        {

        }

        public string SearchUUID
        {
            get { return searchUUID; }
            set { searchUUID = value; }
        }

        /// <summary>
        /// Sets the localized icon text before rendering
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPreRender(EventArgs e)
        {
            // The base runs first so this label text is set after any work done there.
            base.OnPreRender(e);
            if (null != IconText)
                IconText.InnerText = this.m_strings.GetString("STR_ICON");
        }


        #region UI Controls

        #region Child Controls

        protected HtmlTableCell NameCell = null;
        internal HtmlAnchor NameLink = null;
        internal HtmlImage NameIcon = null;
        internal HtmlButton NameButton = null;
        internal HtmlGenericControl NameText = null;

        private HtmlGenericControl IconText = null;

        private HtmlGenericControl ErrorText = null;

        private System.EventHandler PostbackEventHandler;


        /// <summary>
        /// Create the necessary Child contorols that are always common to EntryRows
        /// </summary>
        internal virtual void AddCells()
        {
            // create the base controls
            NameCell = new HtmlTableCell();

            NameLink = new HtmlAnchor();
            NameButton = new HtmlButton();
            NameText = new HtmlGenericControl("span");
            NameIcon = new HtmlImage();

            IconText = new HtmlGenericControl("span");

            ErrorText = new HtmlGenericControl("span");

            //create by default in case it's needed later on
            HtmlGenericControl SubContainer = new HtmlGenericControl("nobr");

            ErrorText.Attributes["class"] = "DocumentBrowserError";
            IconText.Attributes["class"] = "EntryRowIconText";
            NameLink.Attributes["class"] = "DocumentBrowserNameLink";
            // The button stays hidden; it only exists as the postback target that NameLink's
            // javascript href and the row's double-click fire when the list uses postback
            // selection.
            NameButton.Style["display"] = "none";

            //Add to the page
            DisplayRow.Cells.Add(NameCell);

            NameCell.Controls.Add(NameLink);
            NameCell.Controls.Add(NameButton);
            // The icon, name and icon label sit inside a nobr wrapper under the link so the whole
            // group is clickable and does not wrap.
            NameLink.Controls.Add(SubContainer);

            PostbackEventHandler = new System.EventHandler(this.NameLink_ServerClick);
            // The handler is kept in a field and attached once here, because AddCells runs only
            // when DisplayRow is first created.
            NameButton.ServerClick += this.PostbackEventHandler;

            SubContainer.Controls.Add(NameIcon);
            SubContainer.Controls.Add(NameText);
            SubContainer.Controls.Add(IconText);

            NameCell.Controls.Add(ErrorText);
        }

        #endregion

        #region Abstract methods to add unique data

        /// <summary>
        /// Allows the child to add in a custom icon, and define its own text for it
        /// </summary>
        internal abstract void ShowIcon();

        #endregion

        #endregion
        /// <summary>
        /// Returns false and renders nothing when EntryID is 0. Builds the row controls on the
        /// first call only; later calls reuse them and just refresh the link, its target and the
        /// click scripts.
        /// </summary>
        internal override bool ShowRow()
        {
            // EntryID reads as 0 when it was never set in ViewState, so an unset row is never
            // shown.
            if (EntryID == 0) return false;

            if (DisplayRow == null)
            {
                DisplayRow = new HtmlTableRow();
                // The row's ViewState is off, so the link and scripts are rebuilt from the
                // ViewState-backed properties on every call.
                DisplayRow.EnableViewState = false;
                Controls.Add(DisplayRow);

                //add in children which only need to be added once should be added here
                this.AddCells();
            }
            else
            {
                // A reused row clears the previous onclick, so the media script prepended further
                // down does not pile up on repeated calls.
                NameLink.Attributes.Remove("onclick");
            }

            EnsureConnection();

            if (Name == null)
                Name = Connection.DisplayName;

            // Shortcuts carry a LinkTo target. When it is 0, the link points at the entry itself.
            int resultLinkToTarget = LinkTo;

            if (resultLinkToTarget == 0)
                resultLinkToTarget = EntryID;

            NameText.InnerText = this.Name.FixNeutralChars();

            // Postback selection wins over every other link type, including folders and documents.
            if ((ParentList != null) && ParentList.UsePostbackSelection)
            {
                // if this list is flagged to use selection instead of clicking to open, then use postback.
                NameLink.HRef = "javascript:" + this.Page.ClientScript.GetPostBackEventReference(NameButton, "");

                if (_wholeRowClickable)
                {
                    // The double-click runs the same postback as the link, so the whole row
                    // behaves like the name.
                    DisplayRow.Attributes["ondblclick"] = Page.ClientScript.GetPostBackEventReference(NameButton, "");
                }
            }
            else if ((EntryFlags & (uint)ListingFlags.IsFolder) == (uint)ListingFlags.IsFolder)
            {
                NameLink.HRef = string.Format("~/Browse.aspx?id={0}&{1}", resultLinkToTarget, Connection.DbOrRepoParam);

                if (_wholeRowClickable)
                {
                    // ondblclick executes its script before the link, so we need to check for nulls
                    DisplayRow.Attributes["ondblclick"] = NameLink.Attributes["onclick"];
                }
            }
            else
            {
                var isEdoc = ((EntryFlags & (uint)ListingFlags.IsElectronicDocument) == (uint)ListingFlags.IsElectronicDocument);
                var isPdf = string.Equals("pdf", Extension, StringComparison.OrdinalIgnoreCase);
                // Only electronic documents can open in the native viewer. PDFs follow
                // UseNativeViewerPdf and every other extension follows UseNativeViewerEdoc.
                if (isEdoc
                    && ((isPdf && ParentList.UseNativeViewerPdf) || (!isPdf && ParentList.UseNativeViewerEdoc))
                   )
                {
                    // The download link opens in a new tab unless the list sets its own Target.
                    NameLink.Target = "_blank";
                    NameLink.HRef = UrlHelper.GetEfileDownloadLink(Connection.DbOrRepoParam, resultLinkToTarget, Name, Extension);

                    //if target is set, override new tab behavior
                    if (ParentList.Target.Length > 0)
                    {
                        NameLink.Target = ParentList.Target;
                    }
                }
                else
                {
                    NameLink.HRef = string.Format("~/DocView.aspx?id={0}&{1}", resultLinkToTarget, Connection.DbOrRepoParam);
                    if (ParentList.Target.Length > 0)
                    {
                        NameLink.Target = ParentList.Target;
                    }
                }

                // The parameter is joined with "&" or "?" depending on whether the href already
                // has a query string, e.g. "~/DocView.aspx?id=5&..." gets "&searchid=...".
                if (searchUUID != string.Empty)
                    NameLink.HRef += (NameLink.HRef.Contains("?") ? "&" : "?") + "searchid=" + searchUUID;

                // ondblclick executes its script before the link, so we need to check for nulls
                if (_wholeRowClickable)
                {
                    // The href is resolved to a client URL first, because window.open cannot
                    // resolve the "~/" prefix.
                    DisplayRow.Attributes["ondblclick"] = "window.open('" + Page.ResolveClientUrl(NameLink.HRef) + "')";
                }

                // Supported media files get a script that shows the media. It is prepended to any
                // existing onclick so it runs first, and it replaces the row's window.open
                // double-click.
                if (isEdoc && ParentList.UseNativeViewerEdoc && Media.MediaHelper.IsSupportedMediaExtension(Extension))
                {
                    var mediaLink = Media.MediaHelper.GetShowMediaJavascript(this.Page.Request, Connection.DbOrRepoParam, Name, EntryID, Extension);
                    NameLink.Attributes["onclick"] = mediaLink + NameLink.Attributes["onclick"];

                    // ondblclick executes its script before the link, so we need to check for nulls
                    if (_wholeRowClickable)
                    {
                        DisplayRow.Attributes["ondblclick"] = NameLink.Attributes["onclick"];
                    }
                }
            }
            // Any error shown on an earlier pass is cleared whenever the row is refreshed.
            ErrorText.InnerText = "";

            // ShowIcon runs last, after NameLink and the flags are final, so subclasses can rely
            // on them.
            ShowIcon();

            return true;
        }

        /// <summary>
        /// Called when the name is actually clicked on by the user
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected virtual void NameLink_ServerClick(object sender, EventArgs e)
        {
            {
                ClickedEntryRowEventArgs ersea = new ClickedEntryRowEventArgs();
                ersea.ClickedName = true;

                // ClickedName = true tells listeners that the name was clicked, not just the row
                // selected.
                OnSelected(ersea);
            }
        }

        #region ViewState-based properties

        internal UInt32 EntryFlags
        {
            // The cast throws if EntryFlags was never set, so it must be assigned before ShowRow
            // reads it.
            get { return (UInt32)ViewState["EntryFlags"]; }
            set { ViewState["EntryFlags"] = value; }
        }

        internal string Name
        {
            get { return (string)ViewState["Name"]; }
            set
            {
                ViewState["Name"] = value;
            }
        }

        internal int EntryID
        {
            get { return (ViewState["EntryID"] == null ? 0 : (int)ViewState["EntryID"]); }
            set
            {
                ViewState["EntryID"] = value;
            }
        }

        /// <summary>
        /// The base row never links elsewhere. Subclasses override this to keep a shortcut target.
        /// </summary>
        internal virtual int LinkTo
        {
            get { return 0; }
            set { }
        }

        internal virtual int HitCount
        {
            // Stub to decrease session memory usage.
            get { return 0; }
            set { }
        }

        internal string Extension
        {
            get { return (string)ViewState["Extension"]; }
            set { ViewState["Extension"] = value; }
        }
        #endregion

        /// <summary>
        /// Allows the Parent to display an error message in the name cell
        /// </summary>
        /// <param name="Message"></param>
        internal void ShowError(string Message)
        {
            // The message is shown only until the next ShowRow call, which clears it. ErrorText
            // exists only after AddCells.
            ErrorText.InnerText = Message;
        }
    } //EntryRow

    /// <summary>
    /// Used when the sort arrows are clicked to allow the control to sort contained EntryRows
    /// </summary>
    public sealed class SortEventArgs : EventArgs
    {
        /// <summary>
        /// Most of the time only 1 of these member variables is populated
        /// If Sorting on a folder field, SortField is set
        /// Otherwise sorting on one of the built in fields, SortColumn is set
        /// </summary>
        public string SortField;

        /// <summary>
        /// Most of the time only 1 of these member variables is populated
        /// If Sorting on a folder field, SortField is set
        /// Otherwise sorting on one of the built in fields, SortColumn is set
        /// </summary>
        public SystemColumn SortColumn;

        /// <summary>
        /// ascending or descending
        /// </summary>
        public SortDirection EntrySortDirection;

        /// <summary>
        /// Constructor
        /// </summary>
        public SortEventArgs(string NewSort, SortDirection Direction)
        {
            /*
             * NewSort might be a string starting with 'f'
             * if so, it's a template/field name, which will later
             * be used to add columns to sort by.
             *  
             * otherwise, it's a number saying which of the 
             * available DocumentBrowser columns to sort by
             * 
             * */

            //yup, it's a template field
            if (NewSort[0] == 'f')
            {
                // The "f" prefix is kept, e.g. "fInvoice"; SortColumn is set to 0 for field sorts.
                this.SortField = NewSort;
                this.SortColumn = 0;
            }
            else
            {
                // A non-field sort must be a whole number in text form, e.g. "5"; anything else
                // makes Convert throw.
                this.SortColumn = (SystemColumn)Convert.ToInt32(NewSort);
                this.SortField = "";
            }

            this.EntrySortDirection = Direction;
        }
    }//SortEventArgs

    /// <summary>
    /// A helper class to EntryList which lets the user decide what
    /// what columns to display
    /// </summary>
    internal class EntrySorter : WebControl, INamingContainer
    {
        #region Member Variables
        /// <summary>
        /// A column number treated like SC_NAME when skipping the leading name column in
        /// InitializeChildRow.
        /// </summary>
        private const int SecondaryNameColumn = 38;

        private bool m_ShowNonFolders;
        private bool m_ShowFolders;

        SystemColumn m_DefaultSortColumn;
        SortDirection m_DefaultSortDirection;
        string m_DefaultSortField;

        private EntryList m_EntryList;

        private System.Collections.ArrayList m_HeadersToDisplay;

        private HtmlTableRow HeaderRow;
        protected Internationalizer m_strings;
        private WLConnection m_conn;
        #endregion

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="ParentEntryList"></param>
        internal EntrySorter(EntryList ParentEntryList)
        {
            m_ShowNonFolders = true;
            m_ShowFolders = true;
            this.m_DefaultSortColumn = SystemColumn.SC_MODIFIED;
            m_DefaultSortField = "";
            m_DefaultSortDirection = SortDirection.sdAscending;

            m_EntryList = ParentEntryList;

            // The constructor needs a live HttpContext with Session and Request, so the sorter can
            // only be built during a request.
            m_conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
            var wlConfigHelperfortest = WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_conn.Name));
            WLConfigUtility.WLVirtualDirectory virtualDirectoryInConfigFile;
            wlConfigHelperfortest.TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), out virtualDirectoryInConfigFile);
            if (virtualDirectoryInConfigFile != null)
            {
                //SearchResultsColumnsAndFieldsToShow
                var newSort = virtualDirectoryInConfigFile.SearchResultsSortColumn;

                // When the configured text does not parse, the default column stays SC_MODIFIED.
                SystemColumn configuredSort;
                if (Enum.TryParse<SystemColumn>(newSort, out configuredSort))
                    m_DefaultSortColumn = configuredSort;

                if (object.Equals(virtualDirectoryInConfigFile.SearchResultsSortDirection, "D"))
                {
                    this.m_DefaultSortDirection = SortDirection.sdDescending;
                }
            }
        }
        #endregion

        /// <summary>
        /// Both tag overrides are empty, so the control emits only its header row with no wrapping
        /// element.
        /// </summary>
        public override void RenderBeginTag(HtmlTextWriter writer)
        {

        }
        public override void RenderEndTag(HtmlTextWriter writer)
        {

        }
        /// <summary>
        /// returns the `proper name' for the column type from Internationalizer
        /// </summary>
        /// <param name="Col">The column type to look for</param>
        /// <returns>A string column name</returns>
        //We've extracted GetColumnName into two functions so that the WCAG can acquire the original system currently during the initialization of the page
        //We are doing this as the underlying code is from the SDK
        public static string GetColumnName(SystemColumn Col, Internationalizer Strings)
        {
            // The first column definition matching Col wins. When none matches, the enum name is
            // returned untranslated.
            foreach (ColumnDef cd in ColumnDefs.AllColumnsUntranslated)
                if (cd.Type == Col) return Strings.GetString(cd.Name);

            return Col.ToString();
        }

        //This is a companion function to the above, in order to have 2 methods se that we have different behavior.
        //We will use this function when we need to present new string of the SystemColumn Col
        public static string GetColumnNameWithSessionLang(SystemColumn Col, Internationalizer Strings)
        {
            foreach (ColumnDef cd in ColumnDefs.AllColumnsUntranslated)
            {
                if (cd.Type == Col)
                {
                    // Uses the session's chosen language when one is stored; otherwise it falls
                    // back to the Internationalizer's default language.
                    if (System.Web.HttpContext.Current.Session["SessionLanguage"] != null)
                    {
                        return Strings.GetString(cd.Name, HttpContext.Current.Session["SessionLanguage"].ToString());
                    }
                    else
                    {
                        return Strings.GetString(cd.Name);
                    }
                }
            }
            return Col.ToString();
        }

        /// <summary>
        /// Sets up the EntryListingBase object to get needed fields, if any custom fields
        /// selected.
        /// </summary>
        /// <param name="Params"></param>
        public void PrepareListingParams(EntryListingBaseSettings Params)
        {
            ArrayList ViewColumns = (System.Collections.ArrayList)ViewState["Columns"];

            if (ViewColumns != null)
            {
                foreach (string s in ViewColumns)
                {
                    if (s[0] == 'f')
                    {
                        // The "f" prefix is stripped so the listing gets the bare template field
                        // name.
                        Params.AddColumn(s.Substring(1));
                    }
                    else
                    {
                        Params.AddColumn((SystemColumn)Convert.ToInt32(s));
                    }
                }
            }

            //always get these columns for displaying!
            Params.AddColumn(SystemColumn.SC_LINK_TARGET);//Always get this column for images!
            Params.AddColumn(SystemColumn.SC_TEMPLATE_DEF_ID);
            Params.AddColumn(SystemColumn.SC_TEMPLATE_DEF_COLOR);
            Params.AddColumn(NativeSystemColumn.SC_EDOC_EXT);//always need it!
            
            string colSortField = SortField;

            // A non-empty SortField starts with "f" and takes precedence. Substring(1) passes only
            // the field name.
            if ((colSortField).Length > 0)
            {
                Params.SetSortColumn(colSortField.Substring(1), EntrySortDirection); 
            }
            else
            {
                Params.SetSortColumn(SortColumn, EntrySortDirection);
            }
        }
        #region Event Handlers

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Child controls must exist before headers are built, because DisplayColumnHeaders
            // fills HeaderRow.
            EnsureChildControls();

            DisplayColumnHeaders();
        }
        #endregion

        /// <summary>
        /// Wrapper object to encapsulate Strings which are safe for
        /// usage. Kind of code smell, but works for now.
        /// </summary>
        private Internationalizer Strings
        {
            // Built on first use, then cached in m_strings for later calls.
            get
            {
                // strings object taped off until we find better implementation.
                if (null == m_strings)
                {
                    m_strings = new Internationalizer();
                    m_strings.LoadStrings();
                }

                return m_strings;
            }
        }//end Strings

        /// <summary>
        /// Updates headers if language changed
        /// </summary>
        private void DisplayStrings()
        {
            // Relies on HeaderRow.Cells and m_HeadersToDisplay being in the same order and size,
            // each cell holding its anchor as its first control.
            for (int i = 0; i < m_HeadersToDisplay.Count; i++)
            {
                string curColumn = (string)m_HeadersToDisplay[i];

                HtmlAnchor cell = (HtmlAnchor)HeaderRow.Cells[i].Controls[0];

                if (curColumn[0] == 'f')
                {
                    cell.InnerText = curColumn.Substring(1);
                }
                else
                {
                    cell.InnerText = GetColumnName((SystemColumn)Convert.ToInt32(curColumn), Strings);
                }
            }
        }//end DisplayStrings

        /// <summary>
        /// Builds the base HTML controls to allow the sorter to take effect.
        /// </summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            HeaderRow = new HtmlTableRow();
            // The header row keeps no ViewState. Each header's column identifier is stored in the
            // sorter's own ViewState, keyed by the anchor's ClientID.
            HeaderRow.EnableViewState = false;

            Controls.Add(HeaderRow);
        }


        /// <summary>
        /// Creates the column headers, after the Columns property has been
        /// initialized.
        /// 
        /// Actually for right now this assumes a fixed display
        /// </summary>
        private void DisplayColumnHeaders()
        {
            //clear current display
            HeaderRow.Cells.Clear();

            //create requested column headers
            if (ViewState["Columns"] != null)
            {
                m_HeadersToDisplay = new System.Collections.ArrayList((System.Collections.ArrayList)ViewState["Columns"]);
            }
            else
            {
                m_HeadersToDisplay = new System.Collections.ArrayList();
            }

            for (int i = 0; i < m_HeadersToDisplay.Count; i++)
            {
                string curColumn = (string)m_HeadersToDisplay[i];

                HtmlTableCell HeaderCell = new HtmlTableCell();

                HeaderCell.Attributes["class"] = "EntrySorterCell";

                HtmlAnchor Cell = new HtmlAnchor();
                // The ID is based on position, so the ClientID-keyed ViewState entries stay valid
                // between postbacks only while the column order does not change.
                Cell.ID = "SortLink" + i.ToString();

                Cell.ServerClick += new EventHandler(this.SortLink_ServerClick);

                HeaderCell.Controls.Add(Cell);

                HeaderRow.Cells.Add(HeaderCell);

                // This entry lets SortLink_ServerClick and OnPreRender map a clicked anchor back
                // to its column.
                ViewState["field" + Cell.ClientID] = curColumn;
            }

            if (HeaderRow.Cells != null && HeaderRow.Cells.Count > 0)
            {
                HeaderRow.Cells[0].Attributes["class"] = "EntrySorterCell EntrySorterNameCell";
                // The first header spans an extra column when the list shows the download button,
                // keeping headers aligned with row cells.
                HeaderRow.Cells[0].ColSpan = m_EntryList.ShowDownloadEdocButton ? 2 : 1;
            }

            DisplayStrings();
        }

        /// <summary>
        /// Prepares the control for rendering, marks current CSS sort style
        /// 
        /// it would be nice to move this to EntryRows, by passing in the
        /// column names and sorting info so that they can update themselves, too.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            foreach (HtmlTableCell HeaderCell in HeaderRow.Cells)
            {
                // Compares each header with the active sort. A field sort matches on the full "f"
                // string; a system sort matches on its number in text form, and only when no field
                // sort is set.
                var ident = (string)ViewState["field" + HeaderCell.Controls[0].ClientID];
                bool isCurrentSort = false;

                if (ident == this.SortField)
                {
                    isCurrentSort = true;
                }
                else if (this.SortField.Length == 0 && ident == ((int)this.SortColumn).ToString())
                {
                    isCurrentSort = true;
                }

                if (isCurrentSort)
                {
                    //Gold standard uses class instead of style to alter headers
                    if (EntrySortDirection == SortDirection.sdAscending)
                    {
                        // The CSS class is appended, so the base EntrySorterCell classes stay in
                        // place.
                        HeaderCell.Attributes["class"] += " EntrySorterAscendingColumn";
                    }
                    else
                    {
                        HeaderCell.Attributes["class"] += " EntrySorterDescendingColumn";
                    }
                }
            }
        }//end OnPreRender

        /// <summary>
        /// To allow a DocumentBrowserRow to display itself without needing/
        /// having the sorting info. Currently duplicate columns is ok.
        /// </summary>
        /// <param name="ChildRow"></param>
        /// <param name="Listing"></param>
        /// <param name="ListingIndex"></param>
        internal void InitializeChildRow(DocumentBrowserRow ChildRow, EntryListingBase Listing, int ListingIndex)
        {
            // Getting the LinkTo in a new way. This is because Listing.GetDatumAsString returns a empty string if the LinkTo is 0. 
            // It's possible that the EntryID of the folder we are displaying may be 0.
            object LinkToValue = Listing.GetDatum(ListingIndex, SystemColumn.SC_LINK_TARGET);

            // Defaults to 0, meaning "link to self" in ShowRow, when the datum is null or DBNull.
            ChildRow.LinkTo = 0;

            if (LinkToValue != null && !(LinkToValue is DBNull))
            {
                ChildRow.LinkTo = (int)LinkToValue;
            }
            object rowTemplateGroupId = Listing.GetDatum(ListingIndex, SystemColumn.SC_TEMPLATE_DEF_ID);
            object rowTemplateGroupColor = Listing.GetDatum(ListingIndex, SystemColumn.SC_TEMPLATE_DEF_COLOR);
            ChildRow.TemplateID = 0;
            if (rowTemplateGroupId != null && !(rowTemplateGroupId is DBNull))
            {
                ChildRow.TemplateID = (int)rowTemplateGroupId;
            }
            ChildRow.TemplateColor = 0;
            if (rowTemplateGroupColor != null && !(rowTemplateGroupColor is DBNull))
            {
                //has to convert it to integer;
                if (rowTemplateGroupColor is LfColor)
                {
                    // The colour may arrive as an LfColor or as a plain int. Either way it is
                    // stored as an int in BGR order.
                    ChildRow.TemplateColor = ((LfColor)rowTemplateGroupColor).ToBgr();
                }
                else
                {
                    ChildRow.TemplateColor = (int)rowTemplateGroupColor;
                }
            }

            if (Listing.IsColumnPresent(SystemColumn.SC_PAGE_HIT_COUNT))
            {
                // check for null because somehow the value can be null after all the edoc conversion jobs of a PDF fail.
                object hitCount = Listing.GetDatum(ListingIndex, SystemColumn.SC_PAGE_HIT_COUNT);
                if (null != hitCount && !(hitCount is DBNull))
                {
                    // The datum is read again here; the earlier null check guards this cast.
                    ChildRow.HitCount = (int)Listing.GetDatum(ListingIndex, SystemColumn.SC_PAGE_HIT_COUNT);
                }
            }

            var rowExtension = Listing.GetDatumAsString(ListingIndex, NativeSystemColumn.SC_EDOC_EXT);
            ChildRow.Extension = rowExtension;

            //while we're at it, display the columns
            ArrayList ColumnValues = new ArrayList();
            ArrayList MultiValueSuffixes = new ArrayList();
            ArrayList ViewColumns = (System.Collections.ArrayList)ViewState["Columns"];
            ArrayList ColumnNames = new ArrayList();

            if (ViewColumns != null)
            {
                // adjust the sent indexes to be in sync with the internal sent indexes.
                int ColStart = 1;// get started on our arrays.

                //The Name AND Hit fields are displayed first, so they're not included
                //in the listing.
                if (ViewColumns.Count > 0)
                {
                    try
                    {
                        // Converting an "f"-prefixed first column throws, and the empty catch
                        // below leaves ColStart at 1, so a leading field is displayed.
                        if (Convert.ToInt32(ViewColumns[0]) == (int)SystemColumn.SC_NAME || Convert.ToInt32(ViewColumns[0]) == SecondaryNameColumn)
                        {
                            // point ColStart at the next field.
                            ++ColStart;
                            if (ViewColumns.Count > 1)
                            {
                                try
                                {// check for name field starting with "f", because may cause exception in Convert.ToInt32
                                    // The "f" test comes first so Convert.ToInt32 is not reached
                                    // for field names.
                                    if (!((string)ViewColumns[1]).Substring(0, 1).Equals("f") && Convert.ToInt32(ViewColumns[1]) == (int)SystemColumn.SC_PAGE_HIT_COUNT) //if the name is present, we don't need to increment again.
                                        ++ColStart;
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                    catch { }
                }


                bool hijri = Hijri.UsingHijri(Page);

                if (m_conn == null)
                {
                    m_conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
                }

                List<int> templateFields = new List<int>();
                // Looked up only for rows with a template. templateFields is left empty otherwise.
                if (ChildRow.TemplateID > 0)
                {
                    templateFields = m_conn.FieldCache.GetTemplateGroupFields(m_conn.Session, ChildRow.TemplateID);
                }

                // The loop runs to Count inclusive because listing index k pairs with
                // ViewColumns[k - 1], e.g. with 3 columns and a leading name it reads indexes 2
                // and 3.
                for (int k = ColStart; k <= ViewColumns.Count; k++)
                {
                    string columnValueStr = "";
                    string multiValueSuffix = "";
                    object value = Listing.GetDatum(ListingIndex, k);

                    // Despite its name, the flag marks any value already formatted by the special
                    // cases below, so the generic formatting after the catch is skipped.
                    bool alreadySetDateTimeForHijri = false;
                    try
                    {
                        if (Convert.ToString(ViewColumns[k - 1]).Substring(0, 1) == "f")
                        {
                            string fieldName = ViewColumns[k - 1].ToString().Substring(1);
                            FieldInfo fi = m_conn.FieldCache.RetrieveTemplateField(m_conn.Session, fieldName);

                            int valueCount = Listing.GetValueCount(ListingIndex, fieldName);
                            if (valueCount > 1 && fi.IsMultiValue)
                            {
                                // Multi-value fields show how many more values exist, e.g. 3
                                // values give " (+2)".
                                multiValueSuffix = String.Format(" (+{0})", valueCount - 1);
                            }

                            //is it a date/time?  If so, need special formatting!
                            if (null != value && !(value is DBNull) && value is DateTime)
                            {
                                if (hijri)
                                {
                                    columnValueStr = DateTimeExtensions.ToStringAsHijri((DateTime)value, fi.FieldType);
                                    alreadySetDateTimeForHijri = true;
                                }
                                else
                                {
                                    // Fields with the OptimizationInterval format keep the
                                    // listing's own text instead of a date format.
                                    if ((int)fi.Format == (int)FormatType.OptimizationInterval)
                                    {
                                        columnValueStr = Listing.GetDatumAsString(ListingIndex, k);
                                    }
                                    else
                                    {
                                        columnValueStr = String.Format(CultureInfo.CurrentCulture, FieldValueHelper.GetDateTimeFormatString(fi.FieldType), (DateTime)value);
                                    }
                                    alreadySetDateTimeForHijri = true;
                                }
                            }
                        }
                        else if (null != value && !(value is DBNull) && ViewColumns[k - 1].ToString() == ((int)SystemColumn.SC_TYPE).ToString())
                        {
                            EntryType typeOfEntry = (EntryType)value;
                            switch (typeOfEntry)
                            {
                                case EntryType.Document:
                                    columnValueStr = m_strings.GetString("STR_DOCUMENT");
                                    break;
                                case EntryType.Shortcut:
                                    columnValueStr = m_strings.GetString("STR_SHORTCUT");
                                    break;
                                case EntryType.Folder:
                                    columnValueStr = m_strings.GetString("STR_FOLDER");
                                    break;
                                case EntryType.RecordSeries:
                                    columnValueStr = m_strings.GetString("STR_RECORD_SERIES");
                                    break;
                            }
                            alreadySetDateTimeForHijri = true;
                        }
                        else if (null != value && !(value is DBNull) && ViewColumns[k - 1].ToString() == ((int)NativeSystemColumn.SC_EDOC_OCR_STATE).ToString())
                        {
                            columnValueStr = m_strings.Localize((Ocr_State)value);
                            alreadySetDateTimeForHijri = true;
                        }
                        else if (hijri && value.GetType().FullName == "System.DateTime")
                        {
                            columnValueStr = DateTimeExtensions.ToStringAsHijri((DateTime)value, FieldType.FIELD_DATESTAMP);
                            alreadySetDateTimeForHijri = true;
                        }
                    }
                    catch
                    {
                    }

                    if (!alreadySetDateTimeForHijri)
                    { 
                        // check if value is datetime because management console returns datetime as a datetime object
                        if (value is DateTime)
                        { 
                            columnValueStr = String.Format(CultureInfo.CurrentCulture, FieldValueHelper.GetDateTimeFormatString(FieldType.FIELD_DATESTAMP), (DateTime)value);
                        }
                        //check if value is boolean because management console returns datatype directly
                        else if (value is bool)
                        {
                            // false shows STR_NO_CAP and true shows STR_YES.
                            columnValueStr = Strings.GetString((bool)value == false ? "STR_NO_CAP" : "STR_YES");
                        }
                        // check if value is too big for 32 bit
                        else if (value is long)
                        {
                                int parsedColumnType = -1;
                                bool isParsable = int.TryParse(ViewColumns[k-1].ToString(), out parsedColumnType);
                                // Only the disk-space column is shown as a size. Other long values
                                // use the listing's text.
                                if (isParsable && parsedColumnType == (int) SystemColumn.SC_DISK_SPACE_USED)
                                {
                                    columnValueStr = PrettyPrintFileSize((long)Listing.GetDatum(ListingIndex, k));
                                }
                                else
                                {
                                    columnValueStr = Listing.GetDatumAsString(ListingIndex, k);
                                }
                            }
                        else
                        {
                            columnValueStr = Listing.GetDatumAsString(ListingIndex, k);
                        }
                    }
                    // ColumnValues, MultiValueSuffixes and ColumnNames gain one entry each per
                    // pass, so all three lists stay the same length.
                    ColumnValues.Add(columnValueStr);
                    MultiValueSuffixes.Add(multiValueSuffix);
                    // Header names come from m_HeadersToDisplay, which must hold the same columns
                    // as ViewState["Columns"], set up by DisplayColumnHeaders during OnLoad.
                    string ColumnType = (string)m_HeadersToDisplay[k - 1];
                    ColumnNames.Add(ColumnType[0] == 'f' ? ColumnType.Substring(1) : GetColumnName((SystemColumn)Convert.ToInt32(ColumnType), Strings));
                }
            }

            ChildRow.ColumnValues = ColumnValues;
            ChildRow.MultiValueSuffixes = MultiValueSuffixes;
            ChildRow.ColumnNames = ColumnNames;
        }//InitializeChildRow
        /// <summary>
        /// Rounds to 3 significant figures with a unit suffix. Example: 1536 gives a magnitude of 2
        /// ("KB") and 1536/1024 = 1.5, so "1.5KB"; 500 stays "500B".
        /// </summary>
        private static string PrettyPrintFileSize(long size)
        {
            if (size == 0)
            {
                // Zero is handled first because Math.Log(0) is negative infinity.
                return "0B";
            }
            // The possible suffixes go up through the TB so we only set 5 values.
            var BytesStringArray = new string[] { " ", "B", "KB", "MB", "GB", "TB" };
            // We want to find out the order of magnitude of the bytes to determine which suffix to start at.
            var OrderOfMagnitude = (int)Math.Floor(Math.Log(size, 1024)) + 1;
            // We want to determine the amount we are working with so we use the OrderOfMagnitude to divide it.
            double num = size / Math.Pow(1024d, OrderOfMagnitude - 1);
            // This is the amount of significant figures we have in the new number. We are going to round down so that the number has 3 significant figures.
            // The amount of significant figures is equal to the order of magnitude of the number. 
            var sigfigs = (int)Math.Floor(Math.Log(num, 10));
            // Scales num into [1, 10), e.g. 123.4 becomes 1.234 with sigfigs = 2.
            var numWith3SigFigs = num / Math.Pow(10, sigfigs);
            // Rounds to 2 decimals, then scales back: 1.234 → 1.23 → 123.
            var roundedToThreeDigits = ((Math.Round(numWith3SigFigs * Math.Pow(10,2))) / Math.Pow(10, 2)) * Math.Pow(10, sigfigs);

            return string.Format("{0}{1}", roundedToThreeDigits, BytesStringArray[OrderOfMagnitude]);
        }
        #region Sorting members

        /// <summary>
        /// Called after all the controls are available
        /// </summary>
        public void Initialize()
        {
            // Drops any stored sort, so SortField, SortColumn and EntrySortDirection fall back to
            // the defaults.
            ViewState.Remove("SortColumn");
            ViewState.Remove("SortDirection");
        }


        /// <summary>
        /// If defined, will be of the format 
        /// f[fieldname]
        /// </summary>
        public string SortField
        {
            get
            {
                // With no stored sort, a non-empty default field is returned with the "f" prefix
                // added; otherwise the empty string is returned.
                if (ViewState["SortColumn"] == null)
                {
                    if (this.m_DefaultSortField.Length > 0)
                        return "f" + m_DefaultSortField;
                    else
                        return m_DefaultSortField;
                }
                else
                {
                    var theSort = (string)ViewState["SortColumn"];
                    // A stored system column sort makes SortField empty, so callers test Length to
                    // choose between field and column sorts.
                    return (theSort[0] == 'f' ? theSort : "");
                }
            }
            set { ViewState["SortColumn"] = value; }
        }

        /// <summary>
        /// one of the SC_ constants, e.g. SC_ID or SC_SIZE
        /// </summary>
        private SystemColumn SortColumn
        {
            get
            {
                if (ViewState["SortColumn"] == null)
                    return this.m_DefaultSortColumn;
                else
                {
                    var theSort = (string)ViewState["SortColumn"];
                    // During a field sort, SortColumn reports SC_NAME; callers check SortField
                    // first.
                    return theSort[0] == 'f' ? SystemColumn.SC_NAME : (SystemColumn)Convert.ToInt32(theSort);
                }
            }
        }

        /// <summary>
        /// ascending or descending
        /// </summary>
        private SortDirection EntrySortDirection
        {
            get
            {
                if (ViewState["SortDirection"] == null)
                {
                    return this.m_DefaultSortDirection;
                }
                return (SortDirection)ViewState["SortDirection"];
            }
            set { ViewState["SortDirection"] = value; }
        }

        /// <summary>
        /// Whether or not to show folders in results
        /// </summary>
        public bool ShowFolders
        {
            get { return m_ShowFolders; }
            set { m_ShowFolders = value; }
        }

        /// <summary>
        /// Whether or not to show non-folders in results
        /// </summary>
        public bool ShowNonFolders
        {
            get { return m_ShowNonFolders; }
            set { m_ShowNonFolders = value; }
        }

        public ArrayList Columns
        {
            set
            {
                // Works on a copy, so the caller's list is not changed. Strings become
                // "f"-prefixed field names and everything else is cast to int and stored as its
                // number in text form.
                ArrayList CopyingArray = new ArrayList(value);

                for (int i = 0; i < CopyingArray.Count; i++)
                {
                    if (CopyingArray[i].GetType() == typeof(string))
                    {
                        CopyingArray[i] = "f" + CopyingArray[i];
                    }
                    else
                    {
                        // Non-string items must be boxed ints or SystemColumn values, or the
                        // unboxing cast throws.
                        CopyingArray[i] = Convert.ToString((int)CopyingArray[i]);
                    }
                }

                ViewState["Columns"] = CopyingArray;

                this.EnsureChildControls();

                // Setting columns rebuilds the headers at once and reloads the list, so it costs a
                // full listing reopen.
                DisplayColumnHeaders();

                m_EntryList.Reopen();
                m_EntryList.LoadAndDisplayChildren();
            }
        }
        /// <summary>
        /// Whether or not various columns (SC_NAME, SC_LINK_TARGET) have been
        /// assigned to this control
        /// </summary>
        public bool AssignedColumns
        {
            get
            {
                return (ViewState["Columns"] != null);
            }
        }


        /// <summary>
        /// For use by DocumentBrowser in the designer, the default sort column used.
        /// </summary>
        public SystemColumn DefaultSortColumn
        {
            get { return m_DefaultSortColumn; }
            set { m_DefaultSortColumn = value; }
        }

        /// <summary>
        /// For use by DocumentBrowser in the designer, the default sort
        /// field used.
        /// </summary>
        public string DefaultSortField
        {
            get { return m_DefaultSortField; }
            set { m_DefaultSortField = value; }
        }

        /// <summary>
        /// For use by DocumentBrowser in the design, the default sort
        /// direction used.
        /// </summary>
        public SortDirection DefaultSortDirection
        {
            get { return m_DefaultSortDirection; }
            set { m_DefaultSortDirection = value; }
        }

        /// <summary>
        /// Called when the user clicks on a sort link for the control, causes
        /// the list to be resorted and displayed.
        /// </summary>
        private void SortLink_ServerClick(object sender, EventArgs e)
        {
            HtmlAnchor Cell = (HtmlAnchor)sender;

            string currentSort = SortField;
            string curSortClickField = (string)ViewState["field" + Cell.ClientID];

            bool DifferentSortColumn = true;

            // With a field sort active, any different identifier counts as a new column. With a
            // system sort active, only a system click with the same number counts as the same
            // column.
            if (currentSort.Length > 0)// operationg on the f#col#name column
                DifferentSortColumn = curSortClickField != currentSort;
            else if (curSortClickField[0] != 'f')
                DifferentSortColumn = !(((int)this.SortColumn) == (Convert.ToInt32(curSortClickField)));

            if (DifferentSortColumn)
            {
                // A new column always starts ascending; clicking the same column again toggles the
                // direction.
                EntrySortDirection = SortDirection.sdAscending;
            }
            else if (EntrySortDirection == SortDirection.sdAscending)
            {
                EntrySortDirection = SortDirection.sdDescending;
            }
            else
            {
                EntrySortDirection = SortDirection.sdAscending;
            }

            // Stores the raw identifier, which SortField and SortColumn then decode by its "f"
            // prefix.
            SortField = (string)ViewState["field" + Cell.ClientID];

            // The direction and column must be stored before reopening, because the reload reads
            // them through PrepareListingParams.
            m_EntryList.Reopen();
            m_EntryList.LoadAndDisplayChildren();

            //what the hey, let'm know
            this.OnSorted(new SortEventArgs(curSortClickField, EntrySortDirection));
        }

        private void OnSorted(SortEventArgs args)
        {
            m_EntryList.OnSorted(args);
        }
        #endregion Sorting members
    }//EntrySorter


    /// <summary>
    /// Class for designing a keyword search control
    /// </summary>
    public sealed class FieldDisplayDesigner : ScrollDesigner
    {
        #region ControlDesigner members

        /// <summary>
        /// Static sample markup shown only in the designer; the labels and values are fixed
        /// placeholders.
        /// </summary>
        public override string GetDesignTimeHtml()
        {
            string s;
            s = "<div class=FieldDisplayTemplateName>Template: General</div>";
            s += "<div class=FieldDisplayName>Document</div><div class=FieldDisplayValue>Value 1</div>";
            s += "<div class=FieldDisplayName>Type</div><div class=FieldDisplayValue>Value 2</div>";
            s += "<div class=FieldDisplayName>Category</div><div class=FieldDisplayValue>Value 3</div>";
            s += "<div class=FieldDisplayName>Addressee</div><div class=FieldDisplayValue>Value 4</div>";
            s += "<div class=FieldDisplayName>Date</div><div class=FieldDisplayValue>1/1/2000</div>";
            s += "<div class=FieldDisplayName>Abstract</div><div class=FieldDisplayValue>Value 6</div>";
            s += "<div class=FieldDisplayName>Subject</div><div class=FieldDisplayValue>Value 7</div>";
            s += "<div class=FieldDisplayName>Author</div><div class=FieldDisplayValue>Value 8</div>";
            s += "<div class=FieldDisplayName>Priority</div><div class=FieldDisplayValue>Value 9</div>";
            s += "<div class=FieldDisplayName>Exhibit</div><div class=FieldDisplayValue>Value 10</div>";
            s += "<div class=FieldDisplayName>Source</div><div class=FieldDisplayValue>Value 11</div>";
            s += "<div class=FieldDisplayName>Code</div><div class=FieldDisplayValue>Value 12</div>";

            // no background designer, sigh!

            StringBuilder sb = new StringBuilder();
            // The sample is wrapped in the designer's own open and close tags so it renders like
            // the real control's container.
            sb.Append(RenderOpenTag());
            sb.Append(s);
            sb.Append(RenderCloseTag());

            return sb.ToString();
        }

        #endregion ControlDesigner members
    }//FieldDisplayDesigner
}//WebLinkControls
