using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.SessionState;
using System.Web.Script.Serialization;

using Obnevio.RepositoryAccess;
using LFTimespanUtil = Web.Util.TimeSpan;
using WebLinkCommon;
using WLConfigUtility;
using WLConfigUtility.Extensions;
using Web.Util;
namespace WebLinkControls
{
    /// <summary>
    /// Handles the Annotations.js request
    /// </summary>
    internal class AnnotationsInfoHandler : DocumentDataHandler
    {
        string m_repository;
        private int m_docId;
        private int m_pageNum;
        private int m_dbid;
        private int m_rotation;
        /// <summary>
        /// Reads the document, page and optional rotation from the query string and writes
        /// the annotation data of that page as JSON.
        /// </summary>
        protected override void ProcessRequest(HttpRequest Request, HttpResponse Response,
            HttpSessionState Session, HttpServerUtility Server)
        {
            try
            {
                m_repository = Request.QueryString["repo"];
                // A missing or non-numeric "i", "p" or "dbid" throws here, and the catch below
                // answers with status 500 and no body.
                m_docId = int.Parse(Request.QueryString["i"]);
                m_pageNum = int.Parse(Request.QueryString["p"]);
                m_dbid = int.Parse(Request.QueryString["dbid"]);

                WLConnection wlConn = WLConnectionManager.GetConnectionHelper(Session, WLConnectionManager.VDirNameFromRequest(Request), m_repository);
                //get the document object
                DocumentInfo m_docInfo = Document.GetDocumentInfo(m_docId, wlConn.Session);
                PageInfo currPageInfo = m_docInfo.GetPageInfo(m_pageNum);

                // The page's stored rotation is the default. A valid "ro" value replaces it only
                // for this response and never changes the page.
                m_rotation = currPageInfo.ImageRotationAngle;

                // The rotation query string parameter will be used to override the rotation only if the supplied value is one of 
                // the following (i.e. 0, 90, 180, 270). Negative values are shifted by 360 first.
                if (!string.IsNullOrEmpty(Request.QueryString["ro"]))
                {
                    int queryStringRotation = 0;
                    if (int.TryParse(Request.QueryString["ro"], out queryStringRotation))
                    {
                        // Only one shift is applied, so -90 becomes 270, but -450 stays at -90 and
                        // is rejected below.
                        if (queryStringRotation < 0)
                            queryStringRotation += 360;

                        switch (queryStringRotation)
                        {
                            case 0:
                            case 90:
                            case 180:
                            case 270:
                                m_rotation = queryStringRotation;
                                break;
                            default:
                                // An unsupported angle ends the whole request with a 500. It does
                                // not fall back to the stored rotation, and this guarantees that
                                // GetAnnPosition only receives 0, 90, 180 or 270.
                                throw new Exception("Rotation not supported");
                        } 
                    }
                }


                // non reusable handler, so just call the method directly here
                Dictionary<string, object> pageInfo = GetDataByPage(currPageInfo, m_docId, m_pageNum,
                    m_dbid, wlConn.Name, m_rotation);

                //values are serialized as a collection, the key/value pairs are added to an anonymous type at the client and
                //accessed via their key name
                JavaScriptSerializer Serializer = new JavaScriptSerializer();

                // The body is a bare JSON object served as a script type, because the client loads
                // it as the Annotations.js request.
                Response.ContentType = "application/javascript";
                Response.Write(Serializer.Serialize(pageInfo));
            }
            catch (Exception Err)
            {
                // Write to error.log
                WLConfigUtility.Logger.WriteLogEntry(Err, WLLogLevel.Error);

                // send this error to the client
                Response.StatusCode = 500;
            }
        }

        #region Get methods, call from handler and Ann control

        /// <summary>
        /// Gets a dictionary of collections of annotation info
        /// </summary>
        /// <remarks>
        /// Values in each collection are serialized into the final page by JSON serializer.
        /// Usually this collection is passed to the JSON serializer, and written/returned
        /// as part of a .js file response
        /// If not handling a page with annotations, the page param can be null
        /// </remarks>
        public static Dictionary<string, object> GetDataByPage(PageInfo page, int docid, int pagenum, int dbid, string repository, int rotation)
        {
            Dictionary<string, object> collections = new Dictionary<string, object>();
            // A null page yields an empty dictionary, so the client must accept a response with
            // none of the four keys.
            if (page != null)
            {
                // Each collector calls GetAnnotations on its own. All four must see the same
                // annotations in the same order so the attachment and note indexes agree.
                collections.Add("Attachments", ProcessAttachments(page, docid, pagenum, dbid, repository, rotation));
                collections.Add("StickyNotes", ProcessStickyNotes(page, rotation));
                collections.Add("DocumentInfo", GetDocumentInfo(page, docid, pagenum, dbid, repository));
                collections.Add("AnnCtrlInnerHTML", GetAnnControlInnerHTML(page, docid, pagenum, dbid, repository));
            }
            return collections;
        }

        public static string GetAnnControlInnerHTML(PageInfo page, int docid, int pagenum, int dbid, string repository)
        {
            return AnnotationsDisplay.GetAnnInnerHTML(dbid, page, false);
        }

        /// <summary>
        /// This function takes the dimensions in pixels and returns them in the culture's unit of measure.
        /// </summary>
        /// <param name="pageInfo"></param>
        /// <returns></returns>
        private static string[] GetImagePhysicalDims(PageInfo pageInfo)
        {
            double width = 0.00;
            double height = 0.00;

            Util.PhysicalUnit unit = Util.PhysicalUnit.GetCurrentCultureUnit();
            string[] dimensions = new string[] { string.Empty, string.Empty, string.Empty };
            // A zero size or resolution leaves width and height at 0.0, so the strings become "0
            // unit" and no division by a zero resolution happens.
            if (pageInfo.ImageWidth != 0 && pageInfo.ImageHeight != 0 && pageInfo.ImageXResolution != 0 && pageInfo.ImageYResolution != 0)
            {
               unit.GetDimensions(pageInfo, out width, out height);
            }

            Internationalizer i18n_strings = new Internationalizer();
            i18n_strings.LoadStrings();
            
            // The values are formatted with the current culture, so the decimal separator follows
            // the server's culture.
            dimensions[0] = string.Format("{0} {1}", height, unit.GetUnitString(i18n_strings)); //Height first, we are printing this on top.
            dimensions[1] = string.Format("{0} {1}", width, unit.GetUnitString(i18n_strings));
            // The page's stored rotation is used here, not a query string override, so the swapped
            // order follows the stored angle only.
            if (pageInfo.ImageRotationAngle == 90 || pageInfo.ImageRotationAngle == 270) //invert the numbers!
            {
                string temp; temp = dimensions[0];
                dimensions[0] = dimensions[1];
                dimensions[1] = temp;
            }
            // The third element is the localized text the client puts between the two dimensions.
            dimensions[2] = i18n_strings.GetString("STR_DIM_SEPARATOR");

            return dimensions;
        }

        private static Dictionary<string, object> GetDocumentInfo(PageInfo page, int docid, int pagenum, int dbid, string repository)
        {
            Dictionary<string, object> docInfo = new Dictionary<string, object>();
            docInfo.Add("PageNum", pagenum);
            docInfo.Add("DocId", docid);
            docInfo.Add("Repository", repository);
            docInfo.Add("DBID", dbid);
            // With no image data, the size fields are sent as strings "0" rather than numbers, so
            // the client must accept both types.
            if (page.ImageDataSize > 0)
            {
                docInfo.Add("ImageWidth", page.ImageWidth);
                docInfo.Add("ImageHeight", page.ImageHeight);
                docInfo.Add("ImageXDpi", page.ImageXResolution);
                docInfo.Add("ImageYDpi", page.ImageYResolution);
                docInfo.Add("HasImage", true);
                docInfo.Add("PagePhysSizes", GetImagePhysicalDims(page));
            }
            else
            {
                docInfo.Add("ImageWidth", "0");
                docInfo.Add("ImageHeight", "0");
                docInfo.Add("ImageXDpi", "0");
                docInfo.Add("ImageYDpi", "0");
                docInfo.Add("HasImage", false);
                Internationalizer i18n_strings = new Internationalizer();
                i18n_strings.LoadStrings();
                string[] dummyHW = new string[3] { "0", "0", i18n_strings.GetString("STR_DIM_SEPARATOR") };
                docInfo.Add("PagePhysSizes", dummyHW);
            }

            //Loop through the annotations checking for attachments and notes and 
            //setting the local values to true if we encounter them.
            bool hasAnnLayer = false;
            // This becomes true as soon as any annotation exists, so it always equals hasAnn.
            bool hasAnnBitmap = false;
            ICollection<AnnotationBase> annCollection = page.GetAnnotations();
            bool hasAnn = annCollection.Count > 0;
            foreach (AnnotationBase currAnn in annCollection)
            {
                hasAnnBitmap = true;
                if (currAnn.AnnotationType.Equals(AnnotationType.Note) || currAnn.AnnotationType.Equals(AnnotationType.Attachment))
                {
                    hasAnnLayer = true;
                    // The loop stops at the first note or attachment, which is enough because only
                    // the flags are needed.
                    break;
                }
            }
            docInfo.Add("HasAnn", hasAnn);
            docInfo.Add("HasAnnLayer", hasAnnLayer);
            docInfo.Add("HasAnnImage", hasAnnBitmap);
            return docInfo;
        }

        /// <summary>
        /// Creates serialized objects for the attachments
        /// </summary>
        /// <param name="curPage">Current page</param>
        /// <param name="docId">Doc id</param>
        /// <param name="pageNum">Page number</param>
        /// <param name="dbid"></param>
        /// <param name="repository"></param>
        /// <returns>Array containing the serialized objects</returns>
        private static Dictionary<string,object>[] ProcessAttachments(PageInfo curPage, int docId, int pageNum, int dbid, string repository, int rotation)
        {
            List<Dictionary<string,object>> Annotations = new List<Dictionary<string,object>>();
            ICollection<AnnotationBase> annColl = curPage.GetAnnotations();
            int attachmentCount = 0;

            foreach (AnnotationBase curAnnotation in annColl)
            {
                if (curAnnotation.AnnotationType == AnnotationType.Attachment)
                {
                    // This index counts attachments only, starting at 1. AttachmentFileHandler
                    // counts in the same way to find the attachment for a download link, so both
                    // must skip non-attachments in the same order.
                    attachmentCount++;
                    Obnevio.RepositoryAccess.AttachmentAnnotation currAnn = (Obnevio.RepositoryAccess.AttachmentAnnotation)curAnnotation;
                    Dictionary<string, object> attCollection = new Dictionary<string, object>();

                    //the serializer takes the key and value and serializes them, the final serialized value
                    //can be accessed via the key name, making it a collection of name-value pairs
                    attCollection.Add("AnnIndex", attachmentCount.ToString());
                    attCollection.Add("AnnID", currAnn.ItemId.ToString());
                    attCollection.Add("AnnCreator", AccountNameCache.Lookup(currAnn.Creator, curPage.Session));
                    attCollection.Add("AnnCreated", currAnn.Created.ToString());
                    attCollection.Add("AnnModified", currAnn.LastModified.ToString());
                    attCollection.Add("AnnComments", currAnn.Comment);
                    attCollection.Add("AnnFileName", currAnn.FileName);
                    attCollection.Add("AnnFileSize", PrettyPrintFileSize(currAnn.AttachmentLength));
                    attCollection.Add("AnnFileSizeRaw", currAnn.AttachmentLength.ToString());
                    attCollection.Add("AnnLinkRef",
                        System.Web.VirtualPathUtility.ToAbsolute(GetAttachmentUrl(docId, pageNum, attachmentCount, WLConnectionManager.CloudMode ? "repo=" + Uri.EscapeDataString(repository) : "dbid=" + dbid)));

                    // Need to convert the position to be on reference to the Top Left Corner
                    Pair<int, int> displayPosition = GetAnnPosition(curPage, currAnn.Position.X, currAnn.Position.Y, rotation);

                    attCollection.Add("displayX", displayPosition.First);
                    attCollection.Add("displayY", displayPosition.Second);

                    Annotations.Add(attCollection);
                }
            }
            return Annotations.ToArray();
        }

        /// <summary>
        /// Calculates the x,y coordinate for an annotation 
        /// such that the position on reference to the Top Left Corner
        /// </summary>
        /// <param name="pageInfo"> The page</param>
        /// <param name="xPos">Relative to Bottom-Left xPos of the annotation</param>
        /// <param name="yPos">Relative to Bottom-Left yPos of the annotation</param>
        /// <param name="Rotation">The current rotation (must be 0, 90, 180, 270)</param>
        /// <returns> Pair of integers where First value is the display X of the annotation and Second value is the display Y of the annotation. Display X and Y are on reference to the Top-Left Corner</returns>
        /// <remarks>
        /// The validity of the the current rotation parameter is expected to be validated before you call this function.
        /// </remarks>
        private static Pair<int,int> GetAnnPosition(PageInfo pageInfo, int xPos, int yPos, int rotation)
        {
            int height = pageInfo.ImageHeight;
            int width = pageInfo.ImageWidth;
            int displayX = 0;
            int displayY = 0;

            // A ratio of Y to X resolution. For example, 200 by 100 dpi gives 2.0 and 100 by 200
            // dpi gives 0.5. A zero X resolution gives infinity or NaN instead of throwing.
            double resolutionRatio = (double)pageInfo.ImageYResolution / (double)pageInfo.ImageXResolution;


            if (resolutionRatio >= 1)
            {
                switch (rotation)
                {
                    case 90:
                        // For 90 degrees the axes swap and y is measured from the image height.
                        // For example, with height 1000, y 100 and ratio 2, displayX = 1000 - 200
                        // = 800 and displayY = 2·x.
                        displayX = height - ((int)(yPos * resolutionRatio));
                        displayY = ((int)(xPos * resolutionRatio));
                        break;
                    case 180:
                        // The ratio multiplies (width - xPos) as a whole. For example, width 500,
                        // x 100 and ratio 2 give 800.
                        displayX = ((int)((width - xPos) * resolutionRatio));
                        displayY = height - ((int)(yPos * resolutionRatio));
                        break;
                    case 270:
                        displayX = ((int)(yPos * resolutionRatio));
                        displayY = ((int)((width - xPos) * resolutionRatio));
                        break;
                    default:
                        displayX = ((int)(xPos * resolutionRatio));
                        displayY = ((int)(yPos * resolutionRatio));
                        break;
                }
            }
            else if (resolutionRatio < 1)
            {
                // The 90 and 180 cases scale y down and back up by the ratio, giving height/ratio
                // - y. For example, height 1000, y 100 and ratio 0.5 give 1900. The 0 and 270
                // cases use the raw coordinates.
                switch (rotation)
                {
                    case 90:
                        displayX = (int)((height - (yPos * resolutionRatio)) * (1 / resolutionRatio));
                        displayY = xPos;
                        break;
                    case 180:
                        displayX = width - xPos;
                        displayY = (int)((height - (yPos * resolutionRatio)) * (1 / resolutionRatio));
                        break;
                    case 270:
                        displayX = yPos;
                        displayY = width - xPos;
                        break;
                    default:
                        displayX = xPos;
                        displayY = yPos;
                        break;
                }
            }

            return new Pair<int, int>(displayX, displayY);
        }

        /// <summary>
        /// Creates serialized objects for the sticky notes
        /// </summary>
        /// <param name="curPage">Current page info</param>
        /// <param name="rotation">Current rotation</param>
        /// <returns>Array containing the serialized objects</returns>
        private static Dictionary<string,object>[] ProcessStickyNotes(PageInfo curPage, int rotation)
        {
            List<Dictionary<string,object>> Annotations = new List<Dictionary<string,object>>();
            ICollection<AnnotationBase> annColl = curPage.GetAnnotations();
            int noteCount = 0;
            foreach (AnnotationBase curAnnotation in annColl)
            {
                if (curAnnotation.AnnotationType == AnnotationType.Note)
                    {
                    noteCount++;
                    NoteAnnotation currAnn = (NoteAnnotation)curAnnotation;
                    Dictionary<string, object> noteCollection = new Dictionary<string, object>();
                    noteCollection.Add("AnnType", currAnn.AnnotationType.ToString("G"));
                    noteCollection.Add("AnnID", currAnn.ItemId.ToString());
                    noteCollection.Add("AnnIndex", noteCount.ToString());
                    noteCollection.Add("AnnCreator", AccountNameCache.Lookup(currAnn.Creator, curPage.Session));
                    noteCollection.Add("AnnCreated", currAnn.Created.ToString());
                    noteCollection.Add("AnnModified", currAnn.LastModified.ToString());
                    noteCollection.Add("AnnComments", currAnn.Comment);
                    noteCollection.Add("AnnCurrentText", currAnn.Text);
                    // The color is sent as a BGR value of at least six hexadecimal digits, not as
                    // RGB.
                    uint ColorBytes = (uint)currAnn.Color.ToBgr();
                    noteCollection.Add("AnnColor", ColorBytes.ToString("X6"));

                    // Need to convert the position to be on reference to the Top Left Corner
                    Pair<int, int> displayPosition = GetAnnPosition(curPage, currAnn.Position.X, currAnn.Position.Y, rotation);
                    noteCollection.Add("displayX", displayPosition.First);
                    noteCollection.Add("displayY", displayPosition.Second);

                    //make sure the history object is not null and that there are items in the collection
                    //only show history when there's a revision of the note
                    IList<NoteHistoryRecord> hist = currAnn.GetHistory();
                    // A null or empty history is both sent as a null "Revisions" value, so the
                    // client sees one shape for "no revisions".
                    if (hist == null || hist.Count == 0)
                    {
                        noteCollection.Add("Revisions", null);
                    }
                    else if (hist.Count > 0)
                    {
                        //create a collection of history child collections
                        List<Dictionary<string, object>> history = new List<Dictionary<string, object>>();
                        //go through the history collection and serialize the objects
                        for (int ci = 0; ci < hist.Count; ci++)
                        {
                            Dictionary<string, object> histCollection = new Dictionary<string, object>();
                            NoteHistoryRecord histData = hist[ci];
                            // Each revision has its own account lookup, so a long history causes
                            // one lookup per record.
                            histCollection.Add("User", AccountNameCache.Lookup(histData.User.ToSid(), curPage.Session));
                            histCollection.Add("Modified", histData.ModificationDate.ToString());
                            histCollection.Add("Text", histData.Text);
                            history.Add(histCollection);
                        }
                        //add the collection to the page
                        noteCollection.Add("Revisions", history.ToArray());
                    }
                    Annotations.Add(noteCollection);
                }
            }
            return Annotations.ToArray();
        }
        #endregion

        #region helpers
        private static string GetAttachmentUrl(int docid, int pageIndex, int annIndex, string dbOrRepoParam)
        {          
            // For example, document 12, page 3 and attachment 2 with "dbid=1" give
            // "~/doc/12/Attachment3-2.aspx?dbid=1".
            string attachmentUrl = string.Format("~/doc/{1}/Attachment{2}-{3}.aspx?{0}", dbOrRepoParam, docid, pageIndex, annIndex);
            return attachmentUrl;
        }

        private static string PrettyPrintFileSize(long size)
        {
            if (size == 0)
                return "0B";
            string[] sizestrings = new string[6] { " ", "B", "KB", "MB", "GB", "TB" };
            // This gives the unit index from 1 to 5 into sizestrings. Index 0 is never used, and
            // sizes of a thousand terabytes or more go past the array.
            int pow = (int)Math.Floor(Math.Log(size, 1024)) + 1;
            double sizeNew = size / Math.Pow(1024, pow - 1);
            // These steps round to three significant digits. For example, 1,234,567 bytes becomes
            // 1.177... MB, which gives power 0, rounds to 1.18 and prints "1.18MB".
            int power = (int)Math.Floor(Math.Log(sizeNew, 10));
            double sizeNewer = sizeNew / Math.Pow(10, power);
            double roundsize = Math.Round(sizeNewer * 100) / 100;
            double fsize = roundsize * Math.Pow(10, power);
            return String.Format("{0}{1}", fsize, sizestrings[pow]);
        }
        #endregion

    }
}
