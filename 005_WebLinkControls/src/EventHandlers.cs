using System;

namespace WebLinkControls
{
    using Obnevio.RepositoryAccess;

    /// <summary>
    /// Callback function to run the search and populate the search results.
    /// </summary>
    /// <param name="search">Obnevio repository search definition that the search function populates with search results.</param>
    public delegate void SearchRun(Search search);

    /// <summary>
    /// Event for when the search object (Obnevio.RepositoryAccess.Search) changes.
    /// </summary>
    /// <param name="sender">The invoker of this event, expecting to be an object that implements SearchResultsBrowser.ISearchEntryController.</param>
    /// <param name="ea">Custom event arguments which uses "Search" property as the EventArgs field.</param>
    public delegate void SearchEventHandler(object sender, SearchEventArgs ea);

    /// <summary>
    /// Called when the user clicks on the "read stream" link to open the file in another window,
    /// or when the user clicks to download the file.
    /// </summary>
    /// <param name="range">Range of the file to be fetched from the Obnevio Server. "null" to request the entire file.</param>
    /// <param name="contentType">The contentType of the returned stream shall be returned.</param>
    /// <returns>The file requested</returns>
    public delegate ObnevioReadStream ReadStreamDelegate(StreamRange range, out string contentType);
}
