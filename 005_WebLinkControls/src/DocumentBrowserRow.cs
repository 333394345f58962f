/*
 * Renders one row of a document browser list. It picks the name icon and its CSS classes, sets an
 * accessible label, adds a download link for electronic files when the list asks for one, and
 * appends one table cell per metadata column. Row data such as the extension, shortcut target,
 * template and column lists is kept in ViewState so it survives postbacks, and it must be set
 * before ShowIcon or ShowRow reads it. AddCells must run before the icon methods and OnPreRender,
 * because it creates the DownloadLink they write to. Multi-value columns get a hover popover whose
 * lines come from GetFieldDataArrayFromEntryId, which lays grouped template fields out as titled
 * rows or falls back to one string per stored value.
 */
using System;
using System.Collections;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;
using System.Text.RegularExpressions;
using System.Web.UI.HtmlControls;
using WebLinkCommon;

namespace WebLinkControls
{
    internal class DocumentBrowserRow : EntryRow
    {
        /// <summary>
        /// Single-bit masks tested against EntryFlags with bitwise AND. The icon and label code
        /// checks the file bit first, then record folder, record series and folder, and the first
        /// set bit decides how the entry is shown.
        /// </summary>
        private const uint EntryFlagIsFile = 16u;
        private const uint EntryFlagIsRecordFolder = 64u;
        private const uint EntryFlagIsRecordSeries = 128u;
        private const uint EntryFlagIsFolder = 256u;

        /// <summary>
        /// Holds DownloadLink. AddCells creates both on every call, but puts the cell into the row
        /// only when the parent list shows the download button.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlTableCell DownloadFileCell;
        internal System.Web.UI.HtmlControls.HtmlAnchor DownloadLink;

        internal DocumentBrowserRow()
        {
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Runs after the base pre-render. The tooltip is set on DownloadLink whether or not
            // its cell was added to the row, which works because AddCells always creates the link.
            DownloadLink.Title = m_strings.GetString("STR_DOWNLOAD_EDOC");
        }

        /// <summary>
        /// Applies the same icon, class and aria-label logic as ShowIcon, and also returns the
        /// final image source and class string through the out parameters.
        /// </summary>
        public void getIconInfo(out string source, out string className)
        {
            // Resets the background image, the download link class and the icon class first, so a
            // row rendered again does not keep styling from an earlier entry type.
            NameIcon.Style.Remove("background-image");
            DownloadLink.Attributes.Remove("class");
            NameIcon.Attributes["class"] = "DocumentBrowserNameImage";
            string descriptiveText;
            // files
            if ((EntryFlags & EntryFlagIsFile) != 0)
            {
                NameIcon.Attributes["class"] = "DocumentBrowserNameImage ElectronicFileIcon";
                // Appends the upper-cased extension as a class: Extension "pdf" gives
                // "DocumentBrowserNameImage ElectronicFileIcon EdocPDF". Extension must be
                // non-null for file entries, since ToUpper is called on it.
                NameIcon.Attributes["class"] = NameIcon.Attributes["class"] + " Edoc" + Extension.ToUpper(); // add file extension as class to MultiContentImage
                // An entry counts as a shortcut when LinkTo is non-zero and differs from its own
                // EntryID. File shortcuts show the shortcut image; plain files get a spacer so the
                // CSS class supplies the picture.
                if (LinkTo != EntryID && LinkTo != 0)
                {
                    NameIcon.Src = "~/images/EdocShortcut.gif";
                }
                else
                {
                    NameIcon.Src = "~/images/spacer.gif";    // for espace setup with an HTML background image
                }

                // The download anchor gets a javascript: href and a single icon div only when the
                // parent list is set to show the download button.
                if (ParentList.ShowDownloadEdocButton)
                {
					DownloadLink.Attributes["class"] = "DownloadElectFile"; 
					// get the data to open the electronic file as HTML
                    string openElecFileJS = GetOpenElecFileJS();
                    DownloadLink.Attributes["href"] = openElecFileJS;
                    HtmlGenericControl child = new HtmlGenericControl("div");
					child.Attributes["class"] = "WLIcon16 DownloadIcon DownloadElectFileImage";
					DownloadLink.Controls.Clear(); // get rid of the children containers laid down in the design view
					DownloadLink.Controls.Add(child);
				}
            }
            // shortcuts to files or folders
            else if (LinkTo != EntryID && LinkTo != 0)
            {
                // Shortcuts and other entries never get a download child, so any child left from
                // an earlier rendering is removed.
                DownloadLink.Controls.Clear();
                string pathToIcon = WebLinkCommon.IconHelper.GetPathToIcon(EntryFlags, true, TemplateColor, TemplateID);
                if (TemplateID == 0) // noncolored icon
                    NameIcon.Src = pathToIcon;
                else // colored icon
                {
                    // Colored template icons are set as a CSS background, with the shortcut image
                    // drawn over them as Src. ResolveUrl turns the app-relative path into one the
                    // browser can load inside url().
                    NameIcon.Style["background-image"] = "url(" + Page.ResolveUrl(pathToIcon) + ")";
                    NameIcon.Src = "~/images/EdocShortcut.gif";
                }
            }
            // All other entries
            else
            {
                DownloadLink.Controls.Clear();
                // Passing false asks IconHelper for the non-shortcut icon, the counterpart of the
                // true passed in the shortcut branch.
                string pathToIcon = WebLinkCommon.IconHelper.GetPathToIcon(EntryFlags, false, TemplateColor, TemplateID);
                NameIcon.Src = pathToIcon;

                // Entries with none of the record series, record folder or folder bits keep only
                // the base image class.
                if(((EntryFlags & EntryFlagIsRecordSeries) == 0) &&
                    ((EntryFlags & EntryFlagIsRecordFolder) == 0) &&
                    ((EntryFlags & EntryFlagIsFolder) == 0))
                {
                    NameIcon.Attributes["class"] = "DocumentBrowserNameImage";
                }
            }

            // Read after all branches, so the out values reflect whatever the chosen branch
            // assigned.
            source = NameIcon.Src;
            className = NameIcon.Attributes["class"];
            
            NameCell.Attributes["class"] = "DocumentBrowserCell";
            
            // Strings are loaded before the GetString calls that build the label below.
            m_strings.LoadStrings();

            descriptiveText = String.Empty;
            // The first matching bit wins in this order, so an entry with both the file and folder
            // bits is labelled by its extension.
            if ((EntryFlags & EntryFlagIsFile) != 0)
            {
                descriptiveText = Extension;
            }
            else if ((EntryFlags & EntryFlagIsRecordFolder) != 0)
            {
                descriptiveText = m_strings.GetString("STR_RECORD_FOLDER");
            }
            else if ((EntryFlags & EntryFlagIsRecordSeries) != 0)
            {
                descriptiveText = m_strings.GetString("STR_RECORD_SERIES");
            }
            else if ((EntryFlags & EntryFlagIsFolder) != 0)
            {
                descriptiveText = m_strings.GetString("STR_FOLDER");
            }
            else
            {
                descriptiveText = m_strings.GetString("STR_DOCUMENT");
            }
            // add a shortcut to the prefix
            if (LinkTo != EntryID && LinkTo != 0)
            {
                // Example: a shortcut to a folder named Plans gets the label "Plans", then the
                // shortcut text, then the folder text, joined by spaces.
                descriptiveText = m_strings.GetString("STR_SHORTCUT_TO") + " " + descriptiveText;
            }
            NameLink.Attributes["aria-label"] = Name + " " + descriptiveText;
        }
    
        /// <summary>
        /// Same rendering as getIconInfo, without the out values; this is the EntryRow override
        /// that the base row calls.
        /// </summary>
        internal override void ShowIcon()
        {
            NameIcon.Style.Remove("background-image");
            DownloadLink.Attributes.Remove("class");
            NameIcon.Attributes["class"] = "DocumentBrowserNameImage";
            string descriptiveText;
            // files
            if ((EntryFlags & EntryFlagIsFile) != 0)
            {
                NameIcon.Attributes["class"] = "DocumentBrowserNameImage ElectronicFileIcon";
                // Extension must be set for file entries here as well, because ToUpper runs on it.
                NameIcon.Attributes["class"] = NameIcon.Attributes["class"] + " Edoc" + Extension.ToUpper(); // add file extension as class to MultiContentImage
                // Same shortcut test as in the branch below and in the label prefix: LinkTo
                // non-zero and not equal to EntryID.
                if (LinkTo != EntryID && LinkTo != 0)
                {
                    NameIcon.Src = "~/images/EdocShortcut.gif";
                }
                else
                {
                    NameIcon.Src = "~/images/spacer.gif";    // for espace setup with an HTML background image
                }

                // The download anchor is filled only when the parent list shows the download
                // column; otherwise it keeps whatever class reset left it with.
                if (ParentList.ShowDownloadEdocButton)
                {
                    DownloadLink.Attributes["class"] = "DownloadElectFile";
                    // get the data to open the electronic file as HTML
                    string openElecFileJS = GetOpenElecFileJS();
                    DownloadLink.Attributes["href"] = openElecFileJS;
                    HtmlGenericControl child = new HtmlGenericControl("div");
                    child.Attributes["class"] = "WLIcon16 DownloadIcon DownloadElectFileImage";
                    DownloadLink.Controls.Clear(); // get rid of the children containers laid down in the design view
                    DownloadLink.Controls.Add(child);
                }
            }
            // shortcuts to files or folders
            else if (LinkTo != EntryID && LinkTo != 0)
            {
                // No download child for shortcuts; earlier children are cleared.
                DownloadLink.Controls.Clear();
                string pathToIcon = WebLinkCommon.IconHelper.GetPathToIcon(EntryFlags, true, TemplateColor, TemplateID);
                if (TemplateID == 0) // noncolored icon
                    NameIcon.Src = pathToIcon;
                else // colored icon
                {
                    // A template id of zero means a plain icon in Src; otherwise the colored icon
                    // becomes the background and the shortcut overlay becomes Src.
                    NameIcon.Style["background-image"] = "url(" + Page.ResolveUrl(pathToIcon) + ")";
                    NameIcon.Src = "~/images/EdocShortcut.gif";
                }
            }
            // All other entries
            else
            {
                DownloadLink.Controls.Clear();
                string pathToIcon = WebLinkCommon.IconHelper.GetPathToIcon(EntryFlags, false, TemplateColor, TemplateID);
                NameIcon.Src = pathToIcon;

                // Record series, record folders and folders keep any class IconHelper-based
                // styling relies on; every other entry is reset to the base class.
                if (((EntryFlags & EntryFlagIsRecordSeries) == 0) &&
                    ((EntryFlags & EntryFlagIsRecordFolder) == 0) &&
                    ((EntryFlags & EntryFlagIsFolder) == 0))
                {
                    NameIcon.Attributes["class"] = "DocumentBrowserNameImage";
                }
            }

            NameCell.Attributes["class"] = "DocumentBrowserCell";

            // Loads localized strings before the label lookups below.
            m_strings.LoadStrings();

            descriptiveText = String.Empty;
            // The label text is the extension for files, otherwise the localized type name,
            // checked in the same bit order as the icon.
            if ((EntryFlags & EntryFlagIsFile) != 0)
            {
                descriptiveText = Extension;
            }
            else if ((EntryFlags & EntryFlagIsRecordFolder) != 0)
            {
                descriptiveText = m_strings.GetString("STR_RECORD_FOLDER");
            }
            else if ((EntryFlags & EntryFlagIsRecordSeries) != 0)
            {
                descriptiveText = m_strings.GetString("STR_RECORD_SERIES");
            }
            else if ((EntryFlags & EntryFlagIsFolder) != 0)
            {
                descriptiveText = m_strings.GetString("STR_FOLDER");
            }
            else
            {
                descriptiveText = m_strings.GetString("STR_DOCUMENT");
            }
            // add a shortcut to the prefix
            if (LinkTo != EntryID && LinkTo != 0)
            {
                descriptiveText = m_strings.GetString("STR_SHORTCUT_TO") + " " + descriptiveText;
            }
            // The aria-label joins the entry name and its type text, such as the extension or
            // folder type, with the shortcut prefix when applicable.
            NameLink.Attributes["aria-label"] = Name + " " + descriptiveText;
        }

        /// <summary>
        /// Builds a javascript: href that opens the download URL in a new window. FollowShortcut
        /// resolves shortcuts, so the link uses the destination entry's id, name and extension
        /// rather than the shortcut's own.
        /// </summary>
        private string GetOpenElecFileJS()
        {
            // get the full local path to the electronic storage document
            EntryInfo OpenedEntry = Connection.OpenEntries.GetEntry(EntryID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
            // The extension comes from the electronic file info, not from the row's Extension
            // property.
            EFileInfo openedEfile = WLConnection.GetEFileInfo(OpenedEntry.Id, Connection);
            string downloadEdocLink = Page.ResolveClientUrl(Util.UrlHelper.GetEfileDownloadLink(Connection.DbOrRepoParam, OpenedEntry.Id, OpenedEntry.Name, openedEfile.Extension));
            // Single quotes are backslash-escaped because the URL is placed inside a single-quoted
            // JavaScript string.
            string openElecFileJS = String.Format("window.open('{0}')", downloadEdocLink.Replace("'", "\\'"));
            // Braces are doubled for String.Format. The wrapping function returns nothing, so the
            // javascript: URL evaluates to undefined and the current page stays in place.
            string href = String.Format("javascript:(function() {{ {0} }})()", openElecFileJS);
            return href;
        }

        /// <summary>
        /// Number of leading cells ShowRow keeps before appending column cells: one, plus one for
        /// the download cell when that button is shown.
        /// </summary>
        internal virtual int RequiredColumnCount
        {
            get
            {
                return ParentList.ShowDownloadEdocButton ? 2 : 1;
            }
        }
     
        // Bind the data to the html table cells in the row
        internal override bool ShowRow()
        {    
            // If the base row declines to show, no column cells are built and false is passed up.
            if (!base.ShowRow())
            { 
                return false;
            }

            System.Collections.ArrayList columns = ColumnValues;

            UserSettings tempUserSettings = Connection.SettingsCache.GetUserSettings(Connection);
            // Links in column values are on unless the user setting turns them off; true is the
            // default passed in.
            string linkValue = tempUserSettings["[WebLink]InsertLinksColumns"];
            bool insertLinks = UserSettings.GetBooleanValue(linkValue, true);
            
            // With no column values, the row keeps its design-time cells and still returns true.
            if (columns != null)
            {
                // remove cells that were added to the table at design time
                while (DisplayRow.Cells.Count > RequiredColumnCount)
                {
                    // Removing at a fixed index shifts later cells down. With 5 cells and a count
                    // of 2, index 2 is removed three times, leaving 2 cells.
                    DisplayRow.Cells.RemoveAt(RequiredColumnCount);
                }
                

                // ColumnValues, ColumnNames and MultiValueSuffixes are read by the same index, so
                // the last two need at least as many entries as the values.
                for (int i = 0; i < columns.Count; ++i)
                {
                    string strColumn = (string)columns[i];

                    HtmlTableCell cell = new HtmlTableCell();
                    cell.Attributes["class"] = "DocumentBrowserCell";
                    // A non-empty suffix marks a multi-value column. Its cell gets Bootstrap-style
                    // popover attributes whose content lists every value of that field.
                    if (!String.IsNullOrEmpty((string)MultiValueSuffixes[i]))
                    {
                        cell.Attributes["data-toggle"] = "popover";
                        cell.Attributes["data-placement"] = "bottom";
                        cell.Attributes["data-trigger"] = "hover";
                        string strContent = "";
                        // This can return null when the lookup fails, and an empty list is then
                        // used instead.
                        string[] contentForPopover = GetFieldDataArrayFromEntryId(EntryID, (string)ColumnNames[i], TemplateID, Connection) ?? new string[0];
                        bool isGroupMember = false;
                        // Lines starting with a newline are group titles and lines starting with a
                        // tab are group members, matching the prefixes
                        // GetFieldDataArrayFromEntryId adds. Each value is HTML-encoded before it
                        // goes into its span.
                        foreach (string strValue in contentForPopover)
                        {
                            string styles = "popover-content-line";
                            if (strValue.StartsWith("\n"))
                            {
                                styles += " popover-group-title";
                                isGroupMember = true;
                            }
                            else if (strValue.StartsWith("\t"))
                            {
                                styles += " indented";
                            }
                            strContent += String.Format("<span class=\"{0}\">{1}</span><br>", styles, HttpUtility.HtmlEncode(strValue));
                        }

                        // If any group title was seen, the column's suffix becomes " (*)", which
                        // is rendered after the value further down.
                        if (isGroupMember)
                        {
                            MultiValueSuffixes[i] = " (*)";
                        }

                        cell.Attributes["data-content"] = strContent;
                        // data-html lets the popover render the span and br markup instead of
                        // showing it as text.
                        cell.Attributes["data-html"] = "true";
                    }

                    // nobr keeps the value and its suffix on one line.
                    System.Web.UI.HtmlControls.HtmlGenericControl nobr = new System.Web.UI.HtmlControls.HtmlGenericControl("nobr");
                    cell.Controls.Add(nobr);

                    System.Web.UI.HtmlControls.HtmlGenericControl span = new System.Web.UI.HtmlControls.HtmlGenericControl("span");
                    nobr.Controls.Add(span);

                    if (insertLinks)
                    {
                        // Only the first URL found becomes the href, while the anchor text is the
                        // full column value. A value with no URL is shown as plain text.
                        string tempUrl = ExtractUrl(strColumn);
                        if (!String.IsNullOrEmpty(tempUrl))
                        {
                            System.Web.UI.HtmlControls.HtmlGenericControl href = new System.Web.UI.HtmlControls.HtmlGenericControl("a");
                            href.Attributes["href"] = tempUrl;
                            href.Attributes["target"] = "_blank";
                            href.InnerText = strColumn;
                            span.Controls.Add(href);
                        }
                        else
                        {
                            span.InnerText = strColumn;
                        }
                    }
                    else
                    {
                        span.InnerText = strColumn;
                    }

                    if (!String.IsNullOrEmpty((string)MultiValueSuffixes[i]))
                    {
                        HtmlGenericControl em = new HtmlGenericControl("span");
                        // The suffix goes in as markup wrapped in em, unlike column values, which
                        // are set through InnerText.
                        em.InnerHtml = String.Format("<em>{0}</em>", (string)MultiValueSuffixes[i]);
                        nobr.Controls.Add(em);
                    }

                    //add entry for column header, content, and aria label for tabbing support
                    cell.Attributes["tabindex"] = "0";
                    // Screen readers hear the column name, then the value, or the localized BLANK
                    // string when the value is empty.
                    cell.Attributes["aria-label"] = (string)ColumnNames[i] + " " + (String.IsNullOrEmpty(strColumn) ? m_strings.GetString("BLANK") : strColumn); 

                    DisplayRow.Cells.Add(cell);
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the first URL-like substring, or an empty string for null, empty or non-matching
        /// input, because Match.Value is empty when nothing matches.
        /// </summary>
        private string ExtractUrl(string str)
        {
            if (String.IsNullOrEmpty(str))
            {
                return "";
            }


            string tempUrl = Regex.Match(str, @"((https?:\/\/|(https?:\/\/)?www\.)[-a-zA-Z0-9@:%._\+~#=]{2,256}\.[a-z]{2,6}\b([-a-zA-Z0-9@:%_\+.~#?&//=]*))").Value;

            if (!String.IsNullOrEmpty(tempUrl) && tempUrl.StartsWith("www"))
            {
                tempUrl = "http://" + tempUrl;
            }

            return tempUrl;
        }

        internal override void AddCells()
        {
                // Both controls are created on every call, so later code can write to DownloadLink
                // even when the column is hidden. When the column is shown, the download cell is
                // added before any cells from base.AddCells.
                DownloadFileCell = new HtmlTableCell();               
                DownloadLink = new HtmlAnchor();
            if (ParentList.ShowDownloadEdocButton)
            {
                DisplayRow.Cells.Add(DownloadFileCell);
                DownloadFileCell.Controls.Add(DownloadLink);
            }
            base.AddCells();
        }

        // properties
        internal virtual string Extension
        {
            set
            {
                // Kept in ViewState so it survives postbacks; reads as null when never set.
                ViewState["Extension"] = value;
            }
            get
            {
                return (string)ViewState["Extension"];
            }
        }

        internal override int LinkTo
        {
            set
            {
                ViewState["LinkTo"] = value;
            }
            get
            {
                // Unboxed with no null check, so LinkTo must be assigned before it is read.
                // TemplateID and TemplateColor follow the same rule.
                return (int)ViewState["LinkTo"];
            }
        }

        internal override int HitCount
        {
            set
            {
                ViewState["HitCount"] = value;
            }
            get
            {
                // Unlike LinkTo, HitCount falls back to 0 when never set.
                if (ViewState["HitCount"] == null)
                {   
                    return 0;
                }
                
                return (int)ViewState["HitCount"];
            }
        }

        internal virtual int TemplateID
        {
            set
            {
                ViewState["TemplateID"] = value;
            }
            get
            {
                return (int)ViewState["TemplateID"];
            }
        }

        internal virtual int TemplateColor
        {
            set
            {
                ViewState["TemplateColor"] = value;
            }
            get
            {
                return (int)ViewState["TemplateColor"];
            }
        }

        internal System.Collections.ArrayList ColumnValues
        {
            set
            {
                ViewState["ColumnValues"] = value;
            }
            get
            {
                return (System.Collections.ArrayList)ViewState["ColumnValues"];
            }
        }

        /// <summary>
        /// ShowRow reads this list by column index and, for grouped columns, writes " (*)" into it
        /// at that index.
        /// </summary>
        internal System.Collections.ArrayList MultiValueSuffixes
        {
            set
            {
                ViewState["MultiValueSuffixes"] = value;
            }
            get
            {
                return (System.Collections.ArrayList)ViewState["MultiValueSuffixes"];
            }
        }

        internal System.Collections.ArrayList ColumnNames
        {
            set
            {
                ViewState["ColumnNames"] = value;
            }
            get
            {
                return (System.Collections.ArrayList)ViewState["ColumnNames"];
            }
        }

        private string GetFieldDataFromEntryId(int entryId, string fieldName, int templateId, WLConnection conn)
        {
            // Example: values a, empty and b join to "a; ; b", and the Replace turns that into "a;
            // b".
            return String.Join("; ", GetFieldDataArrayFromEntryId(entryId, fieldName, templateId, conn)).Replace("; ;", ";"); // Separating multiple values isn't consistent in V10. Just clean it up anyway.
        }

        /// <summary>
        /// Returns display strings for one field of an entry, or null when anything outside the
        /// group path throws. If the entry's template puts the field in a group, each group row
        /// becomes a newline-prefixed title followed by tab-prefixed "name: value" lines; otherwise
        /// each stored value becomes one string.
        /// </summary>
        public string[] GetFieldDataArrayFromEntryId(int entryId, string fieldName, int templateId, WLConnection conn)
        {
            try
            {
                // Field info is fetched first. A failure here skips both paths and the method
                // returns null.
                FieldInfo fi = conn.FieldCache.RetrieveTemplateField(conn.Session, fieldName);
                bool treatAsMultipleColumnArray = false;

                try
                {
                    TemplateInfo ti = null;
                    // Templates are looked up only for positive ids. With none, groupId stays 0
                    // and the plain path below runs.
                    if (templateId > 0)
                    {
                        ti = conn.FieldCache.RetrieveTemplate(conn.Session, templateId);
                    }
                    int groupId = 0;
                    if (ti != null)
                    {
                        groupId = ti.GetFieldGroupId(fieldName);
                    }

                    if (groupId > 0) // Treat as multicolumn array: this field is in a group target of a template assigned to this entry!
                    {
                        treatAsMultipleColumnArray = true;

                        int maxGroupMemberRowNum = 0;
                        FieldValueCollection fvc = Obnevio.RepositoryAccess.Entry.GetFieldValues(entryId, conn.Session);

                        Dictionary<int, Dictionary<int, object>> FieldIdByRowNumToValue = new Dictionary<int, Dictionary<int, object>>();

                        bool UseHijri = GlobalUserSettings.GetUseHijri(HttpContext.Current.Request);

                        // Collects every template field that shares the group, not only the
                        // requested field, so the popover shows whole group rows.
                        foreach (FieldInfo f in ti.Fields)
                        {
                            if (ti.GetFieldGroupId(f.Name) == groupId)
                            {
                                List<int> rowNums = fvc.GetFieldRowNumbers(f.Name);
                                object objVal = fvc[f.Name];

                                if (objVal != null)
                                {
                                    object[] aVals;
                                    if (objVal is Array)
                                    {
                                        aVals = (object[])objVal;
                                    }
                                    else // turn a scalar value into an array with a single member, so logic can be the same for a scalar or multi
                                    {
                                        aVals = new object[1];
                                        aVals[0] = objVal;
                                    }

                                    // Row numbers and values are walked together by position, so
                                    // there must be a value for each row number.
                                    for (int rowPtr = 0; rowPtr < rowNums.Count; ++rowPtr)
                                    {
                                        int rowNum = rowNums[rowPtr];
                                        object val = aVals[rowPtr];

                                        if (rowNum == 0 && val != null) // No group-member index for a field w no target defined?
                                        {   // Assign a row number based on the occurence # for the field
                                            // Example: two values whose row numbers are both 0
                                            // land in rows 1 and 2.
                                            rowNum = rowPtr + 1;
                                        }

                                        if (!FieldIdByRowNumToValue.ContainsKey(f.Id)) // key not already in the dictionary?
                                        {
                                            FieldIdByRowNumToValue[f.Id] = new Dictionary<int, object>();
                                        }
                                   
                                        // A later value for the same field and row overwrites the
                                        // earlier one. The highest row seen sets how many rows are
                                        // printed.
                                        FieldIdByRowNumToValue[f.Id][rowNum] = val;
                                        maxGroupMemberRowNum = Math.Max(maxGroupMemberRowNum, rowNum);
                                    }
                                }
                            }
                        }
                        


                        // OK, now we have a sparse multidimensional array FieldIdByRowNumToValue[FieldID][RowNum] defined for the group
                        // contaiing data we're interested in. Convert the data to strings. Group-member rows will be separated by tabs;
                        // if a member isn't defined for a specific row, treat it as a blank string.
                        if (treatAsMultipleColumnArray) // Convert the content from FieldIdByRowNumToValue[FieldID][RowNum] into a simple string array for consumption higher up the chain
                        {
                            List<string> vsResults = new List<string>();
                            // Rows are numbered from 1. A row with no member values still gets its
                            // title line.
                            for (int rowNum = 1; rowNum <= maxGroupMemberRowNum; ++rowNum)
                            {
                                // The group name is looked up for each row, so a named group
                                // repeats the same title before every row. Unnamed groups use the
                                // localized GROUP_NUMBER text formatted with the row number.
                                string groupName = ti.GetFieldGroupNameById(groupId);
                                if (groupName != null && groupName.Length > 0)
                                {
                                    vsResults.Add("\n" + groupName);
                                }
                                else
                                {
                                    m_strings.LoadStrings();
                                    vsResults.Add(String.Format("\n" + m_strings.GetString("GROUP_NUMBER"), rowNum));
                                }

                                // Dates use the session locale's culture, unless the browser sends
                                // accept languages; then the first one, mapped by
                                // UserLanguagesParser, is used.
                                SessionLocale sessloc = ((ObnevioObject)fi).Session.GetSessionLocale();
                                System.Globalization.CultureInfo ci = sessloc.Session.Locale;
                                if (HttpContext.Current.Request.UserLanguages != null && HttpContext.Current.Request.UserLanguages.Length > 0)
                                {
                                    string supportedLanguage = Internationalizer.UserLanguagesParser(HttpContext.Current.Request.UserLanguages[0]);
                                    ci = System.Globalization.CultureInfo.GetCultureInfo(supportedLanguage);
                                }

                                foreach (FieldInfo f in ti.Fields)
                                {
                                    // Only fields with a value stored for this row produce a
                                    // member line, in template field order.
                                    if (FieldIdByRowNumToValue.ContainsKey(f.Id) && FieldIdByRowNumToValue[f.Id].ContainsKey(rowNum))
                                    {
                                        string fieldData = "\t"; // prepend a tab to this member so it's identified as a group member instead of a group name
                                        string fieldName2 = f.Name;
                                        // The display name replaces the raw field name when one is
                                        // found.
                                        string displayName = FolderListingService.GetDisplayName(fieldName2, conn, conn.GetFieldProperties(conn));
                                        if (displayName != null)
                                        {
                                            fieldName2 = displayName;
                                        }

                                        fieldData += fieldName2;
                                        fieldData += ": ";

                                        object value = FieldIdByRowNumToValue[f.Id][rowNum];
                                        if ((f.FieldType == FieldType.DateTime || f.FieldType == FieldType.Date || f.FieldType == FieldType.Time)
                                           )
                                        {
                                            // Date, time and datetime values are formatted through
                                            // the helper with the chosen culture and the field's
                                            // own locale format.
                                            LocaleFormat lf = Util.FieldValueHelper.GetLocaleFormat(f.Format);
                                            fieldData += Util.FieldValueHelper.GetDateTimeFormattedAsString(ci, f, sessloc, lf, value);
                                        }
                                        else if (f.FieldType == FieldType.Number)
                                        {
                                            // Decimal is the default locale format; the Double,
                                            // Long and Currency field formats map to their
                                            // matching locale formats.
                                            LocaleFormat lf = LocaleFormat.Decimal;
                                            if (f.Format == FieldFormat.Double)
                                                lf = LocaleFormat.Double;
                                            else if (f.Format == FieldFormat.Long)
                                                lf = LocaleFormat.LongInteger;
                                            else if (f.Format == FieldFormat.Currency)
                                                lf = LocaleFormat.Currency;
                                            // A null number writes an empty string back into the
                                            // map and leaves the line as just the tab, the name
                                            // and the colon.
                                            if (value == null)
                                            {
                                                FieldIdByRowNumToValue[f.Id][rowNum] = String.Empty;
                                            }
                                            else if (f.Format == FieldFormat.Custom && !String.IsNullOrEmpty(f.FormatPattern))
                                            {
                                                fieldData += sessloc.FormatCustom(value, f.FormatPattern);
                                            }
                                            else if (f.Format == FieldFormat.Currency)
                                            {
                                                fieldData += sessloc.FormatCurrency(value, f.Currency);
                                            }
                                            else
                                            {
                                                fieldData += sessloc.Format(value, lf);
                                            }
                                        }
                                        else
                                        {
                                            // All other field types use ToString on the stored
                                            // value.
                                            fieldData += value.ToString();
                                        }

                                        vsResults.Add(fieldData);


                                    }
                                }
                            }
                            string[] aStrings = vsResults.ToArray();
                            return aStrings;
                        }
                    }

                }
                catch (Exception e)
                {
                    // A failure in the group path is logged as a warning, and the plain
                    // single-field path below runs instead.
                    WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.Warning);
                    // Non-template field: try the old method
                }
                // Plain path: reads the field's stored value for the entry, which may be a scalar
                // or an array.
                object val2 = Obnevio.RepositoryAccess.Entry.GetFieldValue(entryId, fieldName, conn.Session);
                object[] aVals2;
                if (val2 is Array)
                    aVals2 = (object[])val2;
                else // turn a scalar value into an array with a single member, so logic can be the same for a scalar or multi
                {
                    // A null value also becomes a one-element array, which produces a single empty
                    // string.
                    aVals2 = new object[1];
                    aVals2[0] = val2;
                }


                string[] fieldVals = null;
                fieldVals = new string[aVals2.Length];
                {                    
                    // Formatting follows the field info's type, using the current culture and that
                    // type's format string. Null elements become empty strings.
                    switch (fi.FieldType)
                    {
                        case FieldType.Date:
                            for (int i = 0; i < aVals2.Length; i++)
                            {
                                fieldVals[i] = "";
                                if (aVals2[i] != null)
                                {
                                    fieldVals[i] = String.Format(System.Globalization.CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.Date), (DateTime)aVals2[i]);
                                }
                            }
                            break;
                        case FieldType.Time:
                            for (int i = 0; i < aVals2.Length; i++)
                            {
                                fieldVals[i] = "";
                                if (aVals2[i] != null)
                                {
                                    fieldVals[i] = String.Format(System.Globalization.CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.Time), (DateTime)aVals2[i]);
                                }
                            }
                            break;
                        case FieldType.DateTime:
                            for (int i = 0; i < aVals2.Length; i++)
                            {
                                fieldVals[i] = "";
                                if (aVals2[i] != null)
                                {
                                    fieldVals[i] = String.Format(System.Globalization.CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), (DateTime)aVals2[i]);
                                }
                            }
                            break;

                        default:

                            fieldVals = new string[aVals2.Length];
                            for (int i = 0; i < aVals2.Length; ++i)
                            {
                                // Non-date values use ToString, with null becoming an empty
                                // string.
                                fieldVals[i] = aVals2[i] == null ? "" : aVals2[i].ToString();
                            }
                            break;
                    }
                }
                return fieldVals;
            }
            catch (Exception e)
            {
                // Errors are logged as warnings and the method returns null; ShowRow substitutes
                // an empty array in that case.
                WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.Warning);
            }
            return null;
        }
    }
}
