/*
 * Runs one PDF export job for a document and keeps its progress in shared web storage under the
 * job's token. The constructor stores the connection, page range, options and the identity to run
 * under, then writes the first state. CreatePDF impersonates that identity and counts itself in
 * PDFDeleterThread.s_CreatingPDF. It then exports the selected pages, with any watermark, to a
 * temporary file and hands that file to the data store. Page events update Completion, and on
 * every exit Finished is set and the state is saved again.
 */
using Obnevio.DocumentServices;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Principal;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
    [Serializable()]
    public class PdfCreatorThread : IStoredContent
    {

        #region IStoredContent implementation
        public Guid Token { get; protected set; }
        public string MimeType { get; protected set; }
        public string AlternateKey { get; protected set; }
        #endregion

        public WLDataStore DataStore = null;

        public PdfCreatorThread(WLConnection conn, string pageRange, string pdfUrl, WindowsIdentity id, string version,
                                bool bShowAnnotations, bool bBlackoutRedactions,  string watermarkText, Guid tok)
        {
            // The data store and web storage must exist before SaveState, which the constructor
            // calls last.
            DataStore = WLDataStore.GetDataStore("pdf", "GeneratedPdf");
            Finished = false;
            Token = tok;
            AlternateKey = string.Empty;

            m_conn = conn;
            m_pageRange = pageRange;
            m_pdfUrl = pdfUrl;
            m_toImpersonate = id;
            m_version = version;
            m_bShowAnnotations = bShowAnnotations;
            m_bBlackoutRedactions = bBlackoutRedactions;
            m_watermarkText = watermarkText;

            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            InitializeWebStorage(conn.SessionID);
            this.SaveState();
        }

        public void InitializeWebStorage(string sessionId)
        {
            // NonSerialized fields are null on a copy read back from storage. The storage handles
            // are therefore recreated only when missing, and this must run before SaveState on
            // such a copy.
            if (m_webStorage == null)
            {
                m_webStorage = WebStorageUtil.GetWebStorage(sessionId);
            }

            if (m_taskInfoCell == null)
            {
                // The cell is keyed by "PdfJob/" followed by the token's GUID text, and it lives
                // in global scope rather than per session.
                m_taskInfoCell = m_webStorage.GetStorage<PdfCreatorThread>(
                                            "PdfJob/" + Token.ToString(),
                                            WebStorageTech.DataCache,
                                            WebStorageType.Global);
            }
        }

        public void SaveState()
        {
            // Writes the whole object, so Finished, ErrorMessage and Completion are stored
            // together with the other serialized fields.
            m_taskInfoCell.Write(this);
        }

        public string UrlToPDF
        {
            get { return m_pdfUrl; }
        }

        protected void PageExportedCallback(int pagesProcessed, int totalPages, ref bool cancel)
        {
            // Need to check TotalPages since we may not have calculated it yet. (Race condition)
            if (totalPages > 0)
            {
                // Percent done is truncated to an integer, so 3 of 8 pages gives 300 / 8 = 37.
                // Each page event stores the state once more.
                Completion = (int)(((float)pagesProcessed * 100) / totalPages);
                SaveState();
            }
        }

        protected void docExportRef_PageExported(object sender, PageExportedEventArgs e)
        {
            bool Cancel = false;

            // The event's page index is passed on as the number of pages processed.
            PageExportedCallback(e.PageIndex, e.PageCount, ref Cancel);

            if (Cancel)
            {
                e.StopProcessing = true;
            }
        }


        [NonSerialized()]
        protected IStateServer m_webStorage = null;
        [NonSerialized()]
        protected IStorageCell<PdfCreatorThread> m_taskInfoCell = null;

        public bool TerminateAfterDownload
        {
            get;
            set;
        }

        internal void CreatePDF(DocumentInfo doc)
        {
            WindowsImpersonationContext impersonationContext = null;
            bool counted = false;
            try
            {
                //Disable elapcsed time monitoring to avoid preemptive vdir reboot
                WLTaskManager.StartTaskProtection(String.Format("CreatePDF-{0}", Token));

                // Impersonation is undone in the finally block, but only if this call succeeded.
                impersonationContext = m_toImpersonate.Impersonate();
                // A nonzero count keeps the deleter from removing the shared parent directory
                // while exports are running. The count is decremented on every path.
                System.Threading.Interlocked.Increment(ref PDFDeleterThread.s_CreatingPDF);
                counted = true;

                //log info
                WLConnection.LogError(WLLogLevel.Trace, 0, "Creating PDF for pages " + m_pageRange + " of document " + doc.Id);

                SmartDocumentExporter Exporter = new SmartDocumentExporter(m_conn, m_strings);
                Exporter.SetSourceDocument(doc);

                Exporter.BlackoutRedactions = m_bBlackoutRedactions;

                Exporter.IncludeAnnotations = m_bShowAnnotations;

                PageListSelection selection = new PageListSelection();
                // The page range string is parsed into the list of page numbers to export.
                IEnumerable<int> PageList = selection.ParseList(m_pageRange);
                Exporter.SetExportPageRange(new List<int>(PageList));

                Exporter.SetPageExportedCallback(docExportRef_PageExported);

                // always linearize for the speed of conversion
                PdfExportOptions option = PdfExportOptions.Linearized;

                //check repository root watermark
                WatermarkCollection repoWatermarks = m_conn.Session.GetWatermarks();

                //Adding watermark for user setting
                bool checkRepositoryFeature = !m_conn.Session.Repository.GetServer().Features.Contains("Watermark");

                //apply group watermark from web setting, ignore repository setting
                if ((!checkRepositoryFeature && repoWatermarks != null && repoWatermarks.Count >= 1) || !string.IsNullOrEmpty(m_watermarkText))
                {
                    // This block runs when the server has the Watermark feature and the repository
                    // defines at least one watermark, or when watermark text was given. Header and
                    // footer text get their system tokens replaced for this document.
                    RepositoryOptions RepoOptions = new RepositoryOptions(m_conn.Session);
                    WatermarkSpecification watermarkSpec = new WatermarkSpecification();
                    watermarkSpec.Text = m_watermarkText;
                    watermarkSpec.Angle = RepoOptions.WatermarkRotationAngle;
                    watermarkSpec.Span = RepoOptions.WatermarkPointSize;

                    watermarkSpec.HeaderScale = RepoOptions.WatermarkHeaderPointSize;
                    watermarkSpec.HeaderText = SystemTokenReplacer.ReplaceTokensInGroupWatermark(m_conn.Session, doc.Id, RepoOptions.WatermarkHeader, m_strings);

                    watermarkSpec.FooterScale = RepoOptions.WatermarkFooterPointSize;
                    watermarkSpec.FooterText = SystemTokenReplacer.ReplaceTokensInGroupWatermark(m_conn.Session, doc.Id, RepoOptions.WatermarkFooter, m_strings);

                    //read position from repository option
                    int nPositionVertical = RepoOptions.WatermarkXPosition;
                    int nPositionHorizontal = RepoOptions.WatermarkYPosition;

                    // Position combines the two repository values on a 3 by 3 grid, so
                    // WatermarkYPosition 1 and WatermarkXPosition 2 give 1 * 3 + 2 = 5.
                    watermarkSpec.Position = (WatermarkPosition)(nPositionHorizontal * 3 + nPositionVertical);
                    watermarkSpec.Intensity = m_conn.GroupWatermarkIntensity;

                    Exporter.AddWatermark(watermarkSpec);

                }

                //modify the original code to disable hardcoded watermark;
                Exporter.WatermarkText = "";

                // The export goes to a new random temp file opened exclusively. The file is
                // deleted afterwards whether or not the export or the store succeeded.
                string tmpFilePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                try
                {
                    using (FileStream fs = File.Open(tmpFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                    {
                        Exporter.ExportPdf(option, fs);
                    }

                    DataStore.SetFileContents(this, tmpFilePath, false);
                }
                finally
                {
                    if (File.Exists(tmpFilePath))
                    {
                        File.Delete(tmpFilePath);
                    }
                }

                //check point
                System.Threading.Interlocked.Decrement(ref PDFDeleterThread.s_CreatingPDF);
                // counted is cleared after the decrement so the finally block does not decrement
                // again. On an exception it stays set, and the finally block decrements instead.
                counted = false;
            }
            catch (ObnevioRepositoryException e)
            {
                // Error code 3012 leaves ErrorMessage as an empty string, and other codes copy the
                // exception message; either way ErrorMessage is no longer null.
                if (e.ErrorCode == 3012)
                {
                    this.ErrorMessage = "";
                }
                else
                {
                    this.ErrorMessage = e.Message;
                }
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }
            catch (OutOfMemoryException e)
            {
                this.ErrorMessage = m_strings.GetString("STR_PDF_EXPORT_OUT_OF_MEMORY");
                Logger.WriteLogEntry(e, WLLogLevel.Error);

            }
            catch (Exception e)
            {
                this.ErrorMessage = e.Message;
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }
            finally
            {
                //task done. Set the event
                this.Finished = true;
                // Finished is set on success and failure alike, and readers tell them apart by
                // ErrorMessage, which stays null only on success.
                this.SaveState();

                //Enable elapsed time moniter after task completes
                WLTaskManager.EndTaskProtection(String.Format("CreatePDF-{0}", Token));

                if (counted)
                {
                    System.Threading.Interlocked.Decrement(ref PDFDeleterThread.s_CreatingPDF);
                }

                if (impersonationContext != null)
                {
                    impersonationContext.Undo();
                }
            }
        }

        public bool Finished;
        public String ErrorMessage = null;
        public int Completion = 0;

        /// <summary>
        /// Not serialized, so a copy read back from storage has this identity set to null.
        /// </summary>
        [NonSerialized()]
        internal WindowsIdentity m_toImpersonate;
        internal WLConnection m_conn;
        internal string m_pageRange;
        internal string m_pdfUrl;
        internal string m_watermarkText;
        internal string m_version;
        internal bool m_bShowAnnotations;
        internal bool m_bBlackoutRedactions;
        [NonSerialized()]
        private Internationalizer m_strings = null;
    }

}
