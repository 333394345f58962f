/*
 * Renders search results as an XSL-transformed HTML block with a sort drop-down and a pager, and
 * keeps its settings and search state in ViewState across postbacks. On each PreRender the control
 * rebuilds the sort list from the virtual-directory settings and the declared sortable columns and
 * fields. It then fetches a result listing sorted by the current choice, turns it into XML, and
 * runs the stylesheet over it into a literal. A click on a sort item stores its "C:Column" or
 * "F:Field" value in CurrentSort. Pager links post back "StartIndex:n", which sets the first row
 * of the next render. When exactly one result comes back and the user setting allows it, the
 * control redirects to that entry instead of rendering.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml.Schema;
using System.Xml.XPath;
using System.Xml.Xsl;
using WLConfigUtility;
using SortDirection = Obnevio.RepositoryAccess.SortDirection;

namespace WebLinkControls
{
    [ToolboxData("<{0}:SearchResultsBrowser8 runat=server></{0}:SearchResultsBrowser8>")]
    [Designer(typeof(DocumentBrowserDesigner))]
    public class SearchResultsBrowser8 : WebControl, INamingContainer, IPostBackEventHandler, ISearchResultsBrowser
    {
        /// <summary>
        /// Loaded lazily: BuildSortControl and ApplyStylesheet each load the strings on first use,
        /// before any column name or prompt is looked up.
        /// </summary>
        private Internationalizer m_strings = new Internationalizer();
        private SearchResultsBrowserBase m_searchBase;

        /// <summary>
        /// Replaced by a new LiteralControl in CreateChildControls; OnPreRender writes the
        /// transformed results HTML into it.
        /// </summary>
        private LiteralControl m_literal = new LiteralControl();
        /// <summary>
        /// Holds the clickable current-sort label and the item list. BuildSortControl replaces it
        /// only when a drop-down is actually built, and otherwise keeps the previous or initial
        /// instance.
        /// </summary>
        private HtmlGenericControl m_sortControlDropDownContainer = new HtmlGenericControl();
        /// <summary>
        /// Shows the text of the selected sort item. SetItemSelected keeps it in step with the item
        /// whose aria-checked is "true".
        /// </summary>
        private HtmlGenericControl m_curSortDiv = new HtmlGenericControl("div");
        /// <summary>
        /// Its Items carry the encoded sort values. ReplaceRelevanceSortColumn and the click
        /// handler read and change this list after it is built.
        /// </summary>
        private BulletedList m_sortControlDropDown = new BulletedList();
        /// <summary>
        /// Null means the sort control must be built from scratch. RebuildSortControl resets it to
        /// null so that BuildSortControl repopulates it.
        /// </summary>
        private HtmlGenericControl m_sortControlContainer;

        private String m_xsl;
        /// <summary>
        /// Caches the per-user "open if one result" setting once it has been read; null means it
        /// has not been read yet.
        /// </summary>
        private Boolean? m_allowImageEnable = null;

        /// <summary>
        /// These columns are always requested, both in the listing settings and in the XML columns,
        /// in addition to any user-selected or declared columns.
        /// </summary>
        SystemColumn[] defaultColumns = new[]
        {SystemColumn.Path, SystemColumn.Name, SystemColumn.Modified, SystemColumn.Size, SystemColumn.Deleted,
         SystemColumn.VolumeName, SystemColumn.ElectronicDocumentType, SystemColumn.CheckOutStatus, 
         SystemColumn.EntryType, SystemColumn.DisplayName, SystemColumn.EdocMetadata};

        /// <summary>
        /// Set by the ShowLatestVersionsOnly setter. It is an ordinary property, not ViewState, so
        /// it only covers the current request and lets an explicit setting win over the
        /// virtual-directory value.
        /// </summary>
        private Boolean HasSetShowLatestVersionsOnly { get; set; }

        // Constructor
        public SearchResultsBrowser8()
        {
            m_sortControlContainer = null;
            // The helper is given this control's ViewState, and Search, SearchHandle and
            // Connection all go through it.
            m_searchBase = new SearchResultsBrowserBase(ViewState);

            m_searchBase.SearchExpiration = 30; // Do not use the search after 30 seconds (search will have expired)
            // Defaults that markup or code may override: 20 context hits, 5 thumbnails, no extra
            // sortable columns, fields or properties.
            this.ContextHitLimit = 20;
            this.ThumbnailCount = 5;
            // Relative to the physical application root; ApplyStylesheet combines it with that
            // path unless a customization file overrides it.
            XslFile = ".\\xsl\\SearchResults.xsl";
            SortableFields = "";
            SortableColumns = "";
            AdditionalProperties = "";

            HasSetShowLatestVersionsOnly = false;
        }

        // Called when the control is to load its state.
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Lets the shared search helper restore its state during Load, before postback events
            // and PreRender use Search.
            m_searchBase.OnLoad();
        }

        // Called when the control is to build its display.
        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            // Added first so the sort control sits before the results literal; OnPreRender
            // rebuilds it anyway once Search and CurrentSort are known.
            Controls.Add(BuildSortControl());

            m_literal = new LiteralControl();
            Controls.Add(m_literal);
        }


        private void RebuildSortControl()
        {
            if (m_sortControlContainer != null)
            {
                RemoveSortControl();
                // BuildSortControl only repopulates when the container field is null, so the old
                // container is detached, disposed and cleared first.
                m_sortControlContainer.Dispose();
                m_sortControlContainer = null;
            }

            Control ctrl = BuildSortControl();
            // Inserted at index 0 so the sort control stays ahead of the results literal and the
            // script literal that were added after it.
            Controls.AddAt(0, ctrl);
        }

        private Control BuildSortControl()
        {
            if (m_sortControlContainer == null)
            {
                // Column display names and the sort prompt come from these strings, so they must
                // be loaded before any lookup below.
                if (!m_strings.LoadedStrings())
                {
                    m_strings.LoadStrings();
                }

                var sortableFields = new List<ListItem>();
                var sortedByText = ""; // Initialize below
                // Load the sort settings for this vdir
                var account = WLConnectionManager.GetAccountId();
                var configHelper = WLConfigHelper.GetConfiguration(account);
                var virtualDirectoryName = WLConfigHelper.GetVirtualDirectoryName();
                WLVirtualDirectory wlVirtualDirectory;
                // The return value is not checked; a missing virtual directory leaves the out
                // value null, and the null check below skips the configured defaults.
                configHelper.TryGetWLVirtualDirectory(virtualDirectoryName, out wlVirtualDirectory);
                if (wlVirtualDirectory != null)
                {
                    // Sort Column
                    SystemColumn sortedBy;
                    var sortColumn = wlVirtualDirectory.SearchResultsSortColumn;
                    var isValidSortColumn = Enum.TryParse(sortColumn, out sortedBy);
                    // An empty or unknown column adds no choice and keeps the default sort column.
                    if (isValidSortColumn)
                    {
                        // The display name is kept so later choices can skip this column and so it
                        // can serve as the selected text when CurrentSort is empty.
                        sortedByText = EntrySorter.GetColumnName(sortedBy, m_strings);
                        sortableFields.Add(new ListItem(sortedByText, "C:" + sortedBy.ToString()));
                        DefaultSortColumn = sortedBy;
                    }
                    // Sort Direction
                    var sortDirection = wlVirtualDirectory.SearchResultsSortDirection;
                    // Only the exact, case-sensitive string "D" gives Descending. Null, empty, "d"
                    // or any other value gives Ascending.
                    DefaultSortDirection = (String.Equals(sortDirection, "D") ? SortDirection.Descending : SortDirection.Ascending);
                }

                // Scored Results
                var relevanceRanking = EntrySorter.GetColumnName(SystemColumn.RelevanceRanking, m_strings);
                // Skips relevance if the virtual directory already put it first. Example: a
                // configured Name column gives [Name, Relevance], and the Name step below adds
                // nothing more.
                if (!IsColumnType(sortedByText, SystemColumn.RelevanceRanking))
                {
                    sortableFields.Add(new ListItem(relevanceRanking, "C:" + SystemColumn.RelevanceRanking.ToString()));
                }

                // Name
                var name = EntrySorter.GetColumnName(SystemColumn.Name, m_strings);
                if (!IsColumnType(sortedByText, SystemColumn.Name))
                {
                    sortableFields.Add(new ListItem(name, "C:" + SystemColumn.Name.ToString()));
                }


                var sortableColumnList = SortableColumns;
                if (Search != null)
                {
                    if (sortableColumnList != "")
                    {
                        // Prepends RelevanceRanking (only when there are full-text hits) and Name
                        // to a non-empty SortableColumns list; the loop below excludes both, since
                        // they were already added above.
                        sortableColumnList = (Search.GetFullTextHitCount() > 0 ? "RelevanceRanking, " : "") + "Name, " + SortableColumns; // Add Name sorting
                    }
                }

                // Go through each field that WebLink supports
                foreach (string field in sortableColumnList.Split(", ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
                {
                    SystemColumn column;
                    // The split uses both comma and space as separators, so "Modified, Size"
                    // yields "Modified" and "Size". Names that are not SystemColumn members are
                    // dropped without error.
                    if (Enum.TryParse(field, out column))
                    {
                        // Leaves out the virtual-directory column, relevance and Name, which were
                        // handled above, so each choice appears once.
                        if (!IsColumnType(sortedByText, column) && column != SystemColumn.RelevanceRanking && column != SystemColumn.Name &&
                            column != SystemColumn.ElectronicDocument) // eDoc sorting is the same as Name
                        {
                            sortableFields.Add(new ListItem(EntrySorter.GetColumnName(column, m_strings), "C:" + column.ToString()));
                        }
                    }
                }

                // Custom fields are split on commas only and then trimmed, so a field name with
                // inner spaces such as "Due Date" survives as one entry with value "F:Due Date".
                foreach (string field in SortableFields.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
                {
                    string trimmedField = field.Trim();
                    // A field whose text equals the relevance display name is skipped so it cannot
                    // duplicate the built-in relevance choice.
                    if (!String.Equals(relevanceRanking.Trim(), trimmedField))
                    {
                        sortableFields.Add(new ListItem(trimmedField, "F:" + trimmedField));
                    }
                }

                m_sortControlContainer = new HtmlGenericControl("div");
                m_sortControlContainer.Attributes["class"] = "SearchResultsSortDiv";

                // The drop-down is built only with at least two choices and a positive ChildCount
                // (10 by default). Otherwise the container holds only the pieces appended below.
                if (sortableFields.Count > 1 && ChildCount > 0)
                {
                    var curSort = CurrentSort;
                    if (String.IsNullOrEmpty(curSort))
                    {
                        // With no stored choice, the virtual-directory column's display text is
                        // used; it may be "" when no valid column was configured, and then nothing
                        // is marked selected.
                        curSort = sortedByText;
                    }
                    m_sortControlContainer.Controls.Add(new LiteralControl(m_strings.GetString("STR_SORT_PROMPT") + ": "));

                    m_sortControlDropDownContainer = new HtmlGenericControl("div");
                    m_sortControlDropDownContainer.Attributes["class"] = "SortControlDropDownContainer";
                    m_sortControlDropDownContainer.Attributes["tabindex"] = "0";
                    m_sortControlDropDownContainer.Attributes["title"] = m_strings.GetString("STR_SORT_PROMPT");
                    m_sortControlDropDownContainer.Attributes["role"] = "menu";
                    m_sortControlDropDownContainer.Attributes["aria-hidden"] = "false";

                    m_sortControlDropDown = new BulletedList();
                    m_sortControlDropDown.ID = "SortControlDropDown";
                    m_sortControlDropDown.Attributes["class"] = "SortControlDropDownList";
                    m_sortControlDropDown.Attributes["tabindex"] = "0";
                    m_sortControlDropDown.Attributes["role"] = "group";
                    m_sortControlDropDown.Attributes["aria-hidden"] = "true";
                    m_sortControlDropDown.Attributes["aria-required"] = "true";
                    m_sortControlDropDown.DisplayMode = BulletedListDisplayMode.LinkButton;
                    // Server-side handler for the LinkButton items; it runs during postback event
                    // handling, before OnPreRender.
                    m_sortControlDropDown.Click += new BulletedListEventHandler(this.m_sortControlDropDown_Click);

                    foreach (ListItem listItem in sortableFields)
                    {
                        ListItem newListItem = AddOptionToDropDown(listItem.Text, listItem.Value);
                        // Both fields are compared because CurrentSort holds an item value such as
                        // "C:Name" after a click, while the fallback above is a display name.
                        if (newListItem.Text == curSort || newListItem.Value == curSort)
                        {
                            SetItemSelected(newListItem);
                        }
                    }
                }
            }

            // These steps run on every call, including when the container already existed or no
            // drop-down was built. In those cases they append the label and list objects kept from
            // earlier.
            m_curSortDiv.Attributes["class"] = "CurrentSortDiv";

            m_sortControlDropDownContainer.Controls.Add(m_curSortDiv);
            m_sortControlDropDownContainer.Controls.Add(m_sortControlDropDown);
            m_sortControlContainer.Controls.Add(m_sortControlDropDownContainer);

            return m_sortControlContainer;
        }

        private ListItem AddOptionToDropDown(String text, String value)
        {
            ListItem li = new ListItem(text, value);
            // Each item starts unchecked; SetItemSelected marks the one chosen, so menu semantics
            // and the label stay consistent.
            li.Attributes["title"] = li.Text;
            li.Attributes["role"] = "menuitemradio";
            li.Attributes["aria-checked"] = "false";
            m_sortControlDropDown.Items.Add(li);
            return li;
        }

        private void SetItemSelected(ListItem li)
        {
            // Clears every item first so that at most one item reports aria-checked="true".
            foreach (ListItem li2 in m_sortControlDropDown.Items)
            {
                li2.Attributes["aria-checked"] = "false";
            }
            li.Attributes["aria-checked"] = "true";
            // The visible label shows the item text, not its encoded value.
            m_curSortDiv.InnerText = li.Text;
        }

        private void m_sortControlDropDown_Click(object sender, BulletedListEventArgs e)
        {
            // e.Index is the position in Items, and the stored value is the encoded "C:" or "F:"
            // form that GetSearchListingParams parses.
            CurrentSort = m_sortControlDropDown.Items[e.Index].Value;
            // Rebuilds at once so the selection reflects the new CurrentSort; OnPreRender rebuilds
            // again later in the same request.
            RebuildSortControl();
            if (this.Search == null)
            {
                RemoveSortControl();
            }
        }

        // Removes the sort controls
        private void RemoveSortControl()
        {
            // Only removes when the container is present in Controls, so calling this twice or
            // before the first build is harmless.
            if (m_sortControlContainer != null && Controls.Contains(m_sortControlContainer))
            {
                Controls.Remove(m_sortControlContainer);
            }
        }

        // Loads additional JS needed for this control
        protected override void OnPreRender(EventArgs e)
        {
            // Rebuilt each PreRender so the choices and the selection use the current Search hit
            // count and CurrentSort, including a change made by a click earlier in this request.
            RebuildSortControl();

            base.OnPreRender(e);
            if (this.Search == null)
            {
                RemoveSortControl();
            }

            // The inline script appended at the end of this method calls $(...), so jQuery is
            // registered from the embedded resource first.
            Page.ClientScript.RegisterClientScriptInclude("jQuery", Page.ClientScript.GetWebResourceUrl(typeof(SearchResultsBrowser8), "WebLinkControls.javascript.resources.jQuery.res.js"));

            StringBuilder sb = new StringBuilder();
            using (StringWriter sw = new StringWriter(sb))
            {
                using (HtmlTextWriter writer = new HtmlTextWriter(sw))
                {
                    // Without a Search nothing is written, and the literal below is set to an
                    // empty string.
                    if (Search != null)
                    {
                        SearchResultXml xml = new SearchResultXml(Search, Summary, Connection, Page);
                        xml.ThumbnailCount = ThumbnailCount;

                        // Add columns
                        foreach (var prop in AdditionalProperties.Split(", ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
                        {
                            // Unlike SortableColumns, these names go through Enum.Parse, which
                            // throws ArgumentException for a name that is not a SystemColumn
                            // member.
                            xml.Columns.Add((SystemColumn)Enum.Parse(typeof(SystemColumn), prop.Trim()));
                        }
                        foreach (var col in defaultColumns)
                        {
                            xml.Columns.Add(col);
                        }
                        // Uses the same "SearchColumns" selection key as GetSearchListingParams,
                        // so the listing fetches the columns the XML is asked to show.
                        xml.UserColumns = ColumnSelect8.GetSelectedColumns(Page, Connection, "SearchColumns");

                        xml.ContextHitLimit = ContextHitLimit;

                        var listingSettings = GetSearchListingParams(Search);
                        // Fetches at most MaxLength rows, sorted as GetSearchListingParams chose
                        // from CurrentSort and the defaults.
                        SearchResultListing listing = Search.GetResultListing(listingSettings, MaxLength);
                        if (listing.RowCount == 0)
                        {
                            // With no rows the sort control is taken out of the page, leaving only
                            // the transformed empty result.
                            RemoveSortControl();
                        }
                        if (Search.GetHitCount() == 0 && listing.RowCount > 0)
                        {
                            // When rows exist but the search reports no hits, relevance is
                            // meaningless, so that choice is removed and Name becomes the
                            // selection if relevance was in effect.
                            ReplaceRelevanceSortColumn();
                        }

                        if (listing.RowCount == 1 && AllowImageEnable)
                        {
                            // Listing rows are addressed from 1 here, so this reads the only row's
                            // entry id.
                            int id = (int)listing.GetDatum(1, SystemColumn.EntryId);
                            var entry = m_searchBase.Connection.OpenEntries.GetEntry(id, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                            string reload = string.Empty;
                            switch (entry.EntryType)
                            {
                                // Folders and shortcuts open in the browse page; every other entry
                                // type opens in the document viewer. Both URLs carry the
                                // connection's database or repository parameter.
                                case EntryType.Shortcut:
                                case EntryType.Folder:
                                    reload = string.Format("~/Browse.aspx?id={0}&{1}", entry.Id, m_searchBase.Connection.DbOrRepoParam);
                                    break;
                                default:
                                    int pageNumber = 1; //to go to starting page
                                    try
                                    {
                                        ContextHitListing hits = Search.GetContextHitListing(id, 1);
                                        if (hits.RowCount > 0)
                                        {
                                            ContextHit hit = hits.GetContextHit(1);
                                            pageNumber = hit.PageNumber;
                                        }
                                    }
                                    catch (System.Exception ex)
                                    { }
                                    reload = string.Format("~/DocView.aspx?id={0}&{1}", entry.Id, m_searchBase.Connection.DbOrRepoParam);
                                    break;
                            }

                            // The one-argument Response.Redirect ends the response, so no results
                            // HTML is produced for this request.
                            Page.Response.Redirect(reload);
                            return;
                        }


                        // m_start comes from the last pager postback (1 by default). Each pager
                        // link is a postback script; for index 11 it posts "StartIndex:11", and ";
                        // return false;" cancels the link's own navigation.
                        string output = xml.CreateXml(listing, m_start, MaxLength, delegate(int index)
                        {
                            return Page.ClientScript.GetPostBackClientHyperlink(this, "StartIndex:" + index.ToString()) + "; return false;";
                        });

                        // The XML is localized-stylesheet transformed before it reaches the
                        // literal; see ApplyStylesheet for how the stylesheet is chosen.
                        writer.Write(ApplyStylesheet(output));
                    }
                    m_literal.Text = sb.ToString();
                }
            }

            // attach JS handlers to sort dropdown container
            string attachJsHandlers =
            @"<script>
            $(document).ready(function () {

                /////////////////////////////////////////////////////////
                // show/hide dropdown when dropdown arrow is selected
                /////////////////////////////////////////////////////////

                window.focusedMenuItem = -1;
                function DropDownKeyHandler(event)
                {
                    var e = event || window.event;
                    var clickedContainer = ($(e.target).attr('id') == $('#" + m_sortControlDropDownContainer.ClientID + @"').attr('id'))
                        || ($(e.target).attr('id') == $('#" + m_sortControlDropDown.ClientID + @"').attr('id'))
                        || ($(e.target).attr('id') == $('#" + m_curSortDiv.ClientID + @"').attr('id'));
                    var code = e.charCode || e.keyCode;
                    // show/hide dropdown on enter or space, or select the listitem
                    if (code == 13 || code == 10 || code == 32)
                    {
                        return ToggleDropDown(event, !clickedContainer);
                    }
                    // change focused menu item on up or down key (doesn't work w/o the listitems tabbable)
                    var numMenuItems = " + m_sortControlDropDown.Items.Count.ToString() + @";
                    if (code == 38) // up
                    {
                        window.focusedMenuItem = (window.focusedMenuItem+(numMenuItems-1)) % numMenuItems;
                        $('#" + m_sortControlDropDown.ClientID + @"')[0].children[window.focusedMenuItem].children[0].focus();
                        return false;
                    }
                    else if (code == 40) // down
                    {
                        window.focusedMenuItem = (window.focusedMenuItem+1) % numMenuItems;
                        $('#" + m_sortControlDropDown.ClientID + @"')[0].children[window.focusedMenuItem].children[0].focus();
                        return false;
                    }
                    // close dropdown if we tab out
                    if (code == 9) // tab
                    {
                        if ($('#" + m_sortControlDropDownContainer.ClientID + @"').hasClass('active'))
                        {
                            return ToggleDropDown(event, !clickedContainer);
                        }
                    }
                    return true;
                }
                function ToggleDropDownOnClick(event)
                {
                    var e = event || window.event;
                    var clickedContainer = ($(e.target).attr('id') == $('#" + m_sortControlDropDownContainer.ClientID + @"').attr('id'))
                        || ($(e.target).attr('id') == $('#" + m_sortControlDropDown.ClientID + @"').attr('id'))
                        || ($(e.target).attr('id') == $('#" + m_curSortDiv.ClientID + @"').attr('id'));
                    ToggleDropDown(event, !clickedContainer);
                }
                function ToggleDropDown(event, propagate)
                {
                    $('#" + m_sortControlDropDownContainer.ClientID + @"').toggleClass('active');
                    if ($('#" + m_sortControlDropDownContainer.ClientID + @"').hasClass('active'))
                    {
                        $('#" + m_sortControlDropDown.ClientID + @"').attr('aria-hidden', 'false');
                        for (i = 0; i < $('#" + m_sortControlDropDown.ClientID + @"')[0].children.length; i++)
                        {
                            $($('#" + m_sortControlDropDown.ClientID + @"')[0].children[i]).attr('tabindex', '-1');
                    }
                    }
                    else
                    {
                        $('#" + m_sortControlDropDown.ClientID + @"').attr('aria-hidden', 'true');
                        for (i = 0; i < $('#" + m_sortControlDropDown.ClientID + @"')[0].children.length; i++)
                        {
                            $($('#" + m_sortControlDropDown.ClientID + @"')[0].children[i]).attr('tabindex', '');
                    }
                    }
                    return propagate; // propagate if we selected one of the options
                }
                
                // attach handlers to dropdown arrow
                if ($('#" + m_sortControlDropDownContainer.ClientID + @"')[0])
                {
                    $('#" + m_sortControlDropDownContainer.ClientID + @"')[0].onclick = ToggleDropDownOnClick;
                    $('#" + m_sortControlDropDownContainer.ClientID + @"')[0].onkeydown = DropDownKeyHandler;
                    $('#" + m_sortControlDropDownContainer.ClientID + @"')[0].onkeypress = DropDownKeyHandler;
                }

                // when you click anywhere else on the document, hide dropdown
                $(document).click(function(event) {
                    // have to do this check because clicking the container still invokes this, despite returning false
                    var e = event || window.event;
                    var clickedContainer = ($(e.target).attr('id') == $('#" + m_sortControlDropDownContainer.ClientID + @"').attr('id'))
                        || ($(e.target).attr('id') == $('#" + m_sortControlDropDown.ClientID + @"').attr('id'))
                        || ($(e.target).attr('id') == $('#" + m_curSortDiv.ClientID + @"').attr('id'));
                    if (!clickedContainer)
                    {
                        $('#" + m_sortControlDropDownContainer.ClientID + @"').removeClass('active');
                        $('#" + m_sortControlDropDown.ClientID + @"').attr('aria-hidden', 'true');
                    }
                });
            });

            </script>";

            // The script embeds the ClientIDs of the container, the list and the label, and the
            // item count, all taken at this point. Enter, line feed or space toggles the "active"
            // class. Up and down move focus modulo the count: with 4 items and focus -1, down
            // gives 0 and up gives (-1+3)%4 = 2. Tab closes an open list, and a click outside the
            // three elements closes it.
            LiteralControl attachJsHandlersLiteralControl = new LiteralControl(attachJsHandlers);
            // Added after the results literal, so the script follows the markup it attaches to; it
            // only binds handlers if the container element exists.
            Controls.Add(attachJsHandlersLiteralControl);
        }

        private void ReplaceRelevanceSortColumn()
        {
            // An empty DefaultSortField falls back to the display name of the default sort column,
            // which is relevance unless something else has been stored.
            string defaultSortField = String.IsNullOrEmpty(DefaultSortField) ? EntrySorter.GetColumnName(InternalDefaultSortColumn, m_strings) : DefaultSortField.Trim();
            string relevanceRanking = EntrySorter.GetColumnName(SystemColumn.RelevanceRanking, m_strings);
            string name = EntrySorter.GetColumnName(SystemColumn.Name, m_strings);
            ListItem listItem_relevanceRanking = null;
            ListItem listItem_name = null;
            // Items are matched by display text, not by value, so a custom "F:" field whose text
            // equals a column name would also match.
            foreach (ListItem item in m_sortControlDropDown.Items)
            {
                if (item.Text == relevanceRanking)
                {
                    listItem_relevanceRanking = item;
                }
                if (item.Text == name)
                {
                    listItem_name = item;
                }
            }
            if (listItem_relevanceRanking != null)
            {
                m_sortControlDropDown.Items.Remove(listItem_relevanceRanking);
            }
            // Switches to Name only if relevance is the current choice, or there is no choice and
            // the default is relevance; any other selection is left alone.
            if ((IsColumnType(CurrentSort, SystemColumn.RelevanceRanking)) || ((String.IsNullOrEmpty(CurrentSort)) && IsColumnType(defaultSortField, SystemColumn.RelevanceRanking)))
            {
                if (listItem_name != null)
                {
                    SetItemSelected(listItem_name);
                    // Stored in the same "C:" form a click would store, so the listing and later
                    // rebuilds see Name as the current sort.
                    CurrentSort = "C:" + SystemColumn.Name.ToString();
                }
            }
        }

        /// <summary>
        /// SortableFields is a comma-separated list of additional properties
        /// that should appear in the sort listing declaratively.
        /// </summary>
        public string SortableFields
        {
            get
            {
                // Stored in ViewState with "" as the fallback, so a value set in markup or code
                // persists across postbacks.
                return Util.ViewState.GetValue(ViewState, "SortableFields", "");
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "SortableFields", value);
            }
        }
        /// <summary>
        /// SortableColumns is a comma-separated list of additional columns
        /// that should appear in the sort listing declaratively.
        /// </summary>
        public string SortableColumns
        {
            get
            {
                return Util.ViewState.GetValue(ViewState, "SortableColumns", "");
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "SortableColumns", value);
            }
        }
        /// <summary>
        /// AdditionalProperties is a comma-separated list of additional columns
        /// that should appear in the search results declaratively.
        /// </summary>
        public string AdditionalProperties
        {
            get
            {
                return Util.ViewState.GetValue(ViewState, "AdditionalProperties", "");
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "AdditionalProperties", value);
            }
        }
        /// <summary>
        /// If set to true, the filtered entry listing to be populated will omit all
        /// non-latest edoc entries. If a non-edoc is in the list, it will be included in the listing. If
        /// it is not in the list, or if the entry is a folder or shortcut, it will be omitted.
        /// </summary>
        [DefaultValue(false), Category("List")]
        public bool ShowLatestVersionsOnly
        {
            get
            {
                // Nothing stored reads as false.
                if (ViewState["ShowLatestVersionsOnly"] == null)
                    return false;
                else
                    return (bool)ViewState["ShowLatestVersionsOnly"];
            }
            set
            {
                ViewState["ShowLatestVersionsOnly"] = value;

                // Marks an explicit choice for this request so that
                // SetShowLatestVersionsOnlyFromVDir will not overwrite it.
                HasSetShowLatestVersionsOnly = true;
            }
        }

        public void SetShowLatestVersionsOnlyFromVDir(Boolean value)
        {
            if (!HasSetShowLatestVersionsOnly)
            {
                // Goes through the setter, which also sets the flag, so within a request only the
                // first virtual-directory value is applied.
                ShowLatestVersionsOnly = value;
            }
        }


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
            }
        }

        [Browsable(false)]
        public string SearchHandle
        {
            get { return m_searchBase.SearchHandle; }
        }

        public WLConnection Connection
        {
            get
            {
                return m_searchBase.Connection;
            }
            set
            {
                m_searchBase.Connection = value;
            }
        }

        public int ThumbnailCount
        {
            get;
            set;
        }

        protected override void Render(HtmlTextWriter writer)
        {
            base.Render(writer);
        }

        public SearchListingSettings GetSearchListingParams(Search search)
        {
            var result = new SearchListingSettings();

            // Apply the column sorting
            if (String.IsNullOrEmpty(CurrentSort) || IsColumnType(CurrentSort, SystemColumn.RelevanceRanking))
            {
                if (String.IsNullOrEmpty(DefaultSortField))
                {
                    // If you want to nuke this, relevance has to flow all the way down like with the eDoc content search
                    if (InternalDefaultSortColumn == SystemColumn.RelevanceRanking)
                    {
                        // Relevance sorts descending only when the search has hits; with no hits
                        // no primary sort is set and Name ascending alone orders the rows.
                        if (search.GetHitCount() > 0)
                            result.SetSortColumn(InternalDefaultSortColumn, SortDirection.Descending);
                    }
                    else
                    {
                        result.SetSortColumn(InternalDefaultSortColumn, InternalDefaultSortDirection);
                    }
                }
                else
                {
                    // A declared DefaultSortField is sorted as a named field, in the internal
                    // default direction, ahead of any default column.
                    result.SetSortColumn(DefaultSortField, InternalDefaultSortDirection);
                }
                // Name ascending is always added after the default primary sort as a secondary
                // order.
                result.SetSortColumn(SystemColumn.Name, SortDirection.Ascending);
            }
            else
            {
                var field = CurrentSort;

                // The sort string is formatted like C:Column or F:Field
                if (field.StartsWith("F:"))
                {
                    // Strips the two-character prefix: "F:Due Date" sorts by the field "Due Date".
                    result.SetSortColumn(field.Substring(2), InternalDefaultSortDirection);
                }
                else if (field.StartsWith("C:"))
                {
                    if (field == "C:RelevanceRanking")
                    {
                        result.SetSortColumn((SystemColumn)Enum.Parse(typeof(SystemColumn), field.Substring(2)), SortDirection.Descending);
                    }
                    else if (field == "C:Name" || field == "C:DisplayName")
                    {
                        // Name and DisplayName always sort ascending, whatever the default
                        // direction is.
                        result.SetSortColumn((SystemColumn)Enum.Parse(typeof(SystemColumn), field.Substring(2)), SortDirection.Ascending);
                    }
                    else
                    {
                        // Enum.Parse throws if the text after "C:" is not a SystemColumn member. A
                        // CurrentSort with neither prefix sets no sort at all.
                        result.SetSortColumn((SystemColumn)Enum.Parse(typeof(SystemColumn), field.Substring(2)), InternalDefaultSortDirection);
                    }
                }
            }

            foreach (var col in defaultColumns) result.AddColumn(col);

            // Apply other columns.
            var cols = ColumnSelect8.GetSelectedColumns(this.Page, Connection, "SearchColumns");
            foreach (var col in cols)
            {
                // Selected columns may be system columns or field names given as strings; items of
                // other types are skipped.
                if (col is SystemColumn) result.AddColumn((SystemColumn)col);
                else if (col is string) result.AddColumn((string)col);
            }

            // Set show latest versions only based on the virtual directory settings
            var account = WLConnectionManager.GetAccountId(m_searchBase.Connection.Name);
            var configHelper = WLConfigHelper.GetConfiguration(account);
            var virtualDirectoryName = WLConfigHelper.GetVirtualDirectoryName();
            WLVirtualDirectory wlVirtualDirectory;
            if (configHelper.TryGetWLVirtualDirectory(virtualDirectoryName, out wlVirtualDirectory))
            {
                var DBID = -1;
                try
                {
                    if (Connection != null && !String.IsNullOrEmpty(Connection.DBID))
                    {
                        // int.Parse throws on a non-numeric DBID; the empty catch below then
                        // leaves DBID at -1 and the virtual-directory default is not tried.
                        DBID = int.Parse(Connection.DBID);
                    }
                    else if (wlVirtualDirectory.EnableDefaultDBID)
                    {
                        DBID = wlVirtualDirectory.DefaultDBID;
                    }
                }
                catch (Exception) { }

                // -1 means no database could be determined, and the login-entry setting is not
                // applied.
                if (DBID != -1)
                {
                    var loginEntry = wlVirtualDirectory.GetLoginEntryByDBID(DBID);
                    if (loginEntry != null)
                    {
                        SetShowLatestVersionsOnlyFromVDir(loginEntry.ShowLatestVersionOnly);
                    }
                }
            }
            // Reflects, in order of priority, an explicit setting, then the login entry's value,
            // then false.
            result.OmitOldVersions = ShowLatestVersionsOnly;

            return result;
        }

        /// <summary>
        /// True when the text equals the column's localized display name or its "C:" value,
        /// ignoring case. "c:name" and the Name display text both match SystemColumn.Name.
        /// </summary>
        private Boolean IsColumnType(string str, SystemColumn type) => String.Equals(str, EntrySorter.GetColumnName(type, m_strings), StringComparison.InvariantCultureIgnoreCase) || 
                                                                       String.Equals(str, "C:" + type.ToString(), StringComparison.InvariantCultureIgnoreCase);
        #region IPostBackEventHandler Members

        public void RaisePostBackEvent(string eventArgument)
        {
            // Only pager arguments are handled; int.Parse throws on a non-numeric suffix. m_start
            // is set before OnPreRender reads it.
            if (eventArgument.StartsWith("StartIndex:"))
            {
                m_start = int.Parse(eventArgument.Substring("StartIndex:".Length));
            }
        }

        #endregion

        #region State Properties

        /// <summary>
        /// Holds the encoded value of the chosen sort, or null if none was chosen; it persists
        /// across postbacks.
        /// </summary>
        private string CurrentSort
        {
            get
            {
                return ViewState["CurrentSort"] as string;
            }
            set
            {
                ViewState["CurrentSort"] = value;
            }
        }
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

        public string XslFile
        {
            get;
            set;
        }

        private String ApplyStylesheet(String xml)
        {
            if (!m_strings.LoadedStrings())
            {
                m_strings.LoadStrings();
            }

            // XslFile is combined with the physical application path, so a relative value such as
            // the default resolves under the site root.
            string xslPath = Path.Combine(Page.Request.PhysicalApplicationPath, XslFile);

            var account = WLConnectionManager.GetAccountId(Connection.Name);
            var customizationHelper = new CustomizationHelper(account, WLConfigHelper.UseWebStorage, "");
            var searchRes = customizationHelper.GetSearchResultsFileLocalPath();
            // A non-empty customization path for the search results file replaces the configured
            // stylesheet.
            if (!String.IsNullOrEmpty(searchRes))
            {
                xslPath = searchRes;
            }

            string xslText = File.ReadAllText(xslPath);
            // Localizes the stylesheet text with the loaded strings, using HTML encoding on the
            // inserted text, before it is applied to the XML.
            xslText = XmlHelper.LocalizeXml(xslText, m_strings, Page.Server.HtmlEncode);
            return XmlHelper.ApplyStylesheet(xml, xslText);
        }

        public String XslTransform
        {
            get
            {
                return m_xsl;
            }
            set
            {
                m_xsl = value;
            }
        }

        public int ChildCount
        {
            get
            {
                // Defaults to 10 when unset; BuildSortControl only offers the drop-down when this
                // is above zero.
                return Util.ViewState.GetValue<int>(ViewState, "ChildCount", 10);
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "ChildCount", value);
            }
        }

        public void SelectChild(int index)
        {
            // Not valid on this control
        }

        public int StartIndex
        {
            get
            {
                return 1; // Not valid on this control
            }
            set
            {
                // Not valid on this control
            }
        }

        /// <summary>
        /// Not kept in ViewState: it is 1 on each request unless a pager postback sets it, and it
        /// gives the first row passed to CreateXml.
        /// </summary>
        private int m_start = 1;

        public int MaxLength
        {
            get
            {
                // Rows per page: it caps the listing fetch and is passed to CreateXml; defaults to
                // 10.
                return Util.ViewState.GetValue<int>(ViewState, "MaxLength", 10);
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "MaxLength", value);
            }
        }

        public ArrayList Columns
        {
            get
            {
                // Each read returns a new empty list, so changes to it have no effect.
                return new ArrayList();
            }
            set
            {
                // Not valid on this control
            }
        }

        public void ShowError(string id, string msg)
        {
        }

        public event SearchResultsBrowser.SortHandler Sorted;

        #endregion

        public int ChunkSize
        {
            get
            {
                return Util.ViewState.GetValue<int>(ViewState, "ChunkSize", 10);
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "ChunkSize", value);
            }
        }
        public string DefaultSortField
        {
            get
            {
                return Util.ViewState.GetValue(ViewState, "DefaultSortField", "");
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "DefaultSortField", value);
            }
        }

        /// <summary>
        /// Reads the same ViewState key and fallback as DefaultSortColumn, without a setter.
        /// </summary>
        private SystemColumn InternalDefaultSortColumn
        {
            get
            {
                return Util.ViewState.GetValue<SystemColumn>(ViewState, "DefaultSortColumn", SystemColumn.RelevanceRanking);
            }
        }

        public SystemColumn DefaultSortColumn
        {
            get
            {
                // BuildSortControl overwrites this from the virtual directory when its sort column
                // parses.
                return Util.ViewState.GetValue<SystemColumn>(ViewState, "DefaultSortColumn", SystemColumn.RelevanceRanking);
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "DefaultSortColumn", value);
            }
        }

        /// <summary>
        /// Shares the "DefaultSortDirection" key with DefaultSortDirection but falls back to
        /// Ascending instead of Descending. With nothing stored, the sorts built here run ascending
        /// while the public getter reports Descending.
        /// </summary>
        public SortDirection InternalDefaultSortDirection
        {
            get
            {
                return Util.ViewState.GetValue<SortDirection>(ViewState, "DefaultSortDirection", SortDirection.Ascending);
            }
        }

        public SortDirection DefaultSortDirection
        {
            get
            {
                return Util.ViewState.GetValue<SortDirection>(ViewState, "DefaultSortDirection", SortDirection.Descending);
            }
            set
            {
                Util.ViewState.SetValue(ViewState, "DefaultSortDirection", value);
            }
        }

        public void SelectChildHits(int Index)
        {
            // Do nothing
        }

        public event EntryList.SelectedEventHandler SelectedEntry;

        public event EntryList.SelectedEventHandler SelectedHits;

        public event EventHandler StartIndexChanged;

        public event EventHandler Disconnected;

        public int SelectedRowIndex { get { return 1; } set { } }

        public bool AllowImageEnable
        {
            get
            {
                // Once a value is cached or set, it is reused for this instance without reading
                // user settings again.
                if (m_allowImageEnable.HasValue)
                    return m_allowImageEnable.Value;

                try
                {
                    var settings = Connection.SettingsCache.GetUserSettings(Connection);
                    // Reads the "[Search]OpenIfOneResult" user setting and treats a missing or
                    // unreadable value as true.
                    m_allowImageEnable = UserSettings.GetBooleanValue(settings["[Search]OpenIfOneResult"], true);
                    return m_allowImageEnable.Value;
                }
                catch (Exception)
                {
                    // Any failure, including a null Connection, yields true without caching, so
                    // the next read tries again.
                    return true;
                }
            }
            set
            {
                m_allowImageEnable = value;
            }
        }

        /// <summary>
        /// Set to 20 in the constructor and copied into the XML builder as its context-hit limit.
        /// </summary>
        public int ContextHitLimit { get ; set; }
    }
}
