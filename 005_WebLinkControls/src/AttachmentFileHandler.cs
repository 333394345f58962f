/*
 * Streams one attachment file from a document page to the browser. The request names the document,
 * the page and the attachment's 1-based position among that page's attachment annotations. When
 * there is no connection, the request is transferred to the login page, carrying the current URL
 * as dest plus any connection parameters. A bad page or attachment index, or missing attachment
 * data, stores a message in the session and throws. The shared catch then logs the error and
 * either transfers to Error.aspx or, for local requests, writes the message.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Collections.Specialized;
using WebLinkCommon;
using WLConfigUtility;
using Obnevio.RepositoryAccess;
using Web.Util;
using Uri = System.Uri;

namespace WebLinkControls
{
    /// <summary>
    /// Handles the Attachment downloads
    /// </summary>
    internal class AttachmentFileHandler : DocumentDataHandler
    {
        protected override void ProcessRequest(HttpRequest Request, HttpResponse Response,
            HttpSessionState Session, HttpServerUtility Server)
        {
            try
            {
                String contentType = Request.QueryString["contenttype"];
                String disposition = Request.QueryString["disposition"];
                // This stays null when there is no docid parameter, and in that case nothing is
                // written and the response is left empty.
                ObnevioReadStream attachmentStream = null;

                string errMsg = "";
                if ((Request.QueryString["docid"]) != null)
                {
                    int docid = int.Parse(Request.QueryString["docid"]);
                    WLConnection wlConn = WLConnectionManager.GetConnectionHelper(Session, Request, true);
                    if (wlConn == null)
                    {
                        // Only these query parameters are copied onto the login URL, so that after
                        // login the same connection can be chosen again.
                        StringCollection requiredNames = new StringCollection();
                        requiredNames.Add("dbid");
                        requiredNames.Add("repo");
                        requiredNames.Add("showlogin");

                        // For example, "?docid=5&DBID=2&page=1" gives "Login.aspx?dest=<escaped
                        // path and query>&DBID=2": the key is lowercased only for the comparison,
                        // and the original pair is appended unchanged.
                        string loginUrl = "Login.aspx?dest=" + Uri.EscapeDataString(Request.Url.PathAndQuery);
                        if (Request.Url.Query.Length > 0)
                        {
                            string queryStr = Request.Url.Query.Substring(1);
                            var queryArr = queryStr.Split('&');
                            foreach (string query in queryArr)
                            {
                                string xsortQuery = query;
                                // This handles query strings built with "&amp;" that was not
                                // decoded, where the keys arrive prefixed with "amp;".
                                if (query.StartsWith("amp;"))
                                {
                                    xsortQuery = query.Substring(4);
                                }
                                
                                // A pair with no '=' yields the whole text as its key.
                                string[] keyValuePair = xsortQuery.Split('=');
                                string key = keyValuePair[0].ToLower();
                                if (requiredNames.Contains(key))
                                {
                                    loginUrl += "&" + xsortQuery;
                                }
                            }
                        }

                        Server.Transfer(loginUrl);
                        return;
                    }
                    string sPageIndex = Request.QueryString["page"];
                    if (sPageIndex == null)
                    {
                        // This falls back to the "amp;"-prefixed key for the same undecoded
                        // "&amp;" query strings handled above.
                        sPageIndex = Request.QueryString["amp;page"];
                    }
                    string sAnnIndex = Request.QueryString["annIndex"];
                    if (sAnnIndex == null)
                    {
                        sAnnIndex = Request.QueryString["amp;annIndex"];
                    }
                    //get the document info object... we'll need the page below...
                    int nPageIndex = int.Parse(sPageIndex);
                    int nAnnIndex = int.Parse(sAnnIndex);
                    DocumentInfo docInfo = (DocumentInfo)wlConn.OpenEntries.GetEntry(
                        docid, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                    //get the all the DocumentPageInfo objects for this document, if these pages
                    //aren't in the cache, they'll be queried and stored now
                    DocumentPageCache dpi = wlConn.PageCache.GetPages(wlConn, docid, OpenOption.UseCached);
                    // A page number greater than the document's page count is rejected before the
                    // page is read.
                    if (nPageIndex > dpi.GetPageCount())
                    {
                        errMsg = String.Format("Attachment download failed. Page exceeds index. Page Requested = {0}", nPageIndex);
                        WLSession.SetErrorMessage(Session, errMsg);
                        throw new Exception(errMsg);
                    }
                    //get the actual page object
                    PageInfo currPage = dpi.GetPage(nPageIndex).LFPageInfo;
                    //get the PageAnnotationCollection object
                    ICollection<AnnotationBase> annColl = currPage.GetAnnotations();
                    // The index is 1-based and counts only attachment annotations, so annIndex 2
                    // picks the second attachment and skips notes and other types. An index of 0,
                    // a negative index or one past the last attachment never matches and ends in
                    // the error below.
                    int attachmentCount = 0;
                    Obnevio.RepositoryAccess.AttachmentAnnotation curAnnotation = null;
                    foreach (AnnotationBase currAnn in annColl)
                    {
                        if (currAnn.AnnotationType == AnnotationType.Attachment)
                        {
                            attachmentCount++;
                            if (attachmentCount == nAnnIndex)
                            {
                                curAnnotation = (Obnevio.RepositoryAccess.AttachmentAnnotation)currAnn;
                                break;
                            }
                        }
                    }
                    if (curAnnotation == null)
                    {
                        errMsg = String.Format("Attachment download failed. Annotation exceeds index. Annotation Index Requested = {0}", nAnnIndex);
                        WLSession.SetErrorMessage(Session, errMsg);
                        throw new Exception(errMsg);
                    }

                    attachmentStream = curAnnotation.GetAttachmentReader();
                    if (attachmentStream == null)
                    {
                        Internationalizer i18n_strings = new Internationalizer();
                        i18n_strings.LoadStrings();
                        errMsg = String.Format(i18n_strings.GetString("STR_NO_ATTACHMENT_DATA_PROMPT"), new object[0]);
                        WLSession.SetErrorMessage(Session, errMsg);
                        throw new Exception(errMsg);
                    }
                    // The headers come from the annotation's stored MIME type and file name, and
                    // they replace any contenttype or disposition values passed in the query
                    // string.
                    contentType = curAnnotation.MimeType;
                    disposition = Util.StringExtensions.GetContentDispositionString(curAnnotation.FileName, Request.Browser, false);

                    string searchId = null;
                    if (Request.QueryString["searchid"] != null)
                    {
                        searchId = Request.QueryString["searchid"];
                    }
                }

                if (attachmentStream != null)
                {
                    //setting the response header allows for the browser to see the file in
                    //text or in the appropriate application prompting the user to save the file
                    //if the content type cannot be understood

                    //the content disposition is required as well in order to prompt the user
                    if (contentType != null)
                    {
                        Response.AddHeader("Content-Type", contentType);
                    }

                    if (disposition != null)
                    {
                        Response.AddHeader("Content-Disposition", disposition);
                    }

                    // The using block disposes the attachment stream after it is written, even if
                    // writing throws.
                    using (attachmentStream)
                    {
                        Util.HttpResponseHelper.WriteStreamToResponse(attachmentStream, Response, 1048576);
                    }
                }

            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception Err)
            {
                // Write to error.log
                Logger.WriteLogEntry(Err, WLLogLevel.Error);
                // Remote clients are sent to the error page, while local requests see the raw
                // exception message in the response.
                if (!Request.IsLocal)
                {
                    Server.Transfer("Error.aspx");
                }
                else
                {
                    Response.Write(Err.Message);
                }
            }

        }
    }

}
