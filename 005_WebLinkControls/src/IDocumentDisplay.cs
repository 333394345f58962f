using static WebLinkControls.ScrollingControl;
using Obnevio.RepositoryAccess;
using WebLinkCommon;

namespace WebLinkControls
{
    /// <summary>
    /// Dispay a document with annotations and navigation between pages.
    /// </summary>
    public interface IDocumentDisplay
    {
        /// <summary>
        /// Get or set a WebLink Connection.
        /// </summary>
        WLConnection Connection { get; set; }

        /// <summary>
        /// Set a document to be displayed
        /// </summary>
        /// <param name="SourceDocument">Selected document</param>
        /// <param name="SourcePages">Cache of previously displayed pages</param>
        void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages);

        /// <summary>
        /// Set which page is to be displayed.
        /// </summary>
        /// <param name="SourcePage">Page to be displayed</param>
        /// <param name="PageNumber">Page number (0-based)</param>
        void SetPage(PageInfo SourcePage, int PageNumber);

        /// <summary>
        /// Disconnected from server
        /// </summary>
        event DisconnectedHandler Disconnected;
    }
}
