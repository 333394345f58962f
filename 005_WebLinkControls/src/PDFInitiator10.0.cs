/*
 * Starts a background PDF export of one repository document for the page that hosts this control.
 * Initiate resolves the caller's connection and picks watermark text, either from the request's
 * index or from the virtual directory settings. It then builds an output path under a new GUID and
 * queues a PdfCreatorThread job on a static pool that every instance shares. On success the
 * response is plain text holding only that GUID; on failure a script alert is added to the control
 * and the exception is logged.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using Util;
using WebLinkCommon;

namespace WebLinkControls
{
	[ToolboxData("<{0}:PDFInitiator runat=server></{0}:PDFInitiator>")]
	public sealed class PDFInitiator10 : WebControl
	{
        /// <summary>
        /// Created once per process by the static constructor, with four workers, a limit of twelve
        /// waiting jobs, and a dispatcher on each worker thread.
        /// </summary>
        internal static readonly WLThreadPool LargeJobThreadPool;

        //This generates a unique ID used as the folder name.
        private static int s_SubfolderID = 0; //volatile not supported

        static PDFInitiator10()
        {
            LargeJobThreadPool = new WLThreadPool("LargeJobThreadPool", 4, 12, true);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Set on load so that the GUID Initiate writes goes back to the client as plain text.
            Page.Response.ContentType = "text/plain";
        }

        //Remove characters that cannot be used in a folder or filename
        private string SanitizeFileName(string inFileName)
        {
            // Path and wildcard characters are removed and & # % + become underscores, so "Q1:
            // A&B?" becomes "Q1 A_B"; anything past the first 75 characters is then cut off.
            string fileName = inFileName.Replace("\\", "").Replace("/", "").Replace(":", "").Replace("*", "").Replace("?", "").Replace("\"", "").Replace("<", "")
                .Replace(">", "").Replace("|", "").Replace("'", "").Replace("&", "_").Replace("#", "_").Replace("%", "_").Replace("+", "_");
            if (fileName.Length > 75)
                fileName = fileName.Substring(0, 75);
            return fileName;
        }

        //Public method that Pdf.aspx calls to generate PDF files
        public void Initiate(string docId, string pageRange, string WatermarkIndex, string repoName)
        {
            string guidFolderName;
            try
            {
                //Connect to new session
                var mConnection = WLConnectionManager.GetConnectionHelper(Page.Session, WLConfigHelper.GetVirtualDirectoryName(), repoName);
                // A connection without a live repository session goes to the generic catch with
                // the message "Session lost.".
                if (mConnection.Session == null)
                    throw new Exception("Session lost.");

                var entryId = Int32.Parse(docId);

                //If there is an image markup, get the opened image
                var processedImage = mConnection.PageCache.GetPages(mConnection, entryId, OpenOption.UseCached);

                // The Watermark index parameter picks one of the repository's watermarks; an index
                // out of bounds must not fail.
                bool watermarkUnsupportedByCurrentRepoServer = !mConnection.Session.Repository.GetServer().Features.Contains("Watermark");
                string fromWatermarkParameter = "";
                // Request watermark text is used only when the server lists the Watermark feature
                // and an index parameter was supplied.
                if (!watermarkUnsupportedByCurrentRepoServer && WatermarkIndex != null)
                {
                    int watermarkIndex = -1;
                    if (int.TryParse(WatermarkIndex, out watermarkIndex))
                    {
                        // is valid integer
                        var watermarksTextInEffect = mConnection.Session.GetWatermarks();
                        if (watermarksTextInEffect.Count > 0)
                        {
                            // An index past the end falls back to the first watermark: with 2
                            // watermarks and index 5, 2 < 6, so index 0 is used.
                            if (watermarksTextInEffect.Count < watermarkIndex + 1)
                            {
                                // iOut of bound! default to 0
                                watermarkIndex = 0;
                            }
                            fromWatermarkParameter = watermarksTextInEffect[watermarkIndex];
                        }
                    }
                }
                // When the request gave no text, the virtual directory's text applies if
                // watermarking is enabled there; a null flag counts as disabled.
                if (string.IsNullOrEmpty(fromWatermarkParameter))
                {
                    // Get from Database
                    var configHelper = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(mConnection.Name));
                    WLVirtualDirectory virtDir;
                    configHelper.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out virtDir);
                    if (virtDir.AssignedEnableWatermark ?? false)
                    {
                        fromWatermarkParameter = virtDir.WatermarkText;
                    }
                }
                // Null is turned into an empty string, so the job always receives a non-null
                // watermark.
                fromWatermarkParameter = string.IsNullOrEmpty(fromWatermarkParameter) ? "" : fromWatermarkParameter;

                // Without opened pages nothing is queued and the response body stays empty.
                if (processedImage == null)
                    return;

                guidFolderName = (++s_SubfolderID).ToString();
                EntryInfo entry = mConnection.OpenEntries.GetEntry(processedImage.GetDocID(), OpenOption.UseCached, ShortcutOption.FollowShortcut);
                string entryName = SanitizeFileName(entry.Name);

                // TrimEnd drops every trailing dot, so "Report." gives "Report.pdf" rather than
                // "Report..pdf".
                if (entryName.EndsWith("."))
                {
                    entryName = entryName.TrimEnd('.');
                }

                //Get server version information here and pass in w/ params
                var server = mConnection.Session.Repository.GetServer();
                var strServerVersion = server.Version;

                // These defaults apply when reading the user's export preferences throws:
                // annotations are exported and redactions are not shown.
                var exportAnnotations = true;
                var exportShowRedactions = false;
                try
                {
                    exportAnnotations = GlobalUserSettings.GetExportAnnotations(Page.Request);
                    exportShowRedactions = GlobalUserSettings.GetExportShowRedactions(Page.Request);
                }
                catch { }

                //Get current Guid used to identify PDF generation process
                Guid pdfGUID = Guid.NewGuid();

                //The full path where the PDF file will be generated
                string adHocFullPath = String.Format("PDF/{0}/{1}", pdfGUID.ToString(), entryName + ".pdf");

                //Instantiate thread to generate PDF file in background
                var PCT = new PdfCreatorThread(mConnection, 
                                               pageRange, 
                                               adHocFullPath, 
                                               System.Security.Principal.WindowsIdentity.GetCurrent(), 
                                               strServerVersion, 
                                               exportAnnotations, 
                                               exportShowRedactions, 
                                               fromWatermarkParameter, 
                                               pdfGUID);                                

                // The cast and CreatePDF run later on a pool thread, so their exceptions are
                // logged by the pool rather than caught here; a full queue throws
                // QueueFullException right here, which the generic catch handles.
                LargeJobThreadPool.QueueWork(() => PCT.CreatePDF((DocumentInfo)entry));

                // On success the GUID is the only response text, and it is also the folder name
                // inside adHocFullPath.
                Page.Response.Write(pdfGUID.ToString());
            }
			catch (System.UnauthorizedAccessException ex)
			{
                Internationalizer stringTable = new Internationalizer();
                stringTable.LoadStrings();
                // Access denial shows a localized message instead of the exception text; JSEscape
                // keeps it inside the quoted script string.
                this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + stringTable.GetString("STR_PDF_NOT_CONFIGURED").JSEscape() + "\");</script>"));
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);                
            }
            catch (System.Exception ex)
            {
                // Every other failure shows the raw exception message in the alert.
                this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + ex.Message.JSEscape() + "\");</script>"));
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
        }

    }
}
