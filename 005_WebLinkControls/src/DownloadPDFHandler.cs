/*
 * Streams a PDF produced by a PDF creator thread, found by the thread id in the f query value on
 * the caller's connection. A Range header that starts with bytes= is first offered to
 * ByteRangeHelper. Only when that does not send the ranges is the whole file transmitted, after
 * which a new thread queues the file for deletion. Any exception is logged as an error and nothing
 * more is sent.
 */
using System;
using System.Web.SessionState;
using System.Web;
using WebLinkCommon;
using Obnevio.RepositoryAccess;
using System.IO;
using Obnevio.DocumentServices;
using System.Threading;
using WLConfigUtility;

namespace WebLinkControls
{
    class DownloadPDFHandler : DocumentDataHandler
    {
        protected override void ProcessRequest(System.Web.HttpRequest Request, System.Web.HttpResponse Response, System.Web.SessionState.HttpSessionState Session, System.Web.HttpServerUtility Server)
        {
            PdfCreatorThread pdfThread = null;
            try
            {
                String currentThreadID = Request.QueryString["f"];
                string fileId = Request.QueryString["t"];
                WLConnection Connection = WLConnectionManager.GetConnectionHelper(Session, Request, true);
                pdfThread = Connection.GetPdfCreatorThread(currentThreadID);

                String fullFilePath = pdfThread.DataStore.GetLocalFile(pdfThread);
                String lastMod = "";
                try
                {
                    // The RFC1123 last-write time changes the ETag when a file name is reused. If
                    // it cannot be read, it stays empty.
                    lastMod = System.IO.File.GetLastWriteTimeUtc(fullFilePath).ToString("r");
                }
                catch (Exception ex)
                {
                    WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
                }
                String fileName  = Uri.EscapeDataString(Path.GetFileName(fullFilePath)) + lastMod; // Append lastMod because the "random" PDF files created by the documentservice may be reused
                string range = Request.Headers["Range"];

                if (range != null && range.StartsWith("bytes="))
                {
                    FileStreamWrapper document = new FileStreamWrapper(fullFilePath);
                    ByteRangeHelper byteRangeHelper = new ByteRangeHelper();
                    // A true result means the ranges were sent, so the full transmission and the
                    // deletion queue are skipped.
                    if (byteRangeHelper.SendRequestedRanges(range, document, "application/pdf", Response))
                    {
                        return;
                    }
                }
                
                if (ByteRangeHelper.CanAcceptRanges(Request.Browser))
                {
                    Response.AddHeader("Accept-Ranges", "bytes");
                    // ETag values are quoted, as HTTP requires.
                    Response.AppendHeader("ETag", "\"" + fileName + "\"");
                }

                
                Response.ContentType = "application/pdf";
                Response.TransmitFile(fullFilePath);
                // Queuing runs on a separate thread, started after TransmitFile is called.
                Thread deleteRendition = new Thread(() =>
                {
                    WLConnection.LogError(WLLogLevel.Notice, 0, "Queuing file for deletion: " + fullFilePath);
                    PDFDeleterThread.s_PDFQueue.Enqueue(new PDFTempFile(fullFilePath));
                });
                deleteRendition.Start();

            }
            catch(Exception e)
            {
                WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.Error);
            }
        }
    }

}
