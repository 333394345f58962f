using System;
using System.Collections.Generic;
using System.Web;
using System.Web.SessionState;
using Obnevio.RepositoryAccess;
using Obnevio.DocumentServices;
using System.Drawing.Imaging;
using System.Threading.Tasks;

namespace WebLinkControls.Tiling
{
    /// <summary>
    /// Async handler for WebLink thumbnail requests.
    /// </summary>
    class ThumbnailRequestHandler : HttpTaskAsyncHandler, IReadOnlySessionState, IRequiresSessionState
    {
        /// <summary>
        /// Shared by every thumbnail request in the process, so all previews compete for the same
        /// worker threads rather than the ASP.NET request threads.
        /// </summary>
        private static WLThreadPool thumbnailThreadPool =
            new WLThreadPool("thumbnailThreadPool", 8, 32, true);

        /// <summary>
        /// Process HTTP requests for thumbnail using WebLink
        /// </summary>
        /// <param name="context"></param>
        public async override Task ProcessRequestAsync(System.Web.HttpContext context)
        {
             var Request = context.Request;
             var Response = context.Response;
             var Session = context.Session;
             var Server = context.Server;

            // Both query values are required integers; a missing or non-numeric "i" or "p" throws
            // here before any connection or rendering work starts.
            int docid = int.Parse(Request.QueryString["i"]);
            int pageNum = int.Parse(Request.QueryString["p"]);

            // make sure connection object is created
            WLConnection conn = WLConnectionManager.GetConnectionHelper(Session, Request, true);

            // Queue the thumbnail work onto our special thread pool that has a larger number of threads. This is important
            // because thumbnail generation involves preloading the neighboring thumbnails. If we didn't use multiple different 
            // thread pools, the neighboring thumbnails would be queued onto the same thread pool as this thumbnail and we've 
            // found that the neighboring thumbnails would take a longer time which causes the page to take longer to load.
            byte[] imageBits = await thumbnailThreadPool.QueueWork<byte[]>(() => {
                SmartDocumentExporter exporter = new SmartDocumentExporter(conn);
                // The entry is cast to DocumentInfo, so a docid that resolves to a folder or other
                // non-document entry fails with an invalid cast inside the worker.
                exporter.SetSourceDocument((DocumentInfo)conn.OpenEntries.GetEntry(docid, OpenOption.UseCached, ShortcutOption.FollowShortcut));
                exporter.SetExportPage(pageNum);
                exporter.PageFormat = DocumentPageFormat.Png;
                exporter.Thumbnail = true;

                byte[] result = (byte[])exporter.ExportThumbnails();
                return result;
            });

            // This code is executed on this thread, after imageBits has been set by the line above.
            Response.BinaryWrite(imageBits);
            // Headers are only sent when output is flushed, so setting the content type after
            // BinaryWrite still takes effect with default response buffering.
            Response.ContentType = "image/png";
        }
    }
}
