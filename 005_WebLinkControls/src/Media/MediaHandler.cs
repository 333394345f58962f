/*
 * Streams an HTML5 audio or video document to the browser, either from a media file already cached
 * on disk or straight from the repository's electronic-document stream. ProcessRequest parses the
 * id query value and rejects unsupported media. It then picks one of four paths by two tests:
 * whether a "bytes=" Range header is present, and whether the connection reports the media as
 * cached. The uncached paths hand a separately opened repository stream to AsyncCacheMediaFile,
 * which fills the cache on a thread-pool thread so later requests can use TransmitFile. Any
 * failure is logged and answered with a 500 carrying the exception message.
 */
using System;
using System.Web;
using System.Web.SessionState;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using Util;

namespace WebLinkControls.Media
{
    /// <summary>
    /// Read-only session access lets ASP.NET serve these requests without the exclusive session
    /// lock, so a long media stream does not hold up other requests of the same session.
    /// </summary>
    public class MediaHandler : IHttpHandler, IReadOnlySessionState, IRequiresSessionState
    {
        /// <summary>
        /// Chunk size for copying the repository stream to the response: 1 &lt;&lt; 20 is 1,048,576
        /// bytes.
        /// </summary>
        private const int ELECT_FILE_CHUNK = 1 << 20;

        public bool IsReusable
        {
            // One instance may serve many requests at once, so per-request data must stay in
            // locals, as it does here.
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            HttpRequest req = context.Request;
            HttpResponse resp = context.Response;
            HttpSessionState session = context.Session;
            try
            {
                if (!resp.IsClientConnected) { return; }
                // A missing or non-numeric id throws here and ends as a 500 response through the
                // catch below.
                int docid = int.Parse(req.QueryString["id"]);
                if (!MediaHelper.IsSupportedMedia(docid))
                {
                    throw new Exception("Not a HTML5 audio/video");
                }

                WLConnection conn = WLConnectionManager.GetConnectionHelper(session, req, true);
                string rangeHeader = req.Headers["Range"];
                // Only byte ranges are handled; a Range header with another unit takes the plain
                // full-response branch.
                if (rangeHeader != null && rangeHeader.StartsWith("bytes="))
                {
                    if (conn.IsMediaCached(docid,true))
                    {
                        MediaFile mediaFile = conn.GetMediaFile(docid);
                        var filePath = mediaFile.FilePath;
                        var mimeType = MediaHelper.GetMediaMimeType(mediaFile.Extension);
                        var wrapper = new FileStreamWrapper(filePath);
                        // SendRequestedRanges returning true means it wrote the partial response
                        // itself; false falls through to sending the whole file.
                        if (new ByteRangeHelper().SendRequestedRanges(rangeHeader, wrapper, mimeType, resp))
                        {
                            return;
                        }

                        // Range support is advertised here only to browsers ByteRangeHelper
                        // accepts, whereas the non-range branch below always advertises it.
                        if (ByteRangeHelper.CanAcceptRanges(req.Browser))
                        {
                            resp.AddHeader("Accept-Ranges", "bytes");
                            // The ETag is the document id plus 95, followed by the last-changed
                            // time in RFC 1123 ("r") form, so it changes whenever that timestamp
                            // does.
                            string editTag = (docid + 95).ToString() + mediaFile.LastChanged.ToString("r");
			    resp.AppendHeader("ETag", "\"" + editTag + "\"");
                        }

                        resp.ContentType = mimeType;
                        resp.TransmitFile(filePath);
                    }
                    else
                    {
                        DocumentInfo docInfo = (DocumentInfo)conn.OpenEntries.GetEntry(docid, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                        string mimeType = docInfo.MimeType;
                        long docsize = docInfo.ElecDocumentSize;

                        // The wrapper reads through docInfo.ReadEdoc on demand and is given the
                        // full document size so requested ranges can be checked against it.
                        ReadStreamDelegate readDelegate = new ReadStreamDelegate(docInfo.ReadEdoc);
                        var readWrapper = new ObnevioReadStreamWrapper(readDelegate, null, docsize);
                        EFileInfo efileInfo = WLConnection.GetEFileInfo(docid, conn);

                        ObnevioReadStream readStream = conn.GetLfElectFileReadStream(docid);
                        if (new ByteRangeHelper().SendRequestedRanges(rangeHeader, readWrapper, mimeType, resp))
                        {
                            // Caching is queued only after the range has been written, so the
                            // client does not wait on it.
                            AsyncCacheMediaFile(conn, docid, efileInfo, readStream);
                            return;
                        }

                        if (ByteRangeHelper.CanAcceptRanges(req.Browser))
                        {
                            resp.AddHeader("Accept-Ranges", "bytes");
                            string editTag = (docid + 95).ToString() + docInfo.ElecDocumentLastModified.ToString("r");
			    resp.AppendHeader("ETag", "\"" + editTag + "\"");
                        }

                        resp.ContentType = mimeType;
                        WriteLFStreamData(conn, docid, efileInfo, readStream, resp);
                    }
                }
                else
                {
                    if(conn.IsMediaCached(docid,true))
                    {
                        MediaFile mediaFile = conn.GetMediaFile(docid);
                        var filePath = mediaFile.FilePath;
                        var mimeType = MediaHelper.GetMediaMimeType(mediaFile.Extension);

                        string editTag = (docid + 95).ToString() + mediaFile.LastChanged.ToString("r");
			resp.AppendHeader("ETag", "\"" + editTag + "\"");
                        resp.ContentType = mimeType;
                        resp.AppendHeader("Accept-Ranges", "bytes");
                        resp.TransmitFile(filePath);
                    }
                    else
                    {
                        ObnevioReadStream readStream = conn.GetLfElectFileReadStream(docid);
                        EFileInfo efileInfo = WLConnection.GetEFileInfo(docid, conn);

                        resp.ContentType = MediaHelper.GetMediaMimeType(efileInfo);
                        string editTag = (docid + 95).ToString() + efileInfo.LastChanged.ToString("r");
			resp.AppendHeader("ETag", "\"" + editTag + "\"");
                        resp.AppendHeader("Accept-Ranges", "bytes");
                        DocumentInfo docInfo = (DocumentInfo)conn.OpenEntries.GetEntry(docid, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                        // Content-Length comes from the repository's recorded size, not from the
                        // bytes actually written.
                        resp.AppendHeader("Content-Length", docInfo.ElecDocumentSize.ToString());
                        WriteLFStreamData(conn, docid, efileInfo, readStream, resp);
                    }
                }

            }
            catch (Exception e)
            {
                // Reporting is wrapped again because writing or setting the status can itself
                // throw once output has started; swallowing that keeps the handler from throwing.
                try
                {
                    Logger.WriteLogEntry(e, WLLogLevel.Error);
                    resp.Write(e.Message);
                    resp.StatusCode = 500;
                }
                catch { }
            }
        }
        /// <summary>
        /// The response reads a stream of its own, as the range path does, so the stream passed
        /// in reaches the caching worker unread and open.
        /// </summary>
        private void WriteLFStreamData(WLConnection conn, int docid, EFileInfo eFileInfo, ObnevioReadStream stream, HttpResponse response)
        {
            string extension;
            using (System.IO.Stream responseStream = ((DocumentInfo)conn.OpenEntries.GetEntry(docid, OpenOption.UseCached, ShortcutOption.FollowShortcut)).ReadEdoc(out extension))
            {
                HttpResponseHelper.WriteStreamToResponse(responseStream, response, ELECT_FILE_CHUNK);
            }
            AsyncCacheMediaFile(conn, docid, eFileInfo, stream);
        }

        /// <summary>
        /// Queues a background copy into the media cache only when IsMediaCached(docid, false)
        /// reports it absent; any exception in the worker is discarded without being logged.
        /// </summary>
        private void AsyncCacheMediaFile(WLConnection conn, int docid, EFileInfo eFileInfo, ObnevioReadStream readStream)
        {
            if (!conn.IsMediaCached(docid, false))
            {
                System.Threading.ThreadPool.QueueUserWorkItem((unused) =>
                {
                    try { conn.GetMediaFile(docid, eFileInfo, readStream); }
                    catch { }
                });
            }
        }
    }
}
