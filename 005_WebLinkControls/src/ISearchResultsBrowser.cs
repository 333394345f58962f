using System;
using System.Collections;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.Common.Util;
using System.Xml.Serialization;

using System.Web.SessionState;

namespace WebLinkControls
{
    /// <summary>
    /// Displays the results of searches run against a Obnevio repository.
    /// The view shows columns of results for a chosen search.
    /// </summary>
    public interface ISearchResultsBrowser
    {
        /// <summary>
        /// Members of this contract without a comment have behaviour fixed by the implementing
        /// control.
        /// </summary>
        WLConnection Connection { get; set; }
        int ChunkSize { get; set; }
        string DefaultSortField { get; set; }
        SystemColumn DefaultSortColumn { get; set; }
        SortDirection DefaultSortDirection { get; set; }
        bool AllowImageEnable { get; set; }
        Search Search { get; set; }

        /// <summary>
        /// Write-only; the column list cannot be read back through this interface.
        /// </summary>
        System.Collections.ArrayList Columns { set; }
        int StartIndex { get; set; }

        // <summary>
        // Returns a string that has search handle information packed into a string.
        // This string uniquely describes the search results, and can be used to open them up.
        // </summary>
        string SearchHandle { get; }

        int SelectedRowIndex { get; set; }

        bool Visible { get; set; }
        string Summary { get; set; }

        void SelectChildHits(int Index);
        void ShowError(string id, string msg);

        /// <summary>
        /// SelectedEntry and SelectedHits share the EntryList selection handler signature.
        /// </summary>
        event EntryList.SelectedEventHandler SelectedEntry;
        event EntryList.SelectedEventHandler SelectedHits;
        event EventHandler StartIndexChanged;
        event EventHandler Disconnected;
        /// <summary>
        /// Raised after the user changes sort order; its handler type is defined on
        /// SearchResultsBrowser.
        /// </summary>
        event SearchResultsBrowser.SortHandler Sorted;
    }
}
