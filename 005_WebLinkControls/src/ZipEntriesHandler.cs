/*
 * Runs a two-step zip export of repository entries through web methods. StartExport checks the
 * connection, the user's export feature right and each entry's export right, then works out
 * whether the client must first give an audit reason or choose a watermark. If neither is needed,
 * it queues an ExportEntriesThread on a thread pool and returns a GUID token. CheckExportStatus
 * uses that token to find the job object in session web storage and reports its error, finished
 * flag and completion. A reply with needAuditReason or needWatermarkSelection set carries no
 * token, because no job was queued.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using Obnevio.WebAccess.HtmlToRtf;
using WLConfigUtility;
using System.Text;
using System.IO;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Audit;
using Obnevio.WebAccess.WebStorage;
using WebLinkControls.HttpHandlers;
using UesApplicationClient;
using static WebLinkControls.PDFInitiator10;
using System.IO.Compression;
using Obnevio.DocumentServices;
using Obnevio.WebAccess.TimeZoneConverter;

namespace WebLinkControls
{
    /// <summary>
    /// This class allows the export of an entry to a zip file.
    /// </summary>
    class ZipEntriesHandler : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Number of bytes per chunk of a file.
        /// </summary>
        private const int ELECT_FILE_CHUNK = 1024 * 1024; // 1 meg chunks

        /// <summary>
        /// String dictionary.
        /// </summary>
        private Internationalizer m_strings;

        protected WLConfigUtility.CustomizationHelper m_customizationHelper;

        /// <summary>
        /// List of documents to zip.
        /// </summary>
        private List<string> m_filesToZip;
        /// <summary>
        /// Holds the distinct ids collected by StartExport, rebuilt on each call.
        /// </summary>
        private List<string> m_ids;
        #region Constructor

        /// <summary>
        /// Loads the string dictionary.
        /// </summary>
        public ZipEntriesHandler() 
        {
            // The strings are loaded at construction, so StartExport can format its
            // permission-denied message with GetString.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }
        #endregion


        #region Handle Request

        /// <summary>
        /// Handle the exporting of an entries object to a zip file.
        /// </summary>
        [WLWebMethod]
        public JobStatus StartExport(string vdirName, string repoName, String[] ids, int key, int watermarkIdx)
        {

            // Sent back to the client on every path except a transfer to Error.aspx.
            JobStatus status = new JobStatus();
            bool finishedUp = false;

            LocalConfiguration conf = (LocalConfiguration)WLConfigHelper.GetLocalConfiguration();
            WLVirtualDirectory vdir;
            // The virtual directory supplies the temporary PDF cache, and the export folder is
            // created under it.
            conf.TryGetWLVirtualDirectory(vdirName, out vdir);
            m_filesToZip = new List<string>();

            try
            {
                String embdPath = "";


                //Output folder to place the export contents
                String exportRoot = System.IO.Path.Combine(vdir.TemporaryPDFCache, @"Exports\ExportContents\");

                int i = 1;
                // Chooses the first free folder name. If ExportContents\ and ExportContents(1)\
                // exist, i reaches 2 and ExportContents(2)\ is created.
                while (Directory.Exists(exportRoot))
                {
                    exportRoot = System.IO.Path.Combine(vdir.TemporaryPDFCache, @"Exports\ExportContents(" + i.ToString() + @")\");
                    i++;
                }
                Directory.CreateDirectory(exportRoot);
                m_ids = new List<string>();

                // Duplicate ids are dropped, so {"5","5","7"} gives m_ids {"5","7"} and totalItems
                // 2.
                var uniqueIds = ids.Distinct().ToArray();
                int totalItems = 0;
                foreach (var eid in uniqueIds)
                {
                    m_ids.Add(eid);
                    totalItems++;
                }
                WLConnection conn;

                // A failed lookup and a disconnected connection both return the same refresh
                // message, and nothing after this point runs.
                try
                {
                    conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, vdirName, repoName);
                    if (!conn.IsConnected())
                    {
                        throw new Exception();
                    }
                }
                catch (Exception)
                {
                    status.errorMessage = "Session disconnected. Please refresh your page.";
                    return status;
                }

                // The denial text is saved in the session and then thrown. The general catch below
                // logs it, then either transfers to Error.aspx or, for local requests, returns the
                // message.
                if (!conn.Session.HasAllFeatureRights(FeatureRights.EdocExport))
                {
                    embdPath = String.Format(m_strings.GetString("STR_EDOC_EXPORT_PERMISSION_DENIED_FORMATTER"), conn.Session.UserName);
                    WLSession.SetErrorMessage(HttpContext.Current.Session, embdPath);
                    throw new Exception(embdPath);
                }
                bool needAuditReason = false;
                bool needWatermarkSelection = false;
                foreach (string eid in ids)
                {
                    if (needAuditReason && needWatermarkSelection)
                    {
                        //we know everything so don't need to check the rest
                        break;
                    }
                    if (eid != null)
                    {
                        int parsedId;
                        // One non-numeric id aborts the whole request. Null ids are skipped
                        // without error.
                        if (!Int32.TryParse(eid, out parsedId))
                        {
                            status.errorMessage = "IDs not parsed properly";
                            return status;
                        }

                        // A key of -1 means no print queue. Any other key counts as queued, and
                        // queued requests skip the audit-reason check.
                        bool printToQueue = key != -1;
                        EntryInfo eInfo = conn.OpenEntries.GetEntry(parsedId, OpenOption.UseCached, ShortcutOption.FollowShortcut);

                        EntryRights entryRights = eInfo.GetEffectiveRights();
                        // An entry without the EdocExport right throws a repository exception. The
                        // catch below turns that into the status error message.
                        if (!entryRights.HasFlag(EntryRights.EdocExport))
                        {
                            throw new Obnevio.RepositoryAccess.ObnevioRepositoryException(LfRaError.SEC_OP_ACCESS_DENIED);
                        }

                        if (eInfo.EntryType == EntryType.Folder || eInfo.EntryType == EntryType.RootFolder) //entry is a folder
                        {
                            // Folders use the folder audit check, which asks for a reason without
                            // reporting an event itself.
                            if (!needAuditReason && !printToQueue)
                            {
                                if (NeedsExportAuditReason(parsedId, conn, EntryType.Folder))
                                {
                                    status.needAuditReason = true;
                                }
                            }
                            if (!needWatermarkSelection)
                            {
                                // A selection is needed only when the server licenses "Watermark",
                                // the caller passed -1, and more than one watermark exists. With
                                // exactly one, there is nothing to choose.
                                bool isWatemarkFeatureLicened = (conn.Session.Repository.GetServer().Features.Contains("Watermark"));
                                if (isWatemarkFeatureLicened && watermarkIdx == -1)
                                {
                                    WatermarkCollection waterMarkCollection = conn.Session.GetWatermarks();
                                    if (waterMarkCollection.Count > 1)
                                    {
                                        status.needWatermarkSelection = true;
                                    }
                                }
                            }
                        }

                        else if (eInfo.EntryType == EntryType.Document)
                        {
                            if (!needAuditReason && !printToQueue)
                            {
                                //if permissions require audit reason and one wasn't supplied, ask for one
                                if (NeedsExportAuditReason(parsedId, conn, EntryType.Document))
                                {
                                    status.needAuditReason = true;
                                }
                            }
                            if (!needWatermarkSelection)
                            {
                                DocumentInfo dInfo = (DocumentInfo)eInfo;
                                // Documents with zero pages never trigger watermark selection.
                                if (dInfo.PageCount > 0)
                                {
                                    bool isWatemarkFeatureLicened = (conn.Session.Repository.GetServer().Features.Contains("Watermark"));
                                    if (isWatemarkFeatureLicened && watermarkIdx == -1)
                                    {
                                        WatermarkCollection waterMarkCollection = conn.Session.GetWatermarks();
                                        if (waterMarkCollection.Count > 1)
                                        {
                                            status.needWatermarkSelection = true;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // The method stops here without a token or a queued job, so the client must supply
                // the missing reason or watermark.
                if (status.needAuditReason || status.needWatermarkSelection)
                {
                    return status;
                }
                // The token is returned to the client, and CheckExportStatus later looks the job
                // up under "ExportJob/" plus this token.
                var localToken = Guid.NewGuid();
                ExportEntriesThread EET = new ExportEntriesThread(HttpContext.Current, conn, localToken);

                // ZipEntries runs on the pool, so this request returns at once with the token
                // while the zip is built.
                LargeJobThreadPool.QueueWork(() =>
                {
                    EET.ZipEntries(ids, watermarkIdx, exportRoot);
                });
                status.token = localToken.ToString();
            }
            catch (ObnevioRepositoryException lfRepException) 
            {
                status.errorMessage = lfRepException.Message;
            }
            catch (Exception ex)
            {
                WLConnection.LogError(WLLogLevel.ERROR, 0, ex);
                // Remote callers are sent to the error page. Local callers see the raw exception
                // message instead.
                if (!finishedUp)
                {
                    if (!HttpContext.Current.Request.IsLocal)
                    {
                        HttpContext.Current.Server.Transfer("Error.aspx");
                    }
                    else
                    {
                        status.errorMessage = ex.Message;
                    }
                }
            }
            return status;
        }


        [WLWebMethod]
        public JobStatus CheckExportStatus(string token)
        {
            JobStatus result = new JobStatus();

            result.token = token;

            result.finished = false;
            // The storage is scoped to the current session ID, so a token is only found from the
            // session that started the export.
            IStateServer webStorage = Obnevio.WebAccess.WebStorage.WebStorageUtil.GetWebStorage(HttpContext.Current.Session.SessionID);
            // The cell is read from memory storage under the same "ExportJob/" plus token key.
            IStorageCell<ExportEntriesThread> storage = webStorage.GetStorage<ExportEntriesThread>("ExportJob/" + token, WebStorageTech.IFRAME, WebStorageType.Memory);

            // Separate messages tell a missing cell apart from a cell that holds no job. In both
            // cases finished stays false.
            if (storage == null)
            {
                WLConfigUtility.Logger.WriteLogEntry("Export job cell not found.", WLLogLevel.ERROR);
                result.errorMessage = "Export job cell not found.";
            }
            else
            {
                ExportEntriesThread EET = storage.Read();
                if (EET == null)
                {
                    WLConfigUtility.Logger.WriteLogEntry("Export job thread not found.", WLLogLevel.ERROR);
                    result.errorMessage = "Export job thread not found.";
                }
                else
                {
                    // Copies the running job's progress into the reply for the client's polling.
                    result.errorMessage = EET.ErrorMessage;
                    result.finished = EET.Finished;
                    result.completion = EET.Completion;
                }
            }
            return result;
        }


        #endregion
        #region Audit Report
        
        /// <summary>
        /// A static initializer, so the setting is read once per application domain rather than
        /// once per request.
        /// </summary>
        static bool DisableGzip = ConfigurationData.LocalConfiguration.GlobalSettings.DisableGzipOnEdocDownload;
        
        
        private bool NeedsExportAuditReason(int docID, WLConnection conn, Obnevio.RepositoryAccess.EntryType type)
        {
            // Export auditing applies only when the session's success-audit mask includes
            // UserEdocExported.
            bool isSessionMember = conn.Session.SuccessAuditMask.HasFlag(AuditClasses.UserEdocExported);

            // Counts the configured audit reasons whose event type is EdocExported.
            bool reasonsExist = conn.Session.GetAuditReasons().Where(reason => reason.Item2 == AuditEventType.EdocExported).ToArray().Length != 0;

            // When auditing is on but no reasons are configured, a document export is reported
            // right away, with its extension and an empty comment. A folder is not reported here.
            if (isSessionMember && !reasonsExist)
            {
                var evt = new AuditEvent(AuditEventType.EdocExported, conn.Session);
                if (EntryType.Document == type)
                {

                    DocumentInfo doc = (DocumentInfo)conn.OpenEntries.GetEntry(docID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                    evt.Format = doc.Extension;
                    evt.Comment = "";
                    evt.ReportAuditEvent(doc);
                }
            }
            // Returns true only when auditing is on and at least one reason exists. If the mask is
            // on but there are no reasons, the result is false after any report above. If the mask
            // is off, the result is false.
            return (isSessionMember && reasonsExist);
        }

        /// <summary>
        /// Builds the HTML option list of export audit reasons for the client's reason picker.
        /// </summary>
        private string GetExportAuditReasonOptions(WLConnection conn)
        {
            StringBuilder sb = new StringBuilder();

            ICollection<Tuple<int, AuditEventType>> auditReasons = conn.Session.GetAuditReasons();

            foreach (Tuple<int, AuditEventType> reasonTuple in auditReasons)
            {
                if (reasonTuple.Item2 == AuditEventType.EdocExported)
                {
                    // Each tuple gives only an id and type, so the reason is built and refreshed
                    // to load its text.
                    AuditReason reason = new AuditReason(reasonTuple.Item1, conn.Session);
                    reason.Refresh(false);
                    // The option value is the reason id, and the text is HTML-encoded so reason
                    // text cannot break the markup.
                    sb.AppendLine(string.Format("<OPTION Value='{0}'>{1}</OPTION>", reason.Id, HttpContext.Current.Server.HtmlEncode(reason.ReasonText)));
                }
            }
            return sb.ToString();
        }

        #endregion
    }
}
