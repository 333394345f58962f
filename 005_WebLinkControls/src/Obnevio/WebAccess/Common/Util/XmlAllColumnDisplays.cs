using Obnevio.WebAccess.Common.Util.ColumnDisplaySerialization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.Xml.Serialization;
using WLConfigUtility;

namespace Obnevio.WebAccess.Common.Util
{
    /// <summary>
    /// Serialization classes
    /// </summary>
    public class XmlAllColumnDisplays
    {
        /// <summary>
        /// Creates a new XmlAllColumnDisplays instance.
        /// </summary>
        public XmlAllColumnDisplays()
        {
            // Folders starts as an empty list so GetFolderById, SetFolder and RemoveFolderById can
            // run on a new instance. The other constructor takes folders as given, and a null
            // there makes those methods throw.
            this.Folders = new List<XmlUniqueFolderLayout>();
            this.AllFolders = null;
            this.RecycleBin = null;
            this.Search = null;
        }

        /// <summary>
        /// Creates a new XmlAllColumnDisplays instance.
        /// </summary>
        /// <param name="folders">Mulitple folders column layout.</param>
        /// <param name="allfolders">All folders column layout.</param>
        /// <param name="recycleBin">Recycle bin column layout.</param>
        /// <param name="search">Search column layout.</param>
        public XmlAllColumnDisplays(List<XmlUniqueFolderLayout> folders, XmlAllFoldersLayout allfolders, XmlRecycleBinLayout recycleBin, XmlSearchLayout search)
        {
            this.Folders = folders;
            this.AllFolders = allfolders;
            this.RecycleBin = recycleBin;
            this.Search = search;
        }

        /// <summary>
        /// Gets a folder by id.
        /// </summary>
        /// <param name="id">ID.</param>
        /// <returns>Folder layout.</returns>
        public XmlUniqueFolderLayout GetFolderById(int id)
        {
            // Returns null when no folder with this id is stored.
            var value = this.Folders.Find((x) => x.FolderID == id);
            if (value == null)
            {
                value = null;
            }
            return value;
        }

        /// <summary>
        /// Sets folder by value.
        /// </summary>
        /// <param name="value">Layout.</param>
        /// <returns>Boolean on success.</returns>
        public bool SetFolder(XmlUniqueFolderLayout value)
        {
            // Folder id -1 stands for the recycle bin. Its columns replace the RecycleBin layout
            // instead of going into Folders.
            if (value.FolderID == -1)
            {
                this.RecycleBin = new XmlRecycleBinLayout(value.Columns);
                return true;
            }
            // Any existing entry for this id is removed first, so Folders holds at most one layout
            // per folder id set through this method.
            this.RemoveFolderById(value.FolderID);
            this.Folders.Add(value);
            return true;
        }

        /// <summary>
        /// Removes folder by id.
        /// </summary>
        /// <param name="id">ID.</param>
        /// <returns>Boolean on success.</returns>
        public bool RemoveFolderById(int id)
        {
            // Removes every entry with this id and returns false when there was none.
            var numRemoved = this.Folders.RemoveAll((x) => x.FolderID == id);
            return numRemoved > 0;
        }

        /// <summary>
        /// Gets mulitple folders column layout.
        /// </summary>
        public List<XmlUniqueFolderLayout> Folders { get; set; }

        /// <summary>
        /// Gets all folders column layout.
        /// </summary>
        public XmlAllFoldersLayout AllFolders { get; set; }

        /// <summary>
        /// Gets recycle bin column layout.
        /// </summary>
        public XmlRecycleBinLayout RecycleBin { get; set; }

        /// <summary>
        /// Gets search column layout.
        /// </summary>
        public XmlSearchLayout Search { get; set; }

        /// <summary>
        /// Gets recent items column layout.
        /// </summary>
        public XmlRecentItemsLayout RecentItems { get; set; }

        /// <summary>
        /// To User attribute string.
        /// </summary>
        /// <returns>String.</returns>
        public string ToUserAttributeString()
        {
            var internalColumnDisplayXML = new InternalColumnDisplayXML();
            // Every id written below is a 1-based position in this list, so the list must be built
            // once, before any state, and reused for the layouts array and for every id lookup.
            List<List<InternalColumnState>> layouts = XmlAllColumnDisplays.BuildLayoutObjects(Folders, AllFolders, RecycleBin, Search, RecentItems);

            internalColumnDisplayXML.folders = XmlAllColumnDisplays.GetInternalFolderStates(layouts, this.Folders);
            // Layout ids come out as 1..n in list order, matching the positions GetID returns. For
            // folders with layouts A, B, A the array holds A as id 1 and B as id 2, and the
            // folders point to 1, 2, 1.
            internalColumnDisplayXML.layouts = XmlAllColumnDisplays.GetInternalLayoutStateArray(layouts);
            internalColumnDisplayXML.allFoldersState = XmlAllColumnDisplays.GetAllInternalFolderStates(layouts, this.AllFolders);
            internalColumnDisplayXML.rbState = XmlAllColumnDisplays.GetInternalRecycleBinState(layouts, this.RecycleBin);
            internalColumnDisplayXML.searchState = XmlAllColumnDisplays.GetInternalSearchState(layouts, this.Search);
            internalColumnDisplayXML.recentItemsState = XmlAllColumnDisplays.GetInternalRecentItemsState(layouts, this.RecentItems);
            return internalColumnDisplayXML.Serialize();
        }

        /// <summary>
        /// from User attribute string.
        /// </summary>
        /// <param name="xml">XML.</param>
        /// <returns>Xml all column displays.</returns>
        public static XmlAllColumnDisplays FromUserAttributeString(string xml)
        {
            // Starts from an empty folder list with the other views null, so a failed or partial
            // read still returns a usable object.
            XmlAllColumnDisplays xmlDisplays = new XmlAllColumnDisplays();
            try
            {
                // Any exception, including bad input, is logged and swallowed. Parts read before
                // the failure are kept, and the rest keep their defaults.
                var internalColumnDisplayXML = InternalColumnDisplayXML.DeserializeFromString(xml);

                Dictionary<int, InternalColumnLayoutState> layoutLookTable = new Dictionary<int, InternalColumnLayoutState>();
                foreach (var state in internalColumnDisplayXML.layouts)
                {
                    // If ids repeat, the later layout overwrites the earlier one.
                    layoutLookTable[state.id] = state;
                }
                xmlDisplays.Folders = XmlAllColumnDisplays.GetXmlFolderColumnDisplayStates(layoutLookTable, internalColumnDisplayXML.folders);
                xmlDisplays.AllFolders = XmlAllColumnDisplays.GetXmlAllFolderColumnDisplayState(layoutLookTable, internalColumnDisplayXML.allFoldersState);
                xmlDisplays.RecycleBin = XmlAllColumnDisplays.GetXmlRecycleBinColumnDisplayState(layoutLookTable, internalColumnDisplayXML.rbState);
                xmlDisplays.Search = XmlAllColumnDisplays.GetXmlSearchColumnDisplayState(layoutLookTable, internalColumnDisplayXML.searchState);
                // As for the other views, a missing state or an unknown layout id leaves it null.
                InternalRecentItemsState riState = internalColumnDisplayXML.recentItemsState;
                if (riState != null && layoutLookTable.ContainsKey(riState.layoutid))
                {
                    xmlDisplays.RecentItems = new XmlRecentItemsLayout(layoutLookTable[riState.layoutid].ColumnDisplay.Select((x) => new XmlSingleColumnInfo(x)).ToList());
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            }
            return xmlDisplays;
        }

        /// <summary>
        /// Gets xml folder column display states.
        /// </summary>
        /// <param name="layoutTable">Layout table.</param>
        /// <param name="folderStates">Folder states.</param>
        /// <returns>List of folders.</returns>
        private static List<XmlUniqueFolderLayout> GetXmlFolderColumnDisplayStates(Dictionary<int, InternalColumnLayoutState> layoutTable, InternalFolderState[] folderStates)
        {
            List<XmlUniqueFolderLayout> result = new List<XmlUniqueFolderLayout>();
            // A missing folder section yields an empty list rather than null, so callers can
            // always use Folders.
            if (folderStates == null)
            {
                return result;
            }
            for(int i = 0; i < folderStates.Length; i++)
            {
                // A folder that points to a layout id not in the table is dropped without notice.
                if (layoutTable.ContainsKey(folderStates[i].layoutid))
                {
                    InternalColumnLayoutState state = layoutTable[folderStates[i].layoutid];
                    result.Add(new XmlUniqueFolderLayout(folderStates[i].id, state.ColumnDisplay.Select((x) => new XmlSingleColumnInfo(x)).ToList()));
                }
            }
            return result;
        }

        /// <summary>
        /// Gets xml all folder column display state.
        /// </summary>
        /// <param name="layoutTable">Layout table.</param>
        /// <param name="allFolderState">All folder state.</param>
        /// <returns>XmlAllFoldersLayout.</returns>
        private static XmlAllFoldersLayout GetXmlAllFolderColumnDisplayState(Dictionary<int, InternalColumnLayoutState> layoutTable, InternalAllFolderState allFolderState)
        {
            // A missing state or an unknown layout id leaves this view null, which is the same as
            // having no saved layout.
            if(allFolderState == null || !layoutTable.ContainsKey(allFolderState.layoutid))
            {
                return null;
            }

            InternalColumnLayoutState state = layoutTable[allFolderState.layoutid];
            var result  = new XmlAllFoldersLayout(state.ColumnDisplay.Select((x) => new XmlSingleColumnInfo(x)).ToList());
            return result;
        }

        /// <summary>
        /// Gets xml recycle bin column display state.
        /// </summary>
        /// <param name="layoutTable">Layout table.</param>
        /// <param name="rbState">Recycle bin state.</param>
        /// <returns>XmlRecycleBinLayout.</returns>
        private static XmlRecycleBinLayout GetXmlRecycleBinColumnDisplayState(Dictionary<int, InternalColumnLayoutState> layoutTable, InternalRecycleBinState rbState)
        {
            // A missing state or an unknown layout id gives null, the same as having no saved
            // recycle bin layout.
            if (rbState == null || !layoutTable.ContainsKey(rbState.layoutid))
            {
                return null;
            }

            InternalColumnLayoutState state = layoutTable[rbState.layoutid];
            var result = new XmlRecycleBinLayout(state.ColumnDisplay.Select((x) => new XmlSingleColumnInfo(x)).ToList());
            return result;
        }

        /// <summary>
        /// Gets xml search column display state.
        /// </summary>
        /// <param name="layoutTable">Layout table.</param>
        /// <param name="searchState">Search state.</param>
        /// <returns>XmlSearchLayout.</returns>
        private static XmlSearchLayout GetXmlSearchColumnDisplayState(Dictionary<int, InternalColumnLayoutState> layoutTable, InternalSearchState searchState)
        {
            // A missing state or an unknown layout id gives null, the same as having no saved
            // search layout.
            if (searchState == null || !layoutTable.ContainsKey(searchState.layoutid))
            {
                return null;
            }

            InternalColumnLayoutState state = layoutTable[searchState.layoutid];
            var result = new XmlSearchLayout(state.ColumnDisplay.Select((x) => new XmlSingleColumnInfo(x)).ToList());
            return result;
        }

        /// <summary>
        /// Builds layout objects.
        /// </summary>
        /// <param name="folders">Xml unique folder layout list.</param>
        /// <param name="allfolders">Xml all folders layout.</param>
        /// <param name="recycleBin">Xml recycle bin layout.</param>
        /// <param name="search">Xml search layout.</param>
        /// <param name="recentItems">Xml recent items layout.</param>
        /// <returns>List of lists.</returns>
        private static List<List<InternalColumnState>> BuildLayoutObjects(List<XmlUniqueFolderLayout> folders, XmlAllFoldersLayout allfolders, XmlRecycleBinLayout recycleBin, XmlSearchLayout search, XmlRecentItemsLayout recentItems)
        {
            // Collects each distinct column sequence once, in first-seen order: folders, then all
            // folders, recycle bin, search and recent items. Whether two layouts count as equal
            // depends on how InternalColumnState compares under SequenceEqual. Column order
            // matters, so the same columns in a different order are stored as separate layouts.
            List<List<InternalColumnState>> result = new List<List<InternalColumnState>>();
            if (folders != null)
            {
                foreach (var item in folders)
                {
                    var curLayout = item.Columns.Select((x) => new InternalColumnState(x)).ToList();
                    // A linear scan per layout, so the cost grows with the square of the number of
                    // distinct layouts.
                    if (!result.Exists((x) => x.SequenceEqual(curLayout)))
                    {
                        result.Add(curLayout);
                    }
                }
            }
            if (allfolders != null)
            {
                var allfoldersLayout = allfolders.Columns.Select((x) => new InternalColumnState(x)).ToList();
                if (!result.Exists((x) => x.SequenceEqual(allfoldersLayout)))
                {
                    result.Add(allfoldersLayout);
                }
            }
            if (recycleBin != null)
            {
                var rbLayout = recycleBin.Columns.Select((x) => new InternalColumnState(x)).ToList();
                if (!result.Exists((x) => x.SequenceEqual(rbLayout)))
                {
                    result.Add(rbLayout);
                }
            }
            if (search != null)
            {
                var searchLayout = search.Columns.Select((x) => new InternalColumnState(x)).ToList();
                if (!result.Exists((x) => x.SequenceEqual(searchLayout)))
                {
                    result.Add(searchLayout);
                }
            }
            if (recentItems != null)
            {
                var recentItemsLayout = recentItems.Columns.Select((x) => new InternalColumnState(x)).ToList();
                if (!result.Exists((x) => x.SequenceEqual(recentItemsLayout)))
                {
                    result.Add(recentItemsLayout);
                }
            }

            return result;
        }

       /// <summary>
       /// Gets internal folder states.
       /// </summary>
       /// <param name="values">Values.</param>
       /// <param name="folders">Folders.</param>
       /// <returns>Array.</returns>
        private static InternalFolderState[] GetInternalFolderStates(List<List<InternalColumnState>> values, List<XmlUniqueFolderLayout> folders)
        {
            // A null folder list is written as a null array, which reading turns back into an
            // empty list.
            if(folders == null)
            {
                return null;
            }

            List<InternalFolderState> result = new List<InternalFolderState>();
            for (int i = 0; i < folders.Count; i++)
            {
                var currLayout = folders[i].Columns.Select((x) => new InternalColumnState(x)).ToList();
                // The folder id is kept as given. Two entries with the same folder id are both
                // written.
                result.Add(new InternalFolderState(folders[i].FolderID, XmlAllColumnDisplays.GetID(values, currLayout)));
            }
            return result.ToArray();
        }

        /// <summary>
        /// Gets all internal folder states.
        /// </summary>
        /// <param name="values">Values.</param>
        /// <param name="allFolderValue">All folder value.</param>
        /// <returns>Internal all folder state.</returns>
        private static InternalAllFolderState GetAllInternalFolderStates(List<List<InternalColumnState>> values, XmlAllFoldersLayout allFolderValue)
        {
            if (allFolderValue == null)
            {
                return null;
            }
            var currLayout = allFolderValue.Columns.Select((x) => new InternalColumnState(x)).ToList();
            InternalAllFolderState result = new InternalAllFolderState(XmlAllColumnDisplays.GetID(values, currLayout));
            return result;
        }

        /// <summary>
        /// Gets internal recycle bin state.
        /// </summary>
        /// <param name="values">Values.</param>
        /// <param name="rbValue">Recycle bin value.</param>
        /// <returns>Internal recycle bin state.</returns>
        private static InternalRecycleBinState GetInternalRecycleBinState(List<List<InternalColumnState>> values, XmlRecycleBinLayout rbValue)
        {
            if (rbValue == null)
            {
                return null;
            }
            var currLayout = rbValue.Columns.Select((x) => new InternalColumnState(x)).ToList();
            InternalRecycleBinState result = new InternalRecycleBinState(XmlAllColumnDisplays.GetID(values, currLayout));
            return result;
        }

        /// <summary>
        /// Gets internal search state.
        /// </summary>
        /// <param name="values">Values.</param>
        /// <param name="rbValue">Search value.</param>
        /// <returns>Internal search state.</returns>
        private static InternalSearchState GetInternalSearchState(List<List<InternalColumnState>> values, XmlSearchLayout rbValue)
        {
            if (rbValue == null)
            {
                return null;
            }
            var currLayout = rbValue.Columns.Select((x) => new InternalColumnState(x)).ToList();
            InternalSearchState result = new InternalSearchState(XmlAllColumnDisplays.GetID(values, currLayout));
            return result;
        }

        /// <summary>
        /// Gets internal recent items state.
        /// </summary>
        /// <param name="values">Values.</param>
        /// <param name="riValue">Recent Items value.</param>
        /// <returns>Internal recent items state.</returns>
        private static InternalRecentItemsState GetInternalRecentItemsState(List<List<InternalColumnState>> values, XmlRecentItemsLayout riValue)
        {
            // Returns null when there is no recent items layout. The id it writes refers to the
            // same shared layout list as the other views.
            if (riValue == null)
            {
                return null;
            }
            var currLayout = riValue.Columns.Select((x) => new InternalColumnState(x)).ToList();
            InternalRecentItemsState result = new InternalRecentItemsState(XmlAllColumnDisplays.GetID(values, currLayout));
            return result;
        }

        /// <summary>
        /// Gets internal layout state.
        /// </summary>
        /// <param name="values">Values.</param>
        /// <returns>Array.</returns>
        private static InternalColumnLayoutState[] GetInternalLayoutStateArray(List<List<InternalColumnState>> values)
        {
            List<InternalColumnLayoutState> result = new List<InternalColumnLayoutState>();
            for (int i = 0; i < values.Count; i++)
            {
                InternalColumnLayoutState newLayout = new InternalColumnLayoutState();
                newLayout.id = i + 1;
                newLayout.ColumnDisplay = values[i].ToArray();
                result.Add(newLayout);
            }
            return result.ToArray();
        }

        /// <summary>
        /// Gets id.
        /// </summary>
        /// <param name="values">Values.</param>
        /// <param name="value">Value.</param>
        /// <returns>Integer.</returns>
        private static int GetID(List<List<InternalColumnState>> values,List<InternalColumnState> value)
        {
            // Returns the 1-based position of the first layout equal element by element to the
            // given one, or -1 when none matches. Callers pass layouts taken from the same list
            // BuildLayoutObjects built, so a match is expected.
            for (int i = 0; i < values.Count; i++)
            {
                if(values[i] == null) { continue; }
                if (values[i].SequenceEqual(value))
                {
                    // The +1 must stay in step with the id numbering in
                    // GetInternalLayoutStateArray, or stored states would point at the wrong
                    // layout.
                    return i + 1;
                }
            }
            return -1;
        }
    }
}
