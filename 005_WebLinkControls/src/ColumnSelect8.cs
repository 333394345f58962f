/*
 * Lets the user pick which columns the browse or search result lists show, using two checkbox
 * lists: columns still on offer, and columns already chosen. The chosen columns are kept in view
 * state as an ArrayList of SystemColumn values and field-name strings, with the Name column placed
 * first and shown as a plain label. Each load rebuilds that list from a multi-valued cookie (one
 * subkey per server and repository), from the user's profile settings, or from the connection's
 * default columns, and then rebuilds both checkbox lists. The server-click handlers run after
 * that: they edit the lists, save the cookie when AutoSave is on, and rebuild again. The static
 * GetSelectedColumns overloads read the same cookie without a control instance, and one of them
 * also returns widths and the primary sort column.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using Obnevio.RepositoryAccess;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using WLConfigUtility;
using Util;
using Obnevio.WebAccess.Common.Util;
using WebLinkCommon;

namespace WebLinkControls
{
    /* ColumnSelect is the control on ColEditPage that allows users to pick which columns will appear in
     * the browser and search results. 
     * It updates a cookie of all the users selected columns, or revisits those of the column cookie for
     * the active page (browser or search result), all while setting up dynamic client side interactions.
     * 
     * NOTE: a "SelectedColumns" ArrayList contains the objects generated from the Selected cookie, 
     * or if not present, the user settings. The objects are either Int or String will be the Enum columns 
     * or a string fieldname if the column is not an enum.
     * 
     */
    [ToolboxData("<{0}:ColumnSelect8 runat=server></{0}:ColumnSelect8>"), Designer(typeof(ColumnSelect8Designer))]
    public sealed class ColumnSelect8 : ScrollingControl
    {
        /// <summary>
        /// Repository connection used for feature rights, settings, the cookie subkey and listing
        /// templates and fields; it must be assigned before OnLoad, which dereferences
        /// Connection.Session with no null check.
        /// </summary>
        public WLConnection Connection;
        /// <summary>
        /// Nonce passed to SurroundScriptWithSecureTags, so every script block this control emits
        /// (error alerts, tab selection) carries the page's Content Security Policy nonce.
        /// </summary>
        public string PageNonce { get; set; }
        /// <summary>
        /// When false, add, remove and move edits stay only in the view state list and are lost
        /// once the page stops posting back.
        /// </summary>
        private bool m_AutoSave;  //add selected column to cookie upon add/delete 
        /// <summary>
        /// Besides naming the cookie, the value decides which listing GetSelectedColumns falls back
        /// to and which tab SetSelectedTab re-selects.
        /// </summary>
        private string m_CookieName; //name of cookie (BrowseColumns/SearchColumns)
        /// <summary>
        /// Localized strings; LoadStrings is called before use in CreateChildControls, OnLoad and
        /// before building the basic or records choices.
        /// </summary>
        private Internationalizer m_strings;

        // control specific variables
        private HtmlGenericControl ChooseText;
        private HtmlGenericControl SelectedText;
        private DropDownList CategorySelect;
        private HtmlGenericControl ChooseCheckboxContainer;
        private List<CheckBox> ChooseCheckboxes;    //CheckBoxes which are in ChooseCheckboxContainer
        private HtmlGenericControl SelectedCheckboxContainer;
        /// <summary>
        /// Never holds the Name column, which is rendered as a label; its order mirrors the chosen
        /// list and is read back by GetCurrentlySelectedColumns.
        /// </summary>
        private List<CheckBox> SelectedCheckboxes;  //CheckBoxes which are in SelectedCheckboxContainer
        private HtmlAnchor AddLink;
        private HtmlAnchor RemoveLink;
        private HtmlAnchor MoveUpLink;
        private HtmlAnchor MoveDownLink;
        private HtmlGenericControl AddText;
        private HtmlGenericControl RemoveText;
        private HtmlGenericControl MoveUpText;
        private HtmlGenericControl MoveDownText;
        private HtmlAnchor RestoreDefaultsBtn;

        /// <summary>
        /// Value prefix for template heading checkboxes, followed by the template id. Field values
        /// start with 'f' and system column values are digits, so only headings can start with this
        /// text. That lets IndexOf(...) == 0 tell headings from real columns.
        /// </summary>
        private const string DUMMY_COLUMN_NAME = "TEMPLATE NAME";

        /// <summary>
        /// Marker written into the cookie subkey by RestoreDefaults; both GetSelectedColumns
        /// overloads treat it like a missing cookie and read the user's settings.
        /// </summary>
        private const string USE_USER_SETTINGS = "USE_USER_SETTINGS";

        /// <summary>
        /// AutoSave starts true to match its DefaultValue attribute; CookieName is not set here and
        /// stays null until the page assigns it.
        /// </summary>
        public ColumnSelect8()
        {
            m_strings = new Internationalizer();
            m_AutoSave = true;
        }

        /// <summary>
        /// Builds SelectedColumn records (column type plus width) in one of three ways. First
        /// choice is the cookie subkey, unless it is empty or the USE_USER_SETTINGS marker. Next
        /// come the browse or search listing from the user's settings. Last come the connection's
        /// default columns. The primary sort column and its order come only from the settings
        /// listing; the cookie path leaves them null and Unspecified. Unlike the page overload, it
        /// does not force Name into the list.
        /// </summary>
        internal static ArrayList GetSelectedColumns(WLConnection conn, string cookieName, EntryInfo entryInfo, out object primarySortColumn, out ColumnDisplaySortOrderEnum sortOrder)
        {
            ArrayList Selected = new ArrayList();

            // Users holding this right see all columns; everyone else has the five audit and order
            // columns listed below filtered out of every source.
            bool HideYes = conn.Session.HasAllFeatureRights(FeatureRights.EdmUserCanBypassVolumePropertyHiddenField);
            bool FromSettings = false;
            primarySortColumn = null;
            sortOrder = ColumnDisplaySortOrderEnum.Unspecified;

            // Reads the cookie through HttpContext.Current rather than a Page, so this overload
            // needs an active HTTP request.
            HttpCookie XCookie = System.Web.HttpContext.Current.Request.Cookies.Get(cookieName);
            string key = SharedService.CreateKey(conn);

            // The IsNullOrEmpty test guarantees selectedList below is non-empty, so this branch
            // always sets FromSettings and never falls through to the defaults.
            if(XCookie != null && !string.IsNullOrEmpty(XCookie[key]) && !string.Equals(XCookie[key], USE_USER_SETTINGS))
            {
                // use the selected columns in the cookie if this exists...
                string selectedList = XCookie[key];

                if (selectedList != null)
                {
                    FromSettings = true;

                    if (selectedList.Length > 0)
                    {
                        // Cookie values are space-separated, URI-escaped tokens, for example
                        // "fInvoice%20No 7" gives a field "Invoice No" and the system column whose
                        // value is 7.
                        string[] cols = selectedList.Split(' ');
                        foreach (string col in cols)
                        {
                            // Each token is parsed on its own: one that cannot be unescaped or
                            // parsed (including an empty token) is logged and skipped, and the
                            // rest are still returned.
                            try
                            {
                                string UnescapedValue = Uri.UnescapeDataString(col);
                                // A leading 'f' marks a field name, which is kept as the string
                                // after the prefix; anything else must be a decimal SystemColumn
                                // value.
                                if (UnescapedValue[0] == 'f')
                                {
                                    SelectedColumn sc = new SelectedColumn();
                                    sc.type = UnescapedValue.Substring(1);
                                    Selected.Add(sc);
                                }
                                else
                                {
                                    // Casting an int to an enum does not check that the value is
                                    // defined, so an unknown number from the cookie still becomes
                                    // a SystemColumn.
                                    SystemColumn colEnum = (SystemColumn)Convert.ToInt32(UnescapedValue);
                                    // Drops the five hidden columns unless the user has the bypass
                                    // right; the same test guards the settings and default paths.
                                    if (HideYes || (colEnum != SystemColumn.OrderOfFetch &&
                                                    colEnum != SystemColumn.LastModified &&
                                                    colEnum != SystemColumn.CreatedBy &&
                                                    colEnum != SystemColumn.CreatedOn &&
                                                    colEnum != SystemColumn.RetentionEndDate))
                                    {
                                        SelectedColumn sc = new SelectedColumn();
                                        sc.type = colEnum;
                                        Selected.Add(sc);
                                    }

                                }
                            }
                            catch(Exception e)
                            {
                                // Logging keeps one malformed token from discarding the whole
                                // cookie.
                                Logger.WriteLogEntry(e, WLLogLevel.EXCEPTION);
                            }
                        }
                    }
                }
            }
            else  // use the columns in the profile settings
            {
                List<Column> columnList = null;

                // Get the user settings
                UserSettings settings = conn.SettingsCache.GetUserSettings(conn);

                // Case-insensitive substring match, so "BrowseColumns" and "SearchColumns" both
                // select a listing; any other cookie name leaves columnList null and leads to the
                // defaults.
                if (cookieName.ToLower().Contains("browsecolumns"))
                {
                    // entryInfo must be null or a FolderInfo, since the cast throws for any other
                    // type; null falls back to the repository root folder.
                    columnList = new BrowserColumnListing().GetBrowserColumnListing(settings, (FolderInfo)entryInfo ?? Folder.GetRootFolder(conn.Session));
                }
                else if(cookieName.ToLower().Contains("searchcolumns"))
                {
                    columnList = new SearchColumnListing().GetSearchColumnListing(settings);
                }
  
                if(columnList != null)
                {
                    FromSettings = true;
                    foreach (Column c in columnList)
                    {
                        // The sorter object is a string for a field column or a boxed int for a
                        // system column; any other type is skipped by both branches.
                        var tempCol = c.ToSorterObject();
                        // If several columns are flagged as primary sort, the last one in the
                        // listing wins, because each later match overwrites both out values.
                        if(c.IsPrimarySortColumn)
                        {
                            // This is the primary sort column
                            sortOrder = c.SortOrder;
                            primarySortColumn = tempCol;
                        }
                        if (tempCol is string)
                        {
                            SelectedColumn sc = new SelectedColumn();
                            sc.type = tempCol;
                            // Width is carried only on the settings path; cookie and default
                            // entries keep width 0.
                            sc.width = c.Width;
                            Selected.Add(sc);
                        }
                        else if (tempCol is int)
                        {
                            SystemColumn colEnum = (SystemColumn)tempCol;
                            if (HideYes || (colEnum != SystemColumn.OrderOfFetch &&
                                            colEnum != SystemColumn.LastModified &&
                                            colEnum != SystemColumn.CreatedBy &&
                                            colEnum != SystemColumn.CreatedOn &&
                                            colEnum != SystemColumn.RetentionEndDate))
                            {
                                SelectedColumn sc = new SelectedColumn();
                                sc.type = colEnum;
                                sc.width = c.Width;
                                Selected.Add(sc);
                            }
                        }
                    }
                }
            }

            // If no cookie or column list exists, then use default columns specified in filtered WEA settings
            if (!FromSettings)
            {
                // Reached only when there was no usable cookie and no listing matched the cookie
                // name; a null default list returns an empty result.
                ArrayList defaultColumns = conn.DefaultColumns;
                if (defaultColumns != null)
                {
                    foreach (Object col in defaultColumns)
                    {
                        if (col.GetType() == typeof(string))
                        {
                            SelectedColumn sc = new SelectedColumn();
                            sc.type = col;
                            Selected.Add(sc);
                        }
                        else
                        {
                            SystemColumn colEnum = (SystemColumn) Convert.ToInt32(col);
                            if (HideYes || (colEnum != SystemColumn.OrderOfFetch &&
                                            colEnum != SystemColumn.LastModified &&
                                            colEnum != SystemColumn.CreatedBy &&
                                            colEnum != SystemColumn.CreatedOn &&
                                            colEnum != SystemColumn.RetentionEndDate))
                            {
                                SelectedColumn sc = new SelectedColumn();
                                // Stores the original default object rather than colEnum, so the
                                // entry keeps whatever boxed type the defaults list held.
                                sc.type = col;
                                Selected.Add(sc);
                            }
                        }
                    }
                }
            }

            // Entries are SelectedColumn objects, not the bare values the public overload returns.
            return Selected;
        }

        /* This is used in this page: it is a version that returns the String names 
         * of columns being used for fields, rather than the Int (which we now use, but don't support for fields)
         */
        public static ArrayList GetSelectedColumns(Page FormPage, WLConnection Conn, string CookieName, FolderInfo folder = null)
        {
            // Returns bare values: SystemColumn enums for system columns and field-name strings,
            // starting with SystemColumn.Name. This is the form held in view state, written back
            // by SaveSelectedColumnsToCookie, and compared against choices in
            // AddColumnsIfNotSelected.
            ArrayList Selected = new ArrayList();

            bool HideYes = Conn.Session.HasAllFeatureRights(FeatureRights.EdmUserCanBypassVolumePropertyHiddenField);

            HttpCookie XCookie;

            XCookie = FormPage.Request.Cookies[CookieName];
            HttpCookieCollection RespCookies = FormPage.Response.Cookies;
            bool FromSettings = false;

            // Name goes first unconditionally; the cookie and settings paths skip any Name entry,
            // so it appears only once there.
            Selected.Add(SystemColumn.Name);

            // Uses this class's CreateKey, so reading and saving agree on the subkey format
            // "server:repository".
            if (XCookie != null && !string.IsNullOrEmpty(XCookie[CreateKey(Conn)])&& !string.Equals(XCookie[CreateKey(Conn)], USE_USER_SETTINGS))
            {
                string selectedList = XCookie[CreateKey(Conn)];

                if (selectedList != null)
                {
                    FromSettings = true;

                    if (selectedList.Length > 0)
                    {
                        string[] cols = selectedList.Split(' ');
                        foreach (string col in cols)
                        {
                            // No try here: an entry that is empty or not a number throws out of
                            // this method.
                            string UnescapedValue = Uri.UnescapeDataString(col);
                            if (UnescapedValue[0] == 'f')
                            {
                                Selected.Add(UnescapedValue.Substring(1));
                            }
                            else
                            {
                                SystemColumn colEnum = (SystemColumn)Convert.ToInt32(UnescapedValue);
                                // Name was already added at position 0, so a Name entry in the
                                // cookie is ignored instead of duplicated.
                                if (colEnum != SystemColumn.Name)
                                {
                                    if (HideYes || (colEnum != SystemColumn.OrderOfFetch &&
                                                    colEnum != SystemColumn.LastModified &&
                                                    colEnum != SystemColumn.CreatedBy &&
                                                    colEnum != SystemColumn.CreatedOn &&
                                                    colEnum != SystemColumn.RetentionEndDate))
                                    {
                                        Selected.Add(colEnum);
                                    }

                                }
                            }
                        }
                    }
                }
            }
            else
            {
                List<Column> columnList = null;

                // Get the user settings
                UserSettings settings = Conn.SettingsCache.GetUserSettings(Conn);
                if (CookieName.ToLower().Contains("browsecolumns"))
                {
                    // A null folder falls back to the repository root, so callers without a folder
                    // get root browse columns.
                    columnList = new BrowserColumnListing().GetBrowserColumnListing(settings, folder ?? Folder.GetRootFolder(Conn.Session));
                }
                else if (CookieName.ToLower().Contains("searchcolumns"))
                {
                    columnList = new SearchColumnListing().GetSearchColumnListing(settings);
                }

                if (columnList != null)
                {
                    FromSettings = true;
                    foreach (Column c in columnList)
                    {
                        // Same string or int convention as the internal overload, but without
                        // widths or sort information.
                        var colAsSortObject = c.ToSorterObject();
                        if (colAsSortObject is string)
                        {
                            Selected.Add(colAsSortObject);
                        }
                        else if (colAsSortObject is int)
                        {
                            SystemColumn colEnum = (SystemColumn)colAsSortObject;
                            if (colEnum != SystemColumn.Name)
                            {
                                if (HideYes || (colEnum != SystemColumn.OrderOfFetch &&
                                                colEnum != SystemColumn.LastModified &&
                                                colEnum != SystemColumn.CreatedBy &&
                                                colEnum != SystemColumn.CreatedOn &&
                                                colEnum != SystemColumn.RetentionEndDate))
                                {
                                    Selected.Add(colEnum);
                                }

                            }
                        }
                    }
                }
            }

            // If no cookie or column list exists, then use default columns specified in filtered WEA settings
            if (!FromSettings)
            {
                // Defaults are appended after the Name entry already in the list; hidden columns
                // are filtered the same way as the other paths.
                ArrayList defaultColumns = Conn.DefaultColumns;
                if (defaultColumns != null)
                {
                    foreach (Object col in defaultColumns)
                    {
                        if (col.GetType() == typeof(string))
                        {
                            Selected.Add(col);
                        }
                        else
                        {
                            SystemColumn colEnum = (SystemColumn)Convert.ToInt32(col);
                            if (HideYes || (colEnum != SystemColumn.OrderOfFetch &&
                                            colEnum != SystemColumn.LastModified &&
                                            colEnum != SystemColumn.CreatedBy &&
                                            colEnum != SystemColumn.CreatedOn &&
                                            colEnum != SystemColumn.RetentionEndDate))
                            {
                                Selected.Add(col);
                            }
                        }
                    }
                }
            }

            return Selected;
        }

        /// <summary>
        /// Writes the chosen list into this repository's subkey of the cookie. The string is the
        /// space-joined escaped tokens, e.g. ["Invoice No", column 7] gives "fInvoice%20No 7".
        /// Other subkeys already in the request cookie are kept, so selections for other
        /// repositories survive.
        /// </summary>
        public static void SaveSelectedColumnsToCookie(ArrayList SelectedColumns, Page FormPage, WLConnection Conn, string CookieName)
        {
            
            string[] Escaped = new string[SelectedColumns.Count];
            for(int i=0;i<SelectedColumns.Count;i++)
            {
                // A non-string entry is unboxed as int, which works for boxed SystemColumn values
                // whose underlying type is int.
                if (SelectedColumns[i].GetType() == typeof(string))  // NOTE: we only check for string cuz we know if it isn't string it is int
                {
                    Escaped[i] = Uri.EscapeDataString("f"+SelectedColumns[i]);
                }
                else
                {
                    Escaped[i] = Uri.EscapeDataString(Convert.ToString((int)SelectedColumns[i]));
                }
            }

            string SaveString= string.Join(" ", Escaped);

            // create cookie
            HttpCookie XCookie;
            // Starting from the request cookie preserves the other repositories' subkeys; a new
            // scoped cookie is made only when the browser sent none.
            XCookie = FormPage.Request.Cookies[CookieName];
            if(XCookie!=null)
            {
                XCookie.Path = Web.Util.ScopedCookie.GetPath(System.Web.HttpContext.Current.Request);
            }
            if(XCookie==null)
            {
                XCookie = Web.Util.ScopedCookie.MakeScopedCookie (CookieName, System.Web.HttpContext.Current.Request);
            }
            // CreateKey replaces '&' so the subkey cannot break the name=value&name=value layout
            // of a multi-valued cookie.
            XCookie.Values[CreateKey(Conn)] = SaveString;
            // Expiry is renewed on every save, so the selection lasts a year from the last change.
            DateTime dt = DateTime.Now.AddYears(1);
            XCookie.Expires = dt;
            // The path is set last, so the scoped path assigned above is replaced and the cookie
            // is written with the application path.
            XCookie.Path = FormPage.Request.ApplicationPath;

            // Adding to Response.Cookies is what sends the update; changing the request cookie
            // alone would not reach the browser.
            FormPage.Response.Cookies.Add(XCookie);
        }

        // this is the version of SaveSelectedColumns that does NOT save for fields
        public void SaveSelectedColumnsToCookie()
        {
            // Rebuilds the list from the current checkbox order first, so the saved order matches
            // what is on screen, with Name at position 0.
            SaveSelectedColumnsToCookie(
                GetCurrentlySelectedColumns(),
                Page,
                Connection, 
                CookieName);
        }


        // this returns a list of the user selectable columns wanted to put in the select box for browse.
        public static ArrayList GetBasicColumns(WLConnection Conn, Internationalizer strings)
        {
            // Returns the Type of each basic column definition the picker may show. Columns
            // flagged NeedsGetInfo are offered only to users with the bypass right; columns
            // flagged HideInColPicker are never offered.
            ArrayList colarray = new ArrayList();

            bool NLS = Conn.Session.HasAllFeatureRights(FeatureRights.EdmUserCanBypassVolumePropertyHiddenField);

            List<ColumnDef> columns = ColumnDefs.GetBasicColumns(strings);

            //Special columns, shouldn't get added only to change options of others.
            foreach (ColumnDef column in columns)
            {
                if (!column.HideInColPicker && (!column.NeedsGetInfo || NLS))
                {
                    colarray.Add(column.Type);
                }
            }

            return colarray;
        }

        // template columns are based on the template selected in the dropdown.
        private static ArrayList GetTemplateColumns(TemplateInfo Template)
        {
            // Field names of one template, in the template's field order; they are plain strings,
            // so they compare equal to selected field columns.
            ArrayList colarray = new ArrayList();
            
            foreach(FieldInfo field in Template.Fields)
            {
                colarray.Add(field.Name);
            }

            return colarray;
        }

        // records columns are almost equal to template columns, but selected from a different dropdown
        public static ArrayList GetRecordsColumns(Internationalizer strings)
        {
            // Same as GetBasicColumns but for the records column definitions, with no rights
            // check.
            ArrayList colarray = new ArrayList();

            List<ColumnDef> columns = ColumnDefs.GetRecordsColumns(strings);

            //Special columns, shouldn't get added only to change options of others.
            foreach (ColumnDef column in columns)
            {
                if (!column.HideInColPicker)
                {
                    colarray.Add(column.Type);
                }
            }

            return colarray;
        }

        // Make the cookie Key a string with the server and repo name
        private static string CreateKey(WLConnection Conn)
        {
            // Server and repository joined by a colon, e.g. server "srv1" with repository "A&B"
            // gives "srv1:A-B", because '&' would split the cookie's value pairs.
            string key = Conn.Session.Repository.ServerName + ":" + Conn.Session.Repository.Name;
            return key.Replace("&", "-");
        }

        #region Page Event Handling
        /// <summary>
        /// On the first request it fills the labels, accessibility attributes and category
        /// dropdown. Those items survive postbacks through view state. On every request it rereads
        /// the chosen columns and rebuilds both checkbox lists. Because Load runs before postback
        /// events, the handlers find the checkboxes rebuilt with the same IDs the browser posted.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            m_strings.LoadStrings();

            // Texts and dropdown items are set only once; setting them again on postback would add
            // the category items twice.
            if (!Page.IsPostBack)
            {
                EnsureChildControls();  // not really necessary, but it doesn't hurt.
                ChooseText.InnerText = m_strings.GetString("STR_CHOOSE_COLUMNS") + ":";
                SelectedText.InnerText = m_strings.GetString("STR_COLUMNS_SELECTED") + ":";
                AddLink.Title = m_strings.GetString("STR_ADD_COLUMN");
                AddLink.Attributes["aria-label"] = m_strings.GetString("STR_ADD_COLUMN");
                AddLink.Attributes["role"] = "button";
                RemoveLink.Title = m_strings.GetString("STR_REMOVE_COLUMN");
                RemoveLink.Attributes["aria-label"] = m_strings.GetString("STR_REMOVE_COLUMN");
                RemoveLink.Attributes["role"] = "button";
                MoveUpLink.Title = m_strings.GetString("STR_MOVE_COLUMN_UP");
                MoveUpLink.Attributes["aria-label"] = m_strings.GetString("STR_MOVE_COLUMN_UP");
                MoveUpLink.Attributes["role"] = "button";
                MoveDownLink.Title = m_strings.GetString("STR_MOVE_COLUMN_DOWN");
                MoveDownLink.Attributes["aria-label"] = m_strings.GetString("STR_MOVE_COLUMN_DOWN");
                MoveDownLink.Attributes["role"] = "button";
                AddText.InnerText = m_strings.GetString("STR_ADD_COLUMN");
                RemoveText.InnerText = m_strings.GetString("STR_REMOVE_COLUMN");
                MoveUpText.InnerText = m_strings.GetString("STR_MOVE_COLUMN_UP");
                MoveDownText.InnerText = m_strings.GetString("STR_MOVE_COLUMN_DOWN");
                RestoreDefaultsBtn.InnerText = m_strings.GetString("STR_RESTORE_DEFAULTS");
                // AutoPostBack makes a category change post the form so
                // CategorySelect_SelectedIndexChanged can rebuild the choices.
                CategorySelect.AutoPostBack = true;
                CategorySelect.Items.Add(new ListItem(m_strings.GetString("STR_BASIC"), "B"));
                CategorySelect.Items.Add(new ListItem(m_strings.GetString("STR_TEMPLATES"), "T"));
                CategorySelect.Items.Add(new ListItem(m_strings.GetString("STR_FIELDS"), "F"));
                // The records category is offered only when the repository's server lists the
                // records feature among its Features.
                Server repositoryServer = Connection.Session.Repository.GetServer();
                if (repositoryServer.Features.Contains("Records Management"))
                {
                    CategorySelect.Items.Add(new ListItem(m_strings.GetString("STR_RECORDS"), "R"));
                }

                // Basic columns are shown first on a fresh page.
                CategorySelect.SelectedValue = "B";
            }

            // The cookie or settings overwrite the view state list on every request, so edits that
            // were not saved do not carry over to the next postback.
            SelectedColumns = GetSelectedColumns(Page,Connection,CookieName,null);
            PopulateSelectLists();
        }

        // This will create the controls for a list of selected columns, and the items in the dropdowns for choices of columns
        // it is done when the page initially loads and after add/remove/move operations.
        private void PopulateSelectLists()
        {
            // Rebuilds the chosen list from SelectedColumns, then rebuilds the choices so that
            // columns already chosen are left out of them.
            SelectedCheckboxContainer.Controls.Clear();
            SelectedCheckboxes = new List<CheckBox>();

            // populate control based on selected columns in the viewstate (this is the permenant version before DB edits & without any template or recordsm, except of course in the name column cuz we must have that)
            foreach (Object col in SelectedColumns)
            {
                // add control
                string strColName;
                string strColValue;
                bool IsNameCol = false;

                if (col.GetType() == typeof(string))
                {
                    strColName = (string) col;
                    // Shows the field's display name when one exists, while the checkbox value
                    // keeps the real field name.
                    string displayName = FolderListingService.GetDisplayName(strColName, Connection, Connection.GetFieldProperties(Connection));
                    if (displayName != null)
                    {
                        strColName = displayName;
                    }
                    // The 'f' prefix and decimal enum values form the same token format the cookie
                    // uses, which GetCurrentlySelectedColumns and AddLink_ServerClick parse back.
                    strColValue = "f" + (string) col;
                }
                else
                {
                    // Name is rendered as a label with no checkbox, so it cannot be removed or
                    // moved and never enters SelectedCheckboxes.
                    if ((SystemColumn)col == SystemColumn.Name)
                    {
                        IsNameCol = true;
                    }
                    strColName = EntrySorter.GetColumnName((SystemColumn)col, m_strings);
                    strColValue = Convert.ToString((int)col);
                }

                HtmlGenericControl container = new HtmlGenericControl("div");
                container.Attributes["class"] = "ColumnSelectSelectedCheckbox";

                container.Attributes["role"] = "listitem";
                SelectedCheckboxContainer.Controls.Add(container);
                if (!IsNameCol)  // filter out the Name column (21201)
                {
                    CheckBox selectedCheckbox = new CheckBox();
                    // Page.Request.Unvalidated.Form HACK (Persistent Cross Site Scripting Vulnerability)
                    XssHelper.SetCheckBoxValue(selectedCheckbox, strColValue);
                    selectedCheckbox.Text = Page.Server.HtmlEncode(strColName);
                    // The ID is derived only from the value, so it stays the same across requests
                    // and the posted checked state maps back to the rebuilt box.
                    selectedCheckbox.ID = GetUniqueId("s_" + strColValue);
                    // Individual boxes are kept out of the tab order; the list container takes
                    // focus and handles keys.
                    selectedCheckbox.InputAttributes["tabindex"] = "-1";
                    container.Controls.Add(selectedCheckbox);
                    SelectedCheckboxes.Add(selectedCheckbox);
                }
                else
                {
                    container.Attributes["role"] = "listitem";
                    Label NameColumn = new Label();
                    NameColumn.Text = Page.Server.HtmlEncode(strColName);
                    // Fixed ID, so only one Name label should occur per control.
                    NameColumn.ID = "NameColumnContainer";
                    container.Controls.Add(NameColumn);
                }
            }

            // Create the Choice select box now, to make sure the CheckBoxes persist in viewstate (else they are gone next call)
            PopulateColumnChoices();
        }

        // Populates column choices AFTER selected list has been done
        private void PopulateColumnChoices()
        {
            // Builds the choose list for the dropdown's category: basic (the default for any other
            // value), templates, fields, or records. Columns already chosen are left out of every
            // category. Repository errors that signal a lost session raise OnDisconnected. Every
            // error is shown as a script alert and logged instead of being thrown.
            try
            {
                ChooseCheckboxContainer.Controls.Clear();
                ChooseCheckboxes = new List<CheckBox>();

                ArrayList FromWhichToChoose = new ArrayList();

                switch (CategorySelect.SelectedValue)
                {
                    case "T":
                        // ok we gotta pop out the templates...
                        TemplateInfoReader templates = Template.EnumAll(Connection.Session);
                        foreach (TemplateInfo template in (ObnevioObjectReader<ITemplateInfo>)templates)
                        {
                            string Name=template.Name;
                            string displayName = FolderListingService.GetDisplayName(Name, Connection, Connection.GetTemplateProperties(Connection));
                            if (displayName != null)
                            {
                                Name = displayName;
                            }
                            // Display label uses "-- name --" so the template heading stands apart
                            // from its field rows.
                            ListItem li = new ListItem("-- " + Name + " --", DUMMY_COLUMN_NAME + template.Id); // hold off on indenting...

                            // get the column info ready...
                            HtmlGenericControl container = new HtmlGenericControl("div");
                            container.Attributes["class"] = "ColumnSelectChooseCheckbox ColumnSelectTemplateCheckbox";

                            container.Attributes["role"] = "listitem";
                            ChooseCheckboxContainer.Controls.Add(container);
                            CheckBox chooseCheckbox = new CheckBox();
                            // Page.Request.Unvalidated.Form HACK (Persistent Cross Site Scripting Vulnerability)
                            XssHelper.SetCheckBoxValue(chooseCheckbox, DUMMY_COLUMN_NAME + template.Id);
                            chooseCheckbox.Text = Page.Server.HtmlEncode("-- " + Name + " --");
                            // IDs come from the template id, so two templates with the same
                            // display name still get distinct IDs.
                            chooseCheckbox.ID = GetUniqueId(DUMMY_COLUMN_NAME + template.Id);

                            chooseCheckbox.CssClass = "";
                            chooseCheckbox.InputAttributes["tabindex"] = "-1";
                            container.Controls.Add(chooseCheckbox);
                            ChooseCheckboxes.Add(chooseCheckbox);

                            // The template's fields are listed right after its heading;
                            // AddLink_ServerClick relies on that order to add a whole template at
                            // once.
                            FromWhichToChoose = GetTemplateColumns(template);
                            // The heading's ClientID is passed as parentId so a field shared by
                            // several templates gets a different checkbox ID under each heading.
                            AddColumnsIfNotSelected(SelectedColumns, FromWhichToChoose, chooseCheckbox.ClientID);
                        }

                        break;
                    case "R":
                        // Strings are reloaded before building labels for the records and basic
                        // lists.
                        m_strings.LoadStrings();
                        FromWhichToChoose = GetRecordsColumns(m_strings);
                        AddColumnsIfNotSelected(SelectedColumns, FromWhichToChoose, "");
                        break;
                    case "F":
                        // Lists every field defined in the repository, in the order the reader
                        // returns them.
                        FieldInfoReader fields = Field.EnumAll(Connection.Session);
                        foreach(FieldInfo field in (ObnevioObjectReader<IFieldInfo>)fields)
                        {
                            FromWhichToChoose.Add(field.Name);
                        }
                        AddColumnsIfNotSelected(SelectedColumns, FromWhichToChoose, "");
                        break;
                    default:
                        m_strings.LoadStrings();
                        FromWhichToChoose = GetBasicColumns(Connection, m_strings);
                        AddColumnsIfNotSelected(SelectedColumns, FromWhichToChoose, "");
                        break;
                }
            }
            catch (ObnevioRepositoryException rx)
            {
                // handle possible session issue
                if (LFError.IsDisconnected(rx))
                {
                    // Lets the hosting page react to a dropped session before the alert is added.
                    OnDisconnected(new EventArgs());
                }

                // The message is JavaScript-escaped and wrapped in a nonce-bearing script tag, so
                // it is shown in a browser alert on the rendered page.
                Controls.Add(new LiteralControl(ContentSecurityPolicy.SurroundScriptWithSecureTags("alert(\"" + rx.Message.JSEscape() + "\");", PageNonce)));
                Logger.WriteLogEntry(rx, WLLogLevel.EXCEPTION);
            }
            catch (Exception x)
            {
                Controls.Add(new LiteralControl(ContentSecurityPolicy.SurroundScriptWithSecureTags("alert(\"" + x.Message.JSEscape() + "\");", PageNonce)));
                Logger.WriteLogEntry(x, WLLogLevel.EXCEPTION);
            }
        }

        // Add any columns that are not selected, usually for fields and templates.
        // Add to a list so that they can be removed if they are already selected.
        private void AddColumnsIfNotSelected(ArrayList SelectedColumns, ArrayList ColumnsToChooseFrom, string parentId)
        {
            // Adds a choose checkbox for each candidate not already in SelectedColumns, in
            // candidate order. Matching uses Equals, so a string field name matches only the same
            // string and a system column matches only an equal boxed value.
            foreach (Object col in ColumnsToChooseFrom)
            {
                int SelectedLocation = SelectedColumns.IndexOf(col);
                if (SelectedLocation < 0)
                {
                    string strColName;
                    string strColValue;
                    if (col.GetType() == typeof(string))
                    {
                        strColName = (string)col;
                        string displayName = FolderListingService.GetDisplayName(strColName, Connection, Connection.GetFieldProperties(Connection));
                        if (displayName != null)
                        {
                            strColName = displayName;
                        }
                        // Same token format as the chosen list, so a box moved across sides keeps
                        // its value.
                        strColValue = "f" + (string)col;
                    }
                    else
                    {
                        strColName = EntrySorter.GetColumnName((SystemColumn)col, m_strings);
                        strColValue = Convert.ToString((int)col);
                    }

                    HtmlGenericControl container = new HtmlGenericControl("div");
                    container.Attributes["class"] = "ColumnSelectChooseCheckbox";

                    container.Attributes["role"] = "listitem";
                    ChooseCheckboxContainer.Controls.Add(container);
                    CheckBox chooseCheckbox = new CheckBox();
                    // Page.Request.Unvalidated HACK (Persistent Cross Site Scripting Vulnerability)
                    XssHelper.SetCheckBoxValue(chooseCheckbox, strColValue);
                    chooseCheckbox.Text = Page.Server.HtmlEncode(strColName);
                    chooseCheckbox.ID = GetUniqueId("c_" + strColValue);
                    // The suffix keeps IDs unique when the same field appears under several
                    // template headings, e.g. "c_fTitle" under two headings.
                    if (!string.IsNullOrEmpty(parentId)) chooseCheckbox.ID += "_" + parentId;
                    chooseCheckbox.InputAttributes["tabindex"] = "-1";
                    container.Controls.Add(chooseCheckbox);
                    ChooseCheckboxes.Add(chooseCheckbox);
                }
            }
        }

        //Prequisites
        protected override void OnPreRender(EventArgs e)
        {
            // Registers the embedded jQuery used by the tab selection script and tags template
            // headings so CSS can style them apart.
            base.OnPreRender(e);

            Page.ClientScript.RegisterClientScriptInclude("jQuery", Page.ClientScript.GetWebResourceUrl(typeof(ColumnSelect8), "WebLinkControls.javascript.resources.jQuery.res.js"));

            foreach (CheckBox checkbox in ChooseCheckboxes)
            {
                // Replaces any existing class attribute on heading checkboxes.
                if(XssHelper.GetCheckBoxValue(checkbox).IndexOf(DUMMY_COLUMN_NAME) == 0)
                {
                    checkbox.Attributes["class"] = "ColumnSelectDummyColumn";
                }
            }
        }

        /// <summary>
        /// RegisterForEventValidation is accepted only while the page renders, so the anchors'
        /// client IDs are registered here. Without this, posting back from these anchors would fail
        /// event validation.
        /// </summary>
        protected override void Render(HtmlTextWriter writer)
        {
            // This is to prevent a validation error when executing the following events.  Same thing has to be done on the ColEdit.aspx page (22757)
            Page.ClientScript.RegisterForEventValidation(AddLink.ClientID, "");
            Page.ClientScript.RegisterForEventValidation(RemoveLink.ClientID, "");
            Page.ClientScript.RegisterForEventValidation(MoveUpLink.ClientID, "");
            Page.ClientScript.RegisterForEventValidation(MoveDownLink.ClientID, "");
            Page.ClientScript.RegisterForEventValidation(RestoreDefaultsBtn.ClientID, "");

            base.Render(writer);
        }

        #endregion

        #region -- Internal Implementation --

        #region Child Control Management

        /// <summary>
        /// Creates the controls once per request and lays them out in a four-column table. Row one
        /// holds the choose label, row two the category dropdown and the chosen label. Row three
        /// holds the choose list, the add and remove links, the chosen list, and the move up and
        /// down links. Restore Defaults follows the table. Handlers are wired here, so they exist
        /// before postback events are raised.
        /// </summary>
        protected override void CreateChildControls()
        {
            m_strings.LoadStrings();
            base.CreateChildControls();

            ChooseText = new HtmlGenericControl("div");
            SelectedText = new HtmlGenericControl("div");
            CategorySelect = new DropDownList();
            ChooseCheckboxContainer = new HtmlGenericControl("div");
            ChooseCheckboxes = new List<CheckBox>();
            SelectedCheckboxContainer = new HtmlGenericControl("div");
            SelectedCheckboxes = new List<CheckBox>();
            AddLink = new HtmlAnchor();
            RemoveLink = new HtmlAnchor();
            MoveUpLink = new HtmlAnchor();
            MoveDownLink = new HtmlAnchor();
            RestoreDefaultsBtn = new HtmlAnchor();
            AddText = new HtmlGenericControl("span");
            RemoveText = new HtmlGenericControl("span");
            MoveUpText = new HtmlGenericControl("span");
            MoveDownText = new HtmlGenericControl("span");

            RestoreDefaultsBtn.InnerText = m_strings.GetString("STR_RESTORE_DEFAULTS");
            RestoreDefaultsBtn.ID = "RestoreDefaultsButton";
            // Appends to any class already present; with none set the result is "btn
            // RestoreDefaultsButton".
            RestoreDefaultsBtn.Attributes["class"] = RestoreDefaultsBtn.Attributes["class"] + "btn RestoreDefaultsButton";
            RestoreDefaultsBtn.ServerClick += RestoreDefaults_ServerClick;

            // setup the ChooseColumn Container...
            ChooseText.Attributes["class"] = "ColumnSelectText";

            // setup the SelectedColumns Container...
            SelectedText.Attributes["class"] = "ColumnSelectText";

            // setup the ChooseColumn Choices...
            ChooseCheckboxContainer.Attributes["class"] = "ColumnSelectChoiceList";

            // setup the SelectedColumns Choices...
            SelectedCheckboxContainer.Attributes["class"] = "ColumnSelectSelectedList";

            ChooseCheckboxContainer.Attributes["role"] = "list";
            SelectedCheckboxContainer.Attributes["role"] = "list";


            ChooseCheckboxContainer.Attributes["tabindex"] = "0";
            // Both lists get tabindex 0 and a shared keydown handler so keyboard users can move
            // within a list whose checkboxes are out of the tab order.
            ChooseCheckboxContainer.Attributes["onkeydown"] = Wcag.GetColumnListKeydownHandler();

            SelectedCheckboxContainer.Attributes["tabindex"] = "0";
            SelectedCheckboxContainer.Attributes["onkeydown"] = Wcag.GetColumnListKeydownHandler();


            // setup the Column Add button...
            AddLink.Attributes["class"] = "ColumnSelectAddLink" + m_strings.GetString("STR_DIR_ATTRIBUTE").ToUpper();
            AddLink.ID = "AddLink";

            // setup the Column Remove button...
            RemoveLink.Attributes["class"] = "ColumnSelectRemoveLink" + m_strings.GetString("STR_DIR_ATTRIBUTE").ToUpper();
            RemoveLink.ID = "RemoveLink";

            // setup the Column MoveUp button...
            MoveUpLink.Attributes["class"] = "ColumnSelectMoveUpLink";
            MoveUpLink.ID = "MoveUpLink";

            // setup the Column MoveDown button...
            MoveDownLink.Attributes["class"] = "ColumnSelectMoveDownLink";
            MoveDownLink.ID = "MoveDownLink";

            AddText.Attributes["class"] = "InvisibleText";
            RemoveText.Attributes["class"] = "InvisibleText";
            MoveUpText.Attributes["class"] = "InvisibleText";
            MoveDownText.Attributes["class"] = "InvisibleText";

            // Now lets set this stuff up...
            HtmlTable maintable = new HtmlTable();
            maintable.CellPadding = 0;
            maintable.CellSpacing = 0;

            HtmlTableRow row1 = new HtmlTableRow();
            maintable.Rows.Add(row1);

            HtmlTableCell cell1 = new HtmlTableCell();
            cell1.ColSpan = 2;

            row1.Cells.Add(cell1);
            cell1.Controls.Add(ChooseText);

            HtmlTableCell cell2 = new HtmlTableCell();
            cell2.ColSpan = 2;
            row1.Cells.Add(cell2);

            HtmlTableRow row2 = new HtmlTableRow();
            maintable.Rows.Add(row2);

            HtmlTableCell cell3 = new HtmlTableCell();
            cell3.ColSpan = 2;
            row2.Cells.Add(cell3);
            cell3.Attributes["class"] = "ColumnSelectTypeCell";
            cell3.Controls.Add(CategorySelect);

            HtmlTableCell cell4 = new HtmlTableCell();
            cell4.ColSpan = 2;
            row2.Cells.Add(cell4);
            cell4.Controls.Add(SelectedText);

            HtmlTableRow row3 = new HtmlTableRow();
            maintable.Rows.Add(row3);

            HtmlTableCell cell5 = new HtmlTableCell();
            row3.Cells.Add(cell5);
            cell5.Controls.Add(ChooseCheckboxContainer);

            HtmlTableCell cell6 = new HtmlTableCell();
            cell6.Attributes["class"] = "ColumnSelectAddCell";
            row3.Cells.Add(cell6);
            cell6.Controls.Add(AddLink); //add and remove button container
            cell6.Controls.Add(new LiteralControl("<br />"));
            cell6.Controls.Add(RemoveLink);
            AddLink.Controls.Add(AddText);
            RemoveLink.Controls.Add(RemoveText);

            HtmlTableCell cell7 = new HtmlTableCell();
            row3.Cells.Add(cell7);
            cell7.Controls.Add(SelectedCheckboxContainer);

            HtmlTableCell cell8 = new HtmlTableCell();
            cell8.Attributes["class"] = "ColumnSelectUpDownCell";
            row3.Cells.Add(cell8);
            cell8.Controls.Add(MoveUpLink); //move up and down container
            cell8.Controls.Add(new LiteralControl("<br>"));
            cell8.Controls.Add(new LiteralControl("<br>"));
            cell8.Controls.Add(MoveDownLink);
            MoveUpLink.Controls.Add(MoveUpText);
            MoveDownLink.Controls.Add(MoveDownText);

            // The table goes into the inherited DisplayDiv rather than straight into Controls.
            DisplayDiv.Controls.Add(maintable);
            // ok almost done here, just some tie-ups

            // First patch up the dropdown "Category"...
            CategorySelect.ID = "FieldsDropdown";
            // The fixed ID keeps the dropdown's posted value and change event tied to this control
            // across requests.
            CategorySelect.SelectedIndexChanged += CategorySelect_SelectedIndexChanged;

            // make those buttons do something...
            AddLink.ServerClick += AddLink_ServerClick;
            RemoveLink.ServerClick += RemoveLink_ServerClick;
            MoveUpLink.ServerClick += MoveUpLink_ServerClick;
            MoveDownLink.ServerClick += MoveDownLink_ServerClick;

            // add the final control
            DisplayDiv.Controls.Add(RestoreDefaultsBtn);
        }
     
        #endregion

        #region Properties
        /// <summary>
        /// Designer metadata only; the runtime default comes from the constructor.
        /// </summary>
        [Category("Behavior"), DefaultValue(true)]
        public bool AutoSave
        {
            get
            {
                return m_AutoSave;
            }
            set
            {
                m_AutoSave = value;
            }
        }

        /// <summary>
        /// DefaultValue affects only the designer and does not assign the field, so pages must set
        /// CookieName.
        /// </summary>
        [DefaultValue("BrowseColumns")]
        public string CookieName
        {
            get
            {
                return m_CookieName;
            }
            set
            {
                m_CookieName = value;
            }
        }
        #endregion

        /// <summary>
        /// Re-selects the options tab after a postback: "S" only when CookieName equals
        /// "SearchColumns" exactly, "B" otherwise. For example "searchcolumns" would still read
        /// search settings but re-select tab "B".
        /// </summary>
        private void SetSelectedTab()
        {
            string selectedTab = "B";

            if (string.Equals(CookieName, "SearchColumns"))
            {
                selectedTab = "S";
            }
            AddSetSelectedTabScript(selectedTab);
        }

        #region Event Callbacks
        /// <summary>
        /// Category change: the tab is kept and the choices are rebuilt for the new category; the
        /// chosen list is not rebuilt.
        /// </summary>
        private void CategorySelect_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetSelectedTab();
            // Reads the selected columns first: the choices rebuilt below leave them out.
            GetCurrentlySelectedColumns();
            PopulateColumnChoices();
        }

        // This will update the SelectedColumnList in the viewstate to the currently selected columns (remember this is the permanent list until saved)
        private ArrayList GetCurrentlySelectedColumns()
        {
            // Rebuilds SelectedColumns from the chosen checkboxes in on-screen order. Values
            // starting with 'f' become field names, the rest become SystemColumn. For example
            // boxes "fTitle" and "7" give [Name, "Title", (SystemColumn)7]. Returns the same list
            // it stores in view state.
            SelectedColumns = new ArrayList(
                SelectedCheckboxes.Select(cb => 
                {
                    return (XssHelper.GetCheckBoxValue(cb)[0] != 'f')
                        ? (object) (SystemColumn)Convert.ToInt32(XssHelper.GetCheckBoxValue(cb))
                        : XssHelper.GetCheckBoxValue(cb).Substring(1);
                }).ToArray());
            // The Name column cannot be removed, always insert at position 0
            SelectedColumns.Insert(0, SystemColumn.Name);
            return SelectedColumns;
        }

        // event triggered when add button pressed
        private void AddLink_ServerClick(object sender, EventArgs e)
        {
            // Moves every checked choice to the end of the chosen list, in list order. A checked
            // template heading adds all fields under it up to the next heading and stays in the
            // list itself. If nothing is checked, the list still gets saved and redrawn.
            SetSelectedTab();

            if (ChooseCheckboxes.Count == 0)
            {
                return;
            }
            // j advances only past unchecked boxes and headings; removing an added box shifts the
            // next box into slot j, so it is checked next.
            int j = 0;
            while (j < ChooseCheckboxes.Count)
            {
                CheckBox cb = ChooseCheckboxes[j];
                if (!cb.Checked)
                {
                    j++;
                    continue;
                }
                // Example: [H1 checked, a, b, H2, c checked] adds a and b, leaving [H1, H2, c],
                // then adds c, leaving [H1, H2].
                if (XssHelper.GetCheckBoxValue(cb).IndexOf(DUMMY_COLUMN_NAME) == 0)
                {
                    // Scans forward from the heading; removal keeps workingIndex on the next
                    // unvisited box, so the loop ends at the next heading or the list end.
                    int workingIndex = j + 1;
                    while (workingIndex < ChooseCheckboxes.Count)
                    {
                        CheckBox wcb = ChooseCheckboxes[workingIndex];
                        string strVal = XssHelper.GetCheckBoxValue(wcb);
                        if (strVal.IndexOf(DUMMY_COLUMN_NAME) == 0)
                        {
                            // we have reached another dummy column...
                            break;
                        }
                        if (strVal[0] == 'f')
                        {
                            // Parses the same 'f' or enum token format used for checkbox values.
                            SelectedColumns.Add(strVal.Substring(1));
                        }
                        else
                        {
                            SelectedColumns.Add((SystemColumn)int.Parse(strVal));
                        }

                        ChooseCheckboxes.RemoveAt(workingIndex);
                    }
                    // The heading is not removed, so the same template can be picked again later.
                    j++;
                    continue;
                }

                string strOneVal = XssHelper.GetCheckBoxValue(cb);
                if (strOneVal[0] == 'f')
                {
                    SelectedColumns.Add(strOneVal.Substring(1));
                }
                else
                {
                    SelectedColumns.Add((SystemColumn)int.Parse(strOneVal));
                }

                // No increment after removal: the following box now occupies index j.
                ChooseCheckboxes.RemoveAt(j);
            }

            //save it all...(soon) - 
            if (m_AutoSave)
            {
                // Saves the view state list as extended, which still starts with Name.
                SaveSelectedColumnsToCookie(SelectedColumns, Page, Connection, CookieName);
            }

            // Rebuilding moves the added columns into the chosen list as checkboxes and drops them
            // from the choices.
            PopulateSelectLists();
        }

        /// <summary>
        /// Removes checked boxes from the chosen list; the list is rebuilt from what remains, so
        /// the removed columns return to the choices on redraw.
        /// </summary>
        private void RemoveLink_ServerClick(object sender, EventArgs e)
        {
            SetSelectedTab();

            // Should never fire the event if there are no selected columns
            if (SelectedCheckboxes.Count == 0)
            {
                return;
            }

            // Walking backwards keeps the indexes of boxes not yet visited valid while removing.
            for (int j = SelectedCheckboxes.Count - 1; j >= 0; j--)
            {
                if (SelectedCheckboxes[j].Checked)
                {
                    SelectedCheckboxes.RemoveAt(j);
                }
            }
            // Name is added back at position 0, so it cannot be removed.
            ArrayList cols = GetCurrentlySelectedColumns();

            // save it all (soon)...
            if (m_AutoSave)
            {
                SaveSelectedColumnsToCookie(cols, Page, Connection, CookieName);
            }

            PopulateSelectLists();
        }

        private void MoveUpLink_ServerClick(object sender, EventArgs e)
        {
            SetSelectedTab();
            MoveSelectedColumn(-1);
        }

        private void MoveDownLink_ServerClick(object sender, EventArgs e)
        {
            SetSelectedTab();
            MoveSelectedColumn(1);
        }

        /// <summary>
        /// Moves all checked chosen boxes as one block, starting one slot above or below the
        /// topmost checked box. Example with [A, B, C, D] and B and C checked: up gives [B, C, A,
        /// D], down gives [A, D, B, C]. The insert position is clamped to the list bounds, so at
        /// the top or bottom the block stays in place.
        /// </summary>
        private void MoveSelectedColumn(int increment)
        {
            // Called again after the click handlers; the tab script is emitted only once because
            // its registration key is already present.
            SetSelectedTab();
            // Don't move anything if the increment is 0 or if there are no selected columns
            if (increment == 0 || SelectedCheckboxes.Count == 0)
            {
                return;
            }

            // min ends as the index of the topmost checked box, since the loop runs from the end.
            int min = -1;
            List<CheckBox> checkedBoxes = new List<CheckBox>();
            // Get the selected boxes and remove them from the panel
            // Save the lowest item position so the increment can be
            // relative to the lowest item.
            for (int i = SelectedCheckboxes.Count - 1; i >= 0; i--)
            {
                // Checked boxes are collected bottom-up and removed so the remaining indexes stay
                // valid.
                if (SelectedCheckboxes[i].Checked)
                {
                    min = i;
                    checkedBoxes.Add(SelectedCheckboxes[i]);
                    SelectedCheckboxes.RemoveAt(i);
                }
            }

            // Stop if not ontrols were affected
            if (checkedBoxes.Count == 0)
            {
                // Nothing checked means no change, no save and no redraw.
                return;
            }

            // reverse the current order before moving so to 
            // preserve order when inserting into the panel
            checkedBoxes.Reverse();

            // Move the controls based on the lowest value
            SelectedCheckboxes.InsertRange(Math.Max(0, Math.Min(min + increment, SelectedCheckboxes.Count)), checkedBoxes);

            // Read after the reorder, so the saved cookie and view state follow the new order with
            // Name first.
            ArrayList cols = GetCurrentlySelectedColumns();

            // Save changes
            if(m_AutoSave)
            {
                SaveSelectedColumnsToCookie(cols, Page, Connection, CookieName);    
            }

            // Update the checkbox collection and
            // reselect the moved checkboxes
            PopulateSelectLists();
            // Boxes are found again by ID, since rebuilding creates new checkbox objects with the
            // same value-derived IDs. ToDictionary throws if two moved boxes share an ID, which
            // happens only when the same column is chosen twice.
            var dictionary = checkedBoxes.ToDictionary(cb => cb.ID, cb => true);
            foreach (CheckBox cb in SelectedCheckboxes)
            {
                if (dictionary.ContainsKey(cb.ID))
                {
                    cb.Checked = true;
                }
            }
        }

        /// <summary>
        /// Button handler; a click always re-selects the tab.
        /// </summary>
        private void RestoreDefaults_ServerClick(object sender, EventArgs e)
        {
            RestoreDefaults_ServerClick(sender, e, false);
        }



        /// <summary>
        /// Resets to the profile settings. If the cookie exists, its subkey is set to the marker
        /// and the cookie is expired, so the browser drops it. fromResetPage skips the tab script
        /// for callers that are not this control's button.
        /// </summary>
        private void RestoreDefaults_ServerClick(object sender, EventArgs e, Boolean fromResetPage)
        {
            if (!fromResetPage)
            {
                SetSelectedTab();
            }

            HttpCookie XCookie = Page.Request.Cookies[CookieName];

            if(XCookie!=null)
            {
                // The marker is set on the request's own cookie object, so GetSelectedColumns
                // below already reads user settings in this same request.
                XCookie.Values[CreateKey(Connection)] = USE_USER_SETTINGS;
                // A past expiry makes the browser delete the cookie, so later requests also fall
                // back to settings.
                XCookie.Expires = DateTime.Now.AddDays(-1d);
                XCookie.Path = Page.Request.ApplicationPath;

                // Hackish, but works for development purposes.
                if (Page.Request.Url.Host == "localhost")
                {
                    XCookie.Path = Page.Request.ApplicationPath;
                } 
        
                // Without this, the browser keeps the old cookie.
                Page.Response.Cookies.Add(XCookie);
            }

            // Reloads from settings or defaults and redraws; this happens whether or not a cookie
            // existed.
            SelectedColumns = GetSelectedColumns(Page,Connection,CookieName,null);
            PopulateSelectLists();
        }

        #endregion

        # region properties

        /// <summary>
        /// Chosen columns as SystemColumn values and field-name strings, kept in view state between
        /// the handlers of one postback; OnLoad replaces it on every request.
        /// </summary>
        private ArrayList SelectedColumns
        {
            get
            {
                return (ArrayList)ViewState[ "SelectedColumns" ];
            }
            set
            {
                ViewState[ "SelectedColumns" ] = value;
            }
        }

        #endregion

        /// <summary>
        /// Turns a key into a string of hex digits, valid as a control ID whatever characters the
        /// column name has. Each char is copied as two bytes; on a little-endian host "s_5" becomes
        /// bytes 73 00 5F 00 35 00 and so "73005F003500".
        /// </summary>
        private string GetUniqueId(string key)
        {
            byte[] keyBytes = new byte[key.Length * sizeof(char)];
            System.Buffer.BlockCopy(key.ToCharArray(), 0, keyBytes, 0, keyBytes.Length);
            return BitConverter.ToString(keyBytes).Replace("-", string.Empty);
        }

        /// <summary>
        /// Entry point for callers outside this control's button; runs the same reset path.
        /// </summary>
        public void Reset(Boolean fromResetPage)
        {
            RestoreDefaults_ServerClick(null, null, fromResetPage);
        }

        /// <summary>
        /// Emits a script that, once the DOM is loaded, marks the OptionItem element for the tab as
        /// selected, shows its Section elements and clicks its OptionLink. It uses the jQuery
        /// registered in OnPreRender, and each tab's script is registered once per page.
        /// </summary>
        private void AddSetSelectedTabScript(string selectedTab)
        {
            const string scriptKeyPart1 = "document.addEventListener('DOMContentLoaded', function () {";
            string scriptKeyPart2 = "$('#OptionItem" + selectedTab + "').attr('class', 'selected');";
            string scriptKeyPart3 = "$('.Section" + selectedTab + "').attr('style', 'display: inline');";
            string scriptKeyPart4 = "$('#OptionLink" + selectedTab + "')[0].click();";
            const string scriptKeyPart5 = "});";
            const string stringKeyPart2 = "SetSelectedTab";
            string script = scriptKeyPart1 +scriptKeyPart2 + scriptKeyPart3 + scriptKeyPart4 + scriptKeyPart5;
            // The key includes the tab letter, so repeated calls for the same tab in one request
            // add the script only once.
            if (!Page.ClientScript.IsClientScriptBlockRegistered(GetType(), stringKeyPart2 + selectedTab))
            {
                Page.ClientScript.RegisterClientScriptBlock(GetType(), stringKeyPart2 + selectedTab, WebLinkCommon.ContentSecurityPolicy.SurroundScriptWithSecureTags(script, PageNonce));
            }
        }

        #endregion

        // Class for holding selected column info
        // type: object, from ColumnDef.Type
        // width: unit Value, from ColumnDef.WidthVal
        internal class SelectedColumn
        {
            internal object type;
            /// <summary>
            /// Set only from profile settings; entries read from the cookie or the defaults keep 0.
            /// </summary>
            internal int width;
        }
    }
}
