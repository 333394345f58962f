using System;
using System.Linq;
using System.Text;
using Obnevio.RepositoryAccess;
using Web.Util;
using Util;
using WebLinkCommon;
using Obnevio.RepositoryAccess.Common;

namespace WebLinkControls
{
    /// <summary>
    /// EntryRowWrapper abstracts away all the calls to EntryListingBase's GetDatum method. It
    /// class makes it easier to obtain standard values from EntryListingBase.
    /// </summary>
    internal class EntryRowWrapper
    {
        private Search m_search;
        private SearchResultListing m_listing;
        private int m_index;
        private EntryInfo m_entry;
        private WLConnection m_conn;
        private bool m_usingHijri;

        /// <summary>
        /// Initializes EntryRowWrapper. Classes that use this class should verify that
        /// the search object's search results contain the columns specified in the
        /// GetDatum calls in this class. This class may not work in some cases if the
        /// search results do not contain the appropriate columns.
        /// </summary>
        /// <param name="search">The Search object with the search results.</param>
        /// <param name="listing">The Search result's listing object.</param>
        /// <param name="i">The specific entry from the search results that this class represents.</param>
        public EntryRowWrapper(Search search, SearchResultListing listing, int i, WLConnection conn, System.Web.UI.Page curPage)
        {
            this.m_search = search;
            this.m_listing = listing;
            this.m_index = i;
            m_conn = conn;
            this.m_usingHijri = Hijri.UsingHijri(curPage);
        }

        /// <summary>
        /// The Search object that generated this EntryRowWrapper object.
        /// </summary>
        public Search Search
        {
            get { return m_search; }
        }

        /// <summary>
        /// The EntryInfo object that this EntryRowWrapper object is wrapping. It is opened
        /// from the connection the first time it is requested.
        /// </summary>
        public EntryInfo Entry
        {
            get
            {
                if (m_entry == null)
                {
                    // The entry id column is cast straight to int, so a listing without that
                    // column throws here rather than returning null.
                    int entryId = (int)this.m_listing.GetDatum(m_index, SystemColumn.EntryId);
                    // Opened lazily and kept for the life of this wrapper; later calls reuse
                    // m_entry even if the repository changes.
                    m_entry = m_conn.OpenEntries.GetEntry(entryId, OpenOption.UseCached, ShortcutOption.ReturnShortcut);
                }
                return m_entry;
            }
        }

        /// <summary>
        /// The value which is the flags associated with this entry that indicate
        /// document vs folder vs shortcut vs also taking into account whether
        /// it has an edoc or whether it's a task etc.
        /// </summary>
        public object EntryFlags
        {
            get
            {
                object obj = this.m_listing.GetDatum(m_index, SystemColumn.EntryFlags);

                return obj;
            }
        }

        /// <summary>
        /// The value of the entry id from the search results.
        /// </summary>
        public int EntryId
        {
            get
            {
                // Read from the listing each time, not from Entry, so this never opens the entry
                // on the connection.
                return (int)this.m_listing.GetDatum(m_index, SystemColumn.EntryId);
            }
        }

        /// <summary>
        /// Returns the page count for the specific entry or 0 if the entry doesn't
        /// exist in the search results.
        /// </summary>
        public int PageCount
        {
            get
            {
                int result = 0;
                // TryParse leaves result at 0 when the column is missing, DBNull or not numeric,
                // since GetValue returns an empty string then.
                int.TryParse(GetValue(SystemColumn.PageCount, null), out result);
                return result;
            }
        }

        /// <summary>
        /// Returns the entry name for the specific entry or empty string if the
        /// entry doesn't exist in the search results.
        /// </summary>
        public string EntryName
        {
            get
            {
                // Passing null strings means boolean or type columns would come back in
                // untranslated English, but the name column is returned through obj.ToString().
                return GetValue(SystemColumn.EntryName, null);
            }
        }

        /// <summary>
        /// Returns the extension of the specific entry or empty string if the
        /// entry doesn't exist in the search results.
        /// </summary>
        public string Extension
        {
            get
            {
                // The edoc name column holds the file extension here; IconClass uses the same
                // column to build the Edoc style name.
                return GetValue(SystemColumn.EdocName, null);
            }
        }

        /// <summary>
        /// Returns the specific value out of the search results and formats it as a string
        /// so it can be used as a datacell value.
        /// </summary>
        /// <param name="colType">The column index for the value to get.</param>
        /// <returns>Returns the specific value out of the search results and formats it as a string
        /// so it can be used as a datacell value.</returns>
        internal string GetValue(SystemColumn colType, Internationalizer strings)
        {
            string result = string.Empty;
            object obj = this.m_listing.GetDatum(m_index, colType);
            // Missing and DBNull values both become an empty string, so callers cannot tell an
            // absent column from an empty value.
            if (obj == null || obj is System.DBNull)
            {
                return result;
            }

            switch (colType)
            {
                case SystemColumn.EntryRights:
                    if (obj is EntryRights)
                    {
                        result = ((EntryRights)obj).ToString();
                    }
                    break;
                case SystemColumn.EdocSize:
                    // Unboxing requires the column to hold a long exactly; an int or other boxed
                    // type throws InvalidCastException.
                    long numBytes = (long)obj;
                    result = SearchResultXml.FormatFileSize(numBytes);
                    break;
                case SystemColumn.CheckedOut:
                    int checkOutMode = (int)obj;
                    // Only modes 3 and 2 produce text; any other mode, including not checked out,
                    // yields an empty string.
                    if (checkOutMode == 3) // All
                    {
                        // With no Internationalizer the English fallback is used, so the same row
                        // can render in either language depending on the caller.
                        result = (strings == null) ? "all" : strings.GetString("STR_ALL");
                    }
                    else if (checkOutMode == 2) // Some
                    {
                        result = (strings == null) ? "some" : strings.GetString("STR_SOME");
                    }
                    break;
                case SystemColumn.EntryType:
                    // Entry types other than the four listed fall through and leave the cell
                    // empty.
                    EntryType entryType = (EntryType)obj;
                    if (entryType == EntryType.Document)
                    {
                        result = (strings == null) ? "Document" : strings.GetString("STR_DOCUMENT");
                    }
                    else if (entryType == EntryType.Shortcut)
                    {
                        result = (strings == null) ? "Shortcut" : strings.GetString("STR_SHORTCUT");
                    }
                    else if (entryType == EntryType.Folder)
                    {
                        result = (strings == null) ? "Folder" : strings.GetString("STR_FOLDER");
                    }
                    else if (entryType == EntryType.RecordSeries)
                    {
                        result = (strings == null) ? "RecordSeries" : strings.GetString("STR_RECORD_SERIES");
                    }
                    break;
                default:
                    // Hijri formatting wins only for DateTime values; with Hijri off, dates go
                    // through obj.ToString() and so follow the current culture.
                    if (m_usingHijri && obj is DateTime)
                    {
                        result = ((DateTime)obj).ToStringAsHijri(FieldType.DateTime);
                    }
                    else if (obj is bool)
                    {
                        if (strings == null)
                        {
                            result = (bool)obj ? "Yes" : "No";
                        }
                        else
                        {
                            // The negative key is STR_NO_CAP, not a plain STR_NO.
                            result = strings.GetString((bool)obj ? "STR_YES" : "STR_NO_CAP");
                        }
                    }
                    else
                    {
                        result = obj.ToString();
                    }
                    break;
            }
            return result;
        }

        /// <summary>
        /// If a shortcut, it will return the effective type i.e. the target type of the shortcut,
        /// otherwise it returns its own type.  Returns a string of the entry type.
        /// </summary>
        public string EffectiveType
        {
            get
            {
                EntryType et = (EntryType)this.m_listing.GetDatum(m_index, SystemColumn.EntryType);
                // For shortcuts this opens the entry through Entry, a repository call, and the
                // cast assumes the opened entry is a ShortcutInfo.
                EntryType realEt = (et == EntryType.Shortcut) ? ((ShortcutInfo)this.Entry).TargetType : et;

                // Returns the enum member name, e.g. "Document", not a localized label.
                return Enum.GetName(typeof(EntryType), realEt);
            }
        }

        /// <summary>
        /// Returns true if the entry has an associated edoc (i.e. document with edoc), otherwise
        /// returns false.
        /// </summary>
        public bool HasEdoc
        {
            get
            {
                EntryType et = (EntryType)this.m_listing.GetDatum(m_index, SystemColumn.EntryType);
                EntryType realEt = (et == EntryType.Shortcut) ? ((ShortcutInfo)this.Entry).TargetType : et;

                // If it is not a document, then it can't have an edoc.
                if (realEt != EntryType.Document)
                {
                    // Folders, record series and shortcuts to them never count as having an edoc.
                    return false;
                }

                // Otherwise check the has edoc flag on the search results. If the has edoc
                // flag is true, and the edoc size is > 0, it has an edoc.
                return ((bool)this.m_listing.GetDatum(m_index, SystemColumn.HasEdoc) &&
                    ((long)this.m_listing.GetDatum(m_index, SystemColumn.EdocSize)) > 0);
            }
        }

        /// <summary>
        /// Returns a string corresponding to the class name that should be given to the a html span
        /// tag, which styles the icon image.  It is of the format
        /// "EntryImage DocumentBrowserNameImage [EdocTWO][DocumentAudioIsCheckedOut]".
        /// </summary>
        public string IconClass
        {
            get
            {
                // Every return path starts with this prefix, including the error path, so the span
                // always gets at least the base style.
                string iconClass = "EntryImage ";
                int iconIndex = 0;
                int customColor = 0;

                string colorIndex;
                object theIcon;

                // Any failure reading the template icon or colour is swallowed, leaving iconIndex
                // and customColor at 0 so the default icon is used.
                try
                {
                    theIcon = this.m_listing.GetDatum(m_index, SystemColumn.EntryTemplateIconId);
                    if (theIcon != null && !(theIcon is DBNull))
                    {
                        iconIndex = (int)theIcon;
                    }

                    object customColorObj = this.m_listing.GetDatum(m_index, WebLinkSystemColumn.EntryTemplateCustomColor);
                    if (customColorObj != null && !(customColorObj is DBNull))
                    {
                        if (customColorObj is Obnevio.RepositoryAccess.Common.LfColor)
                        {
                            Obnevio.RepositoryAccess.Common.LfColor color = (Obnevio.RepositoryAccess.Common.LfColor)customColorObj;
                            // LfColor values are reduced to a BGR int so both stored forms end up
                            // in the same customColor representation.
                            customColor = color.ToBgr();
                        }
                        else
                        {
                            // if custom color is not of type LfColor, it's stored as an int for backwards compatibility
                            customColor = (int)customColorObj;
                        }
                    }
                }
                catch(Exception)
                {
                }

                colorIndex = "";

                // A colour index is worked out only for template icons; with no template icon the
                // colour index stays empty.
                if (iconIndex != 0)
                {
                    uint uiCustomColor;

                    // Try to convert the converted custom color string into the colorref value
                    // and then convert it to the color index.
                    try
                    {
                        // A negative customColor makes ToUInt32 throw, which falls back to colour
                        // 0.
                        uiCustomColor = System.Convert.ToUInt32(customColor);
                    }
                    catch (Exception)
                    {
                        uiCustomColor = 0;
                    }
                    // colorIndex is computed but not used in any returned class name below.
                    colorIndex = IconHelper.GetTemplateColorIndex(uiCustomColor, iconIndex);
                }

                try
                {
                    EntryType entryType = (EntryType)this.m_listing.GetDatum(m_index, SystemColumn.EntryType);
                    EntryType realEntryType = entryType;
                    if (entryType == EntryType.Shortcut)
                    {
                        // The cast assumes a shortcut row opens as ShortcutInfo; any failure lands
                        // in the catch and returns just the base class.
                        ShortcutInfo shortcutInfo = (ShortcutInfo)this.Entry;
                        realEntryType = shortcutInfo.TargetType;
                    }

                    // If the type is a folder..
                    if (realEntryType == EntryType.Folder)
                    {
                        // Folder and record series return before the edoc check, so their icon
                        // never depends on an extension.
                        return iconClass + "FolderIcon DocumentBrowserNameImage";
                    }

                    // Else if the type is a record series..
                    else if (realEntryType == EntryType.RecordSeries)
                    {
                        return iconClass + "Recordseries DocumentBrowserNameImage";
                    }

                    // Otherwise, we'll assume it is a document.
                    iconClass += "Document";

                    string extension = this.m_listing.GetDatumAsString(m_index, SystemColumn.EdocName);
                    if (!String.IsNullOrEmpty(extension))
                    {
                        // The extension is upper-cased into the class name, e.g. "pdf" becomes
                        // "EdocPDF".
                        return iconClass + " DocumentBrowserNameImage ElectronicFileIcon Edoc" + extension.ToUpper();
                    }

                    string iconFlags;
                    if (iconIndex == 0)
                    {
                        // EntryFlags is unboxed as int then reinterpreted as uint, so a flags
                        // column of another boxed type throws and hits the catch.
                        iconFlags = IconHelper.GetPathToIcon((uint)(int)this.EntryFlags, false, customColor, 0);
                        return iconClass + iconFlags;
                    }
                    else
                    {
                        iconFlags = IconHelper.GetPathToIcon((uint)(int)this.EntryFlags, false, customColor, iconIndex);
                        return iconClass + iconFlags;
                    }
                }
                catch (Exception)
                {
                    // return base no-op for now in case of exceptions encountered in the above IconHelper calls.
                    // We could consider any use cases involving this exception and decide if additional error
                    // handling is necessary.
                    return iconClass;
                }
            }
        }

        /// <summary>
        /// Always returns the blank image; the icon itself comes from the CSS classes in IconClass.
        /// </summary>
        public string IconUrl {
            get {
                EntryType entryType = (EntryType)this.m_listing.GetDatum(m_index, SystemColumn.EntryType);
                return "images/blank.gif";
            }
        }

        /// <summary>
        /// If a shortcut, returns a string corresponding to the class name that should be
        /// given to the html span tag, which styles the overlay on top of the entry
        /// icon image.
        /// </summary>
        public string ShortcutIcon
        {
            get
            {
                // Only the row's own type counts here, so the overlay appears for shortcuts
                // whatever their target type.
                EntryType et = (EntryType)this.m_listing.GetDatum(m_index, SystemColumn.EntryType);
                if (et == EntryType.Shortcut)
                {
                    return "shortcutOverlay";
                }
                return "";
            }
        }
    }
}
