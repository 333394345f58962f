/*
 * Serves a repository document's electronic file over HTTP once the request has a connection to
 * the file's repository, the export feature right and read rights on the file's volume.
 * ProcessRequest drives the flow. It reuses or auto-logs-in a connection through NoLogin, checks
 * rights, and may stop to write an HTML reason form when export auditing needs a reason and no
 * valid key came with the URL. That form's script gets a key from ExportReason.aspx and reloads
 * the URL with it. Otherwise the handler sends either the byte ranges named in a Range header or
 * the whole file, reading through a delegate on the document. Exceptions are logged and, unless
 * the login path was taken, shown through Error.aspx or as plain text for local requests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Text.RegularExpressions;
using Obnevio.RepositoryAccess;
using Obnevio.DocumentServices;
using Obnevio.RepositoryAccess.Audit;
using Util;
using WLConfigUtility;
using System.Web.SessionState;
using System.Collections.Specialized;
using System.Web.Handlers;
using System.Text;

namespace WebLinkControls
{
    /// <summary>
    /// Handler whose ProcessRequest override carries the whole download; the private helpers build
    /// the login redirect, the audit-reason page and its script, and run the rights and audit
    /// checks.
    /// </summary>
    internal class ElectronicFileHandler : DocumentDataHandler
    {
        /// <summary>
        /// Read once per process from the local configuration; when set, SendEntireFile turns off
        /// response buffering before streaming.
        /// </summary>
        private static bool DisableGzip = ((IConfigurationData)ConfigurationData.LocalConfiguration).GlobalSettings.DisableGzipOnEdocDownload;

        /// <summary>
        /// Chunk size in bytes (1024 × 1024) passed to HttpResponseHelper.WriteStreamToResponse
        /// when the whole file is streamed.
        /// </summary>
        private const int ELECT_FILE_CHUNK = 1048576;
        private Internationalizer m_strings;
        /// <summary>
        /// Created in ProcessRequest once the connection's account is known; RenderAuditReasonForm
        /// reads the logo from it, and GetCSSDeclaration uses a default custom stylesheet path
        /// while it is still null.
        /// </summary>
        protected WLConfigUtility.CustomizationHelper m_customizationHelper;

        public ElectronicFileHandler()
        {
            // Strings are loaded once per handler instance; every user-facing message, label and
            // script message below comes from m_strings.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        /// <summary>
        /// Serves the electronic file of the requested document.
        /// </summary>
        protected override void ProcessRequest(HttpRequest Request, HttpResponse Response, HttpSessionState Session, HttpServerUtility Server)
        {
            // Set true just before NoLogin runs so the outer catch only logs: a Server.Transfer to
            // the login page ends the request with a ThreadAbortException that must not become an
            // error page. It also stays true after a successful auto-login, so later failures in
            // the same request are only logged.
            bool stopProcessing = false;
            string pathToRoot = "";
            try
            {
                // contentType and disposition start from the query string but are replaced from
                // the document whenever docid is given.
                string contentType = Request.QueryString["contenttype"];
                string disposition = Request.QueryString["disposition"];
                string pdfViewEdit = Request.QueryString["pdfView"];
                long dataLength = 0;
                // Stays null unless a document is resolved; in that case nothing is written to the
                // response at the end.
                ReadStreamDelegate efileReadStreamDelegate = null;
                string edocErrorMsg = "";
                // Application path plus a slash, used to build the login, stylesheet and logo
                // URLs.
                pathToRoot = Request.ApplicationPath + "/";
                string etag = null;

                if (Request.QueryString["docid"] != null)
                {
                    // Only the part before the first comma is used, so docid=42,43 serves document
                    // 42; a non-numeric value throws FormatException into the outer catch.
                    int docID = int.Parse(Request.QueryString["docid"].Split(',')[0]);

                    //Get this documents session
                    WLConnection conn = null;
                    // A failure to get an existing connection is ignored; a null conn sends
                    // control to NoLogin below.
                    try
                    {
                        conn = WLConnectionManager.GetConnectionHelper(Session, Request, true);
                    }
                    catch (Exception) { }

                    //Get 'this' document's DBID or Repo ID
                    String e_DBID = "";
                    if (!string.IsNullOrEmpty(Request.QueryString["dbid"]))
                    {
                        // Same first-value rule as docid; an empty or missing dbid leaves e_DBID
                        // empty.
                        e_DBID = Request.QueryString["dbid"].Split(',')[0];
                    }

                    // If our current connection is not is from this electronic file's database,
                    // call NoLogin to log in to the file's database if autologin is enabled.
                    if (conn == null || !conn.IsConnected() || (!WLConfigHelper.CloudMode && !conn.MatchesDBID(e_DBID)))
                    {
                        stopProcessing = true;
                        try
                        {
                            conn = NoLogin(Request, Response, Server, Session, pathToRoot);
                        }
                        catch (Exception exc)
                        {
                            // A ThreadAbortException from the login transfer is swallowed here and
                            // stopProcessing stays true (the runtime raises it again after the
                            // catch block); any other failure clears the flag and is rethrown so
                            // the error is shown.
                            if (!(exc is System.Threading.ThreadAbortException))
                            {
                                stopProcessing = false;
                                throw;
                            }
                        }
                    }

                    // The customization helper is scoped to the account of this connection;
                    // LoadVDir loads the customization later used for the logo and stylesheet
                    // paths.
                    string accountId = WLConnectionManager.GetAccountId(conn.Name);
                    m_customizationHelper = new WLConfigUtility.CustomizationHelper(accountId, WLConfigHelper.UseWebStorage, "");
                    m_customizationHelper.LoadVDir("", true, accountId);

                    // Make sure they have the "export" right. The preview feature (pdfView) is
                    // sent the whole file as well, so it needs the right too.
                    if (!conn.Session.HasAllFeatureRights(FeatureRights.Export))
                    {
                        // The message is stored in the session and then thrown, so the outer catch
                        // logs it and shows the error.
                        edocErrorMsg = string.Format(m_strings.GetString("STR_EDOC_EXPORT_PERMISSION_DENIED_FORMATTER"), conn.Session.UserName);
                        WLSession.SetErrorMessage(Session, edocErrorMsg);
                        throw new Exception(edocErrorMsg);
                    }

                    // make sure they have read permission for the volume containing the electronic file.
                    bool hasReadFileRights = CheckVolPermissions(docID, conn);
                    // Read rights are checked on the volume that holds the file, separately from
                    // the export feature right above.
                    if (!hasReadFileRights)
                    {
                        edocErrorMsg = string.Format(m_strings.GetString("STR_DOCUMENT_NO_VOLUME_READ_RIGHTS_FORMATTER"), conn.Session.UserName);
                        WLSession.SetErrorMessage(Session, edocErrorMsg);
                        throw new Exception(edocErrorMsg);
                    }

                    // Don't prompt for export auditing reason if they have already performed some action that would create this prompt (ex. print)
                    bool hasKey = HasKey(Request.QueryString["key"], docID, conn);

                    // The reason form appears only when no valid key came in the query, the
                    // session audits exports with export reasons defined, and this is not a
                    // pdfView preview. Because of short-circuiting, NeedsExportAuditReason, which
                    // can record an audit event itself, runs only when hasKey is false.
                    if (!hasKey && NeedsExportAuditReason(docID, conn) && string.IsNullOrEmpty(Request.QueryString["pdfView"]))
                    {
                        RenderAuditReasonForm(Request, Response, Session, pathToRoot, docID, conn);
                        return; // don't serve the file because we need to gather audit reasons first.
                    }

                    // get the document
                    EntryInfo entry = conn.OpenEntries.GetEntry(docID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                    DocumentInfo doc = null;

                    // The cached entry is used and shortcuts are followed, so doc describes the
                    // target document; only a Document entry is cast.
                    if (entry.EntryType == EntryType.Document)
                        doc = (DocumentInfo)entry;

                    // A document without an electronic file, or with one of zero size, is reported
                    // as empty and not served.
                    if (!doc.IsElectronicDocument || doc.ElecDocumentSize == 0)
                    {
                        edocErrorMsg = string.Format("The electronic file is empty. DocID = {0}", doc.Id);
                        WLSession.SetErrorMessage(Session, edocErrorMsg);
                        throw new Exception(edocErrorMsg);
                    }

                    string filename = doc.Name;
                    // For example, name "Report.PDF" with extension "pdf" matches
                    // case-insensitively and is left as is, while "Report" becomes "Report.pdf".
                    if (!Regex.IsMatch(filename, @"\." + doc.Extension + "$", RegexOptions.IgnoreCase)) // if the edoc extension isn't part of the filename, then add it.
                        filename += "." + doc.Extension;

                    // The tag is the document id plus 95 followed by the RFC 1123 form of the
                    // file's last-modified time, so it changes whenever the file does; for
                    // example, id 5 gives a tag starting with "100".
                    etag = (doc.Id + 95).ToString() + doc.ElecDocumentLastModified.ToString("r");
                    contentType = doc.MimeType;
                    // Total file length, used both by the range wrapper and by the whole-file
                    // read.
                    dataLength = doc.ElecDocumentSize;

                    // We want to get a delegate called for every read.  This delegate will read ranges directly from the document.
                    efileReadStreamDelegate = doc.ReadEdoc;

                    // A missing MIME type becomes empty so the StartsWith check below never sees
                    // null.
                    if (string.IsNullOrEmpty(contentType))
                    {
                        contentType = string.Empty;
                    }

                    // Images and PDFs keep their MIME type and get the disposition built with
                    // true. Every other type is sent as application/octet-stream with the false
                    // variant; text/plain, for example, becomes application/octet-stream.
                    if (contentType.StartsWith("image/", StringComparison.OrdinalIgnoreCase) ||
                        string.Equals(contentType, "application/pdf", StringComparison.OrdinalIgnoreCase))
                    {
                        disposition = filename.GetContentDispositionString(Request.Browser, true);
                    }
                    else
                    {
                        disposition = filename.GetContentDispositionString(Request.Browser, false);
                        contentType = "application/octet-stream";
                    }

                    string searchId = null;
                    if (Request.QueryString["searchid"] != null)
                        searchId = Request.QueryString["searchid"];
                }

                // Covers requests without docid when no contenttype value was given.
                if (string.IsNullOrEmpty(contentType))
                {
                    contentType = "application/octet-stream";
                }

                // process range requests (PDF Viewer)
                string byteRangeRequest = Request.Headers["Range"];

                // Nothing is written when no document was resolved.
                if (efileReadStreamDelegate != null)
                {
                    bool successfullySendRange = false;

                    Response.AppendHeader("Content-Type", contentType);

                    // Only headers starting with "bytes=" go to ByteRangeHelper;
                    // Content-Disposition is added only on the non-range path.
                    if (byteRangeRequest != null && byteRangeRequest.StartsWith("bytes="))
                    {
                        // The wrapper reads through the same document delegate, given the known
                        // total length.
                        ObnevioReadStreamWrapper readStreamWrapper = new ObnevioReadStreamWrapper(efileReadStreamDelegate, null, dataLength);
                        successfullySendRange = new ByteRangeHelper().SendRequestedRanges(byteRangeRequest, readStreamWrapper, contentType, Response);
                    }
                    else
                    {
                        if (disposition != null)
                        {
                            Response.AddHeader("Content-Disposition", disposition);
                        }
                    }

                    // Falls back to the whole file when no usable Range header was sent or
                    // SendRequestedRanges returned false.
                    if (!successfullySendRange) // Send the entire document instead.
                    {
                        etag = etag ?? "wletag"; // Setting this in case the document object is null.

                        SendEntireFile(Response, Request, efileReadStreamDelegate, etag, contentType, dataLength);
                    }
                }
            }
            catch (Exception exc)
            {
                // Every exception is logged as critical, including the ThreadAbortException raised
                // by a login transfer.
                WLConnection.LogError(WLLogLevel.Critical, 0, exc);

                if (!stopProcessing)
                {
                    // Remote clients are transferred to Error.aspx; local requests get the raw
                    // exception message.
                    if (!Request.IsLocal)
                    {
                        Server.Transfer("Error.aspx");
                    }
                    else
                    {
                        Response.Write(exc.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Renders a page prompting the user for the export audit reason
        /// </summary>
        private void RenderAuditReasonForm(HttpRequest Request, HttpResponse Response, HttpSessionState Session, string pathToRoot, int DocID, WLConnection conn)
        {
            // Builds the whole page as one string and writes it at once. The element ids used here
            // ('SelectAuditReasons', 'Comment', 'reasons', 'downloadingMsg') must match the ones
            // GetJavascript's script looks up.
            StringBuilder sb = new StringBuilder();

            sb.AppendLine("<!DOCTYPE HTML PUBLIC \"-//W3C//DTD HTML 4.01 Transitional//EN\" \"http://www.w3.org/TR/html4/loose.dtd\">");
            sb.AppendLine("<html>");
            sb.AppendLine("<head><title>" + m_strings.GetString("STR_EXPORT_REASON_NEEDED") + "</title>");
            sb.AppendLine(GetCSSDeclaration(Session, pathToRoot));
            sb.AppendLine("</head>");
            sb.AppendLine(string.Format("<body dir='{0}' class='PageBackground {0}'>", m_strings.GetString("STR_DIR_ATTRIBUTE")));
            //Obnevio Logo
            string logoImageSrc = m_customizationHelper.GetMainLogoSrc();
            // Reads the logo from m_customizationHelper, so ProcessRequest must create it before
            // this form is rendered.
            sb.AppendLine("<div class=\"TopBar actionBar\">");
            sb.AppendLine("    <IMG class=\"logoImage\" style=\"Z-INDEX: 102;\" alt=\"Obnevio WebLink\" src=\"" + logoImageSrc + "\">");
            sb.AppendLine("</div>");

            sb.AppendLine("<DIV style='PADDING-RIGHT:20px;PADDING-LEFT:20px;PADDING-BOTTOM:10px;PADDING-TOP:10px'>");

            // Empty placeholder that the script fills with the downloading message once a key is
            // obtained.
            sb.AppendLine("<div id='downloadingMsg'></div>");

            //Back Link ASAP
            sb.AppendLine("<div class=\"EmailReturnLink\">");
            var clickJs = getBackLinkClickJS(Request);
            // The script sits inside the onclick attribute, so it is HTML-attribute-encoded; the
            // href itself is just '#'.
            string encodedClickJs = HttpUtility.HtmlAttributeEncode(string.Format("javascript:(function() {{ {0} }})();", clickJs));
            sb.AppendLine(string.Format("<a href=\"{0}\" onclick=\"{2}\">{1}</a>", "#", m_strings.GetString("STR_BACK_TO_PREVIOUS_PAGE"), encodedClickJs));
            sb.AppendLine("</div>");

            // The script hides this div once a key is received.
            sb.AppendLine(string.Format("<DIV id='reasons'>"));

            sb.AppendLine(string.Format("<DIV id='SelectReasonHeader' class='ExportDocumentHeader' style='font-weight:600;font-size:1.5em;'>{0}</DIV>", m_strings.GetString("STR_EXPORT_REASON_REQUIRED")));
            sb.AppendLine("<div class='ExportDocumentBody'>");
            sb.AppendLine(string.Format("<DIV class=\"ExportLabel\" id='SelectReasonTxt' style='font-weight:600'>{0}</DIV>", m_strings.GetString("STR_EXPORT_REASON_SELECT")));
            sb.AppendLine("<SELECT id='SelectAuditReasons' style=\"width:100%\" aria-labelledby=\"SelectReasonTxt\">");
            // One OPTION per export-type audit reason of the session.
            sb.AppendLine(GetExportAuditReasonOptions(conn));
            sb.AppendLine("</SELECT>");
            sb.AppendLine("<BR>");
            sb.AppendLine(string.Format("<DIV class=\"ExportLabel\" id='CommentTxt' style='font-weight:600'>{0}</DIV>", m_strings.GetString("STR_COMMENT")));
            sb.AppendLine("<textarea Cols='52' rows='5' ID='Comment' aria-labelledby=\"CommentTxt\"></textarea>");
            sb.AppendLine("<div class='ButtonDiv'>");
            // Clicking OK calls window.onsubmit, which the script from GetJavascript defines.
            sb.AppendLine("<INPUT id='submitbttn' type='button' class='btn' value='" + m_strings.GetString("STR_OK") + "' onClick=\"window.onsubmit();\" />");
            sb.AppendLine("</div>");

            sb.AppendLine("</DIV>");

            sb.AppendLine(string.Format("</DIV>"));

            sb.AppendLine("</DIV>");

            sb.AppendLine("</body>");

            // The script is appended after the body; it only defines window.onsubmit and runs
            // nothing on load.
            sb.AppendLine(GetJavascript(DocID, conn));

            sb.AppendLine(" </html>");

            Response.Write(sb.ToString());
        }

        /// <summary>
        /// Returns the VDir name used when performing Auto-Login
        /// </summary>
        private static string GetAutoLoginVdirName(HttpRequest Request)
        {
            // In cloud mode the configured directory name is returned directly; otherwise it is
            // looked up in the account's configuration and the stored directory's Name is
            // returned.
            if (WLConnectionManager.CloudMode)
                return WLConfigHelper.GetVirtualDirectoryName();

            WLVirtualDirectory vdir; WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);
            return vdir.Name;
        }

        /// <summary>
        /// Returns an Autologin if this is enabled by the use of the dbid="..." parameter on the query url
        /// </summary>
        private static LoginEntry GetAutoLogin(HttpRequest Request)
        {
            // Request's indexer searches the query string, form, cookies and server variables;
            // with no dbid value there is no auto-login.
            if (String.IsNullOrEmpty(Request["dbid"]))
            {
                return null;
            }

            string vdirName = GetAutoLoginVdirName(Request);

            WLVirtualDirectory vdir;
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(vdirName, out vdir);
            // The whole value is parsed here, without the comma split used in ProcessRequest; a
            // non-numeric value throws FormatException.
            int dbid = int.Parse(Request["dbid"]);

            LoginEntry le = vdir.GetLoginEntryByDBID(dbid);
            // Only an entry flagged AutoLogin is returned; a matching entry without the flag gives
            // null.
            if (le != null && le.AutoLogin)
            {
                return le;
            }

            return null;
        }

        /// <summary>
        /// Logs the user in automatically if auto-login is configured for the
        /// requested dbid.  Otherwise, it transfers them to the log-in page.
        /// </summary>
        private WLConnection NoLogin(HttpRequest Request, HttpResponse Response, HttpServerUtility Server, HttpSessionState Session, string pathToRoot)
        {
            // With an auto-login entry, a connection is opened with its stored settings, then
            // looked up by directory and repository name and returned.
            LoginEntry autoLogin = GetAutoLogin(Request);
            if (autoLogin != null)
            {
                // auto login the user
                WLConnectionManager ssnMgr = WLConnectionManager.GetConnectionManager(Session);
                string strInstallDir = WLConfigUtility.InstallDir.Path;
                // The stored password is decrypted only for this call.
                ssnMgr.Connect(WLConnectionManager.VDirNameFromRequest(Request), autoLogin.Database, autoLogin.Server,
                        autoLogin.Username, IConfigurationData.Decrypt(autoLogin.Password), strInstallDir, Request, Response, autoLogin.UseWindowsAuthentication, autoLogin.UseSSL, "");

                string autoLoginVdirName = GetAutoLoginVdirName(Request);
                WLConnection autoConn = ssnMgr.GetConnectionByVdirAndRepoName(autoLoginVdirName, autoLogin.Database, false);
                return autoConn;
            }

            // Besides the full original URL in dest, only these parameters are carried over to the
            // login page.
            StringCollection loginParams = new StringCollection();
            loginParams.Add("dbid");
            loginParams.Add("repo");
            loginParams.Add("showlogin");
            string transferTo = pathToRoot + "Login.aspx?dest=" + Uri.EscapeDataString(Request.Url.PathAndQuery);
            if (Request.Url.Query.Length > 0)
            {
                // For example, query "?docid=7&DBID=2&repo=R" adds "&DBID=2&repo=R" after the
                // escaped dest. Names are compared lower-cased, but each pair is copied as
                // written.
                string query = Request.Url.Query.Substring(1);
                string[] parms = query.Split('&');
                foreach (string parm in parms)
                {
                    string[] pair = parm.Split('=');
                    string pName = pair[0].ToLower();

                    if (loginParams.Contains(pName))
                    {
                        transferTo = transferTo + "&" + parm;
                    }
                }
            }
            // Server.Transfer normally ends the request with a ThreadAbortException, which
            // ProcessRequest's catch handling expects; the null return is reached only if the
            // transfer returns.
            Server.Transfer(transferTo);
            return null;
        }

        /// <summary>
        /// Sends the entire file, advertising range support and an ETag
        /// when the browser can accept ranges.
        /// </summary>
        private void SendEntireFile(HttpResponse Response, HttpRequest Request, ReadStreamDelegate efileReadStreamDelegate, string eTag, string contentType, long dataLength)
        {
            // The quoted ETag and range support are advertised only to browsers that
            // ByteRangeHelper accepts.
            Response.ContentType = contentType;

            if (ByteRangeHelper.CanAcceptRanges(Request.Browser))
            {
                Response.AppendHeader("Accept-Ranges", "bytes");
                Response.AppendHeader("ETag", @"""" + eTag + @"""");
            }

            // With gzip disabled by configuration, buffering is turned off so each chunk goes out
            // as it is written.
            if (DisableGzip)
            {
                Response.Buffer = false;
            }

            // Reads a StreamRange from 0 of dataLength bytes through the document's delegate. The
            // out argument replaces the local contentType only after the header is set, and the
            // stream is disposed whether writing succeeds or throws.
            using (ObnevioReadStream efileReadStream = efileReadStreamDelegate(new StreamRange(0, dataLength), out contentType))
            {
                HttpResponseHelper.WriteStreamToResponse(efileReadStream, Response, ELECT_FILE_CHUNK);
            }
        }

        private string getBackLinkClickJS(HttpRequest Request)
        {
            // Produces the script the reason page's back link runs.
            var formattedBackLink = string.Empty;

            // Without a referrer the link falls back to the browser history.
            if (Request.UrlReferrer != null && !string.IsNullOrEmpty(Request.UrlReferrer.PathAndQuery))
            {
                // Referrer pages allowed for a direct return: browse, search, welcome and any
                // docview page under this application.
                var validPageReferers = new string[]
                {
                        @"/Browse\.aspx",
                        @"/Search\.aspx",
                        @"/welcome\.aspx",
                        @"/docview(\w+)?\.aspx"
                 };

                // Each pattern is prefixed with the application path and the set is joined into
                // one alternation. With application path "/app", the referrer
                // "/app/Search.aspx?q=1" matches and the link returns there; any other referrer
                // goes to the application root. The URL is encoded for the single-quoted
                // JavaScript string.
                if (Regex.IsMatch(Request.UrlReferrer.PathAndQuery,
                        "(" + string.Join(")|(", (from s in validPageReferers select Request.ApplicationPath.TrimEnd('/') + s).ToArray()) + ")",
                        RegexOptions.IgnoreCase)
                    )
                    formattedBackLink = string.Format("window.location.assign('{0}');", HttpUtility.JavaScriptStringEncode(Request.UrlReferrer.PathAndQuery));
                else
                    formattedBackLink = string.Format("window.location.assign('{0}');", HttpUtility.JavaScriptStringEncode(Request.ApplicationPath));
            }
            else
                formattedBackLink = "history.back();";

            return formattedBackLink;
        }

        private bool CheckVolPermissions(int docId, WLConnection conn)
        {
            // Follows shortcuts and uses the cached entry; only the ReadContent flag in the
            // session's effective rights on the entry's volume decides the result.
            EntryInfo edoc = conn.OpenEntries.GetEntry(docId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
            VolumeRights rights = Volume.GetEffectiveRights(edoc.VolumeName, conn.Session);
            bool hasReadFileRights = rights.HasFlag(VolumeRights.ReadContent);
            return hasReadFileRights;
        }

        protected string GetCSSDeclaration(HttpSessionState Session, string pathToRoot)
        {
            // Returns two LINK tags, the base styles.css first and then the custom stylesheet, so
            // custom rules come later in the cascade.
            string linkTag = "<LINK href=\"{0}\" type=\"text/css\" rel=\"stylesheet\">";

            const string webLink2010StylesFile = "styles.css";
            var fullySpecifiedClassicCssPath = pathToRoot + webLink2010StylesFile;
            var cssDeclaration = string.Format(linkTag, fullySpecifiedClassicCssPath);

            var wl12CustomStylesFile = "Custom/CustomWebLinkStyles.css";
            // Before m_customizationHelper exists the default custom path is used; afterwards the
            // helper's path is used. Either way it is prefixed with pathToRoot like the base file.
            if (m_customizationHelper!=null)
            {
                wl12CustomStylesFile = m_customizationHelper.GetWebLinkStylesCssSrc();
            }
            
            var fullySpecifiedCustomWebLinkStylesFile = pathToRoot + wl12CustomStylesFile;

            cssDeclaration += string.Format(linkTag, fullySpecifiedCustomWebLinkStylesFile);
            return cssDeclaration;
        }

        /// <summary>
        /// Plain concatenation: pathToRoot "/app/" and "images/x.png" give "/app/images/x.png".
        /// </summary>
        protected string GetImagePath(string path, HttpSessionState Session, string pathToRoot)
        {
            // It is okay to return a path to an invalid file. Also, 'path' is generated by this class, so we know it's valid.
            return pathToRoot + path;
        }

        private static bool HasKey(string queryStringKey, int docID, WLConnection m_Conn)
        {
            bool hasKey = false;
            int key = -1;
            // A missing or non-numeric key counts as no key; a numeric key counts only if the
            // connection recorded it for this document.
            if (int.TryParse(queryStringKey, out key))
            {
                hasKey = m_Conn.HasExportKey(key, docID); // validate the key  (previously recorded by print/save)
            }
            return hasKey;
        }
        private bool NeedsExportAuditReason(int docID, WLConnection conn)
        {
            // Auditing counts as on when the session's success audit mask includes
            // ActivityXlogEvents; reasons count as available when at least one session audit
            // reason has type Export.
            bool createAuditEvents = conn.Session.SuccessAuditMask.HasFlag(AuditClasses.ActivityXlogEvents);
            bool canRecordExportReason = conn.Session.GetAuditReasons().Where(reason => reason.Item2 == AuditEventType.Export).ToArray().Length > 0;

            // When auditing is on but no export reason exists, the export is audited here at once,
            // with the file extension as format and an empty comment. False is then returned so
            // the file is served without a form.
            if (createAuditEvents && !canRecordExportReason)
            {
                AuditEvent a = new AuditEvent(AuditEventType.Export, conn.Session);

                DocumentInfo doc = (DocumentInfo)conn.OpenEntries.GetEntry(docID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                a.Format = doc.Extension;
                a.Comment = "";

                a.ReportAuditEvent(doc);
            }
            // True only when both hold; with auditing off, nothing is recorded here.
            return createAuditEvents && canRecordExportReason;
        }

        private string GetExportAuditReasonOptions(WLConnection conn)
        {
            StringBuilder sb = new StringBuilder();

            // Each Export reason is loaded by id to get its text. The text is HTML-encoded through
            // the current context's server utility, and the id is written as is.
            ICollection<Tuple<int, AuditEventType>> reasons = conn.Session.GetAuditReasons();
            foreach (Tuple<int, AuditEventType> reason in reasons)
            {
                if (reason.Item2 == AuditEventType.Export)
                {
                    // Get the reason text for the reason number
                    AuditReason ar = new AuditReason(reason.Item1, conn.Session);
                    ar.Refresh(false);
                    sb.AppendLine(string.Format("<OPTION Value='{0}'>{1}</OPTION>", ar.Id, HttpContext.Current.Server.HtmlEncode(ar.ReasonText)));
                }
            }
            return sb.ToString();
        }

        private string GetJavascript(int docID, WLConnection conn)
        {
            StringBuilder js = new StringBuilder();

            // The '&docid=N' fragment is added to the reload URL only when urlPrefix is empty,
            // that is, when the page was reached as electronicfile.aspx.
            string r = string.Format("&{0}={1}", "docid", docID.ToString());
            
            js.AppendLine("<script>");
            js.AppendLine("window.onsubmit = function() {");
            // urlPrefix is empty when the current path contains electronicfile.aspx and '../../'
            // otherwise, so ExportReason.aspx is reached relative to either location.
            js.AppendLine("   var urlPrefix = (window.location.pathname.toLowerCase().indexOf('electronicfile.aspx') == -1) ? '../../' : ''");
            js.AppendLine("   var pdfurl = urlPrefix + 'ExportReason.aspx?DOCID=" + docID.ToString() + "';");
            js.AppendLine("   pdfurl += '&id='+document.getElementById('SelectAuditReasons').value;");
            js.AppendLine("   pdfurl += '&Comment='+ encodeURIComponent(document.getElementById('Comment').value);");
            js.AppendLine("   pdfurl += '&" + conn.DbOrRepoParam + "';");
            js.AppendLine("   var xmlobj;");
            js.AppendLine("   if (window.XMLHttpRequest)");
            js.AppendLine("      xmlobj = new XMLHttpRequest();");
            js.AppendLine("   else");
            js.AppendLine("      xmlobj = new ActiveXObject('Msxml2.XMLHTTP');");
            // Synchronous GET carrying the reason id, the URL-encoded comment and the connection's
            // db/repo parameter; the response text is then searched for the key.
            js.AppendLine("   xmlobj.open('GET', pdfurl, false);");
            js.AppendLine("   xmlobj.send('');");
            js.AppendLine("   setTimeout(function() {");
            js.AppendLine("     var s = xmlobj.responseText;");
            // The key is the integer that follows the 14-character marker '<div id="key">'; if
            // parsing fails the key becomes 0.
            js.AppendLine("     var i = s.indexOf('<div id=\"key\">') + 14;");
            js.AppendLine("     var key =  parseInt(s.substring(i),10) || 0");
            js.AppendLine("     if(typeof(i) == 'number' && typeof(key) == 'number') {");
            js.AppendLine("       var urlBase = window.location.href.substring(0,window.location.href.indexOf('?'));");
            // Reloads the same path with key=<key>, plus docid when needed and the db/repo
            // parameter; ProcessRequest then finds the key through HasKey and serves the file
            // without the form.
            js.AppendLine("       window.location.replace(urlBase + '?key=' + key + (!urlPrefix ? '" + r + "' : '') + '&" + conn.DbOrRepoParam + "');");
            js.AppendLine("       document.getElementById('reasons').style.display = 'none';");

            // show the Downloading message from UI string resources
            string encodedDataSizeJS = "font-size:16pt";
            string encodedDataClassJS = "Plain";
            string formattedDownloadingMsg = string.Format("\"<span style='{1}' class='{2}'>{0}</span>\"", m_strings.GetString("STR_EXPORT_DOWNLOADING_MSG").JSEscape(), encodedDataSizeJS.JSEscape(), encodedDataClassJS);
            string downloadingMsgJS = "document.getElementById('downloadingMsg').innerHTML = " + formattedDownloadingMsg + ";";
            js.AppendLine("       " + downloadingMsgJS);
            js.AppendLine("       setTimeout(function() { " + downloadingMsgJS + " }, 100)");

            js.AppendLine("     } else { alert('" + m_strings.GetString("STR_EXPORT_FAILED_MSG").JSEscape() + "'); } ");
            // The response handling runs 1200 ms after the synchronous request returns.
            js.AppendLine("    }, 1200);");
            js.AppendLine("   return false;");
            js.AppendLine("}");
            js.AppendLine("</script>");

            return js.ToString();
        }
    }
}
