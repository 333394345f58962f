/*
 * Serves the document viewer's web methods: repository name lookup, document and page metadata,
 * search-hit highlight rectangles, annotations, page text, e-mail previews, PDF conversion
 * progress and viewer settings. Most methods first get a WLConnection for the repository, open the
 * entry and its DocumentPageCache, then copy fields into plain result objects. Highlight
 * rectangles pass through a chain of static helpers: word locations are filtered by text position,
 * scaled for unequal resolutions and merged into runs. E-mail previews read the electronic file
 * into memory, parse it as .msg or .eml, and clean the body text into HTML. Many methods log a
 * failure and return whatever they had built so far instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.SessionState;
using Obnevio.RepositoryAccess;
using System.IO;
using WebLinkControls.HttpHandlers;
using WebLinkCommon;
using Obnevio.RepositoryAccess.Common;
using WebLinkControls.Media;
using System.Globalization;
using Util;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// Holds no instance state; the only fields are the static regular expressions used by
    /// CleanupBodyText, so each web method builds its connection and results afresh on every call.
    /// </summary>
    internal class DocumentService : BaseIHttpHandlerClass
    {
        [WLWebMethod]
        public string GetRepoNameByDbid(string dbid)
        {
            try
            {
                // Resolves the name from the virtual directory of the current request together
                // with the given dbid; a null or empty result falls back to the repository of the
                // session's connection.
                string deprecatedRepoName = WLConnectionManager.RepoNameFromDbid(WLConnectionManager.VDirNameFromRequest(HttpContext.Current.Request), dbid);
                if (string.IsNullOrEmpty(deprecatedRepoName))
                {
                    deprecatedRepoName = GetRepoName();
                }
                return deprecatedRepoName;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        
        [WLWebMethod]
        public string GetRepoName()
        {
            // Uses the connection held for the current session and request rather than
            // GetConnection(repoName), so the answer is whichever repository that connection is
            // registered to.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
            RepositoryRegistration reposReg = conn.Session.Repository;
            return reposReg.Name;
        }
        
        /// <summary>
        /// Gets the basic document info (name,pages,mime type)
        /// </summary>
        /// <returns>the basic document info</returns>
        [WLWebMethod]
        public BasicDocumentInfo GetBasicDocumentInfo(string repoName, int entryId)
        {
            // id is set before the try so even a failed lookup returns an object carrying the
            // requested entry id; the other fields keep their defaults or partial values when an
            // exception is logged below.
            BasicDocumentInfo info = new BasicDocumentInfo();
            info.id = entryId;
            try
            {
                WLConnection conn = GetConnection(repoName);
                // DiscardCached forces a fresh read of the entry, while the page cache lookup
                // below may reuse cached pages.
                EntryInfo docInfo = conn.OpenEntries.OpenEntry(entryId, OpenOption.DiscardCached);
                
                info.metadata = FolderListingService.GetMetadataHelper(conn, docInfo);

                info.name = docInfo.Name;
                info.pageCount = ((DocumentInfo)docInfo).PageCount;
                // When EntryType casts to -1 the entry is read as a shortcut and its target type
                // is reported; otherwise the entry's own type is used.
                info.targetType = ((int)docInfo.EntryType == -1) ? ((ShortcutInfo)docInfo).TargetType : docInfo.EntryType;
                // The class string always ends with a space, followed by the extension when there
                // is one, for example "EntryImage Document pdf", or "EntryImage Document " with no
                // extension.
                info.iconClass = "EntryImage Document " + (!String.IsNullOrEmpty(((DocumentInfo)docInfo).Extension) ? ((DocumentInfo)docInfo).Extension : "");
                //add these to the DocumentPageInfos array
                List<DocumentPageInfo> pageInfos = new List<DocumentPageInfo>();
                // The null at index 0 lets the array be indexed by page number: a three-page
                // document yields four slots, with pages 1 to 3 at indexes 1 to 3.
                pageInfos.Add(null);            // add place holder for page 0

                DocumentPageCache pages = conn.PageCache.GetPages(conn, entryId, OpenOption.UseCached);

                for (int i = 1; i <= pages.GetPageCount(); i++)
                {
                    WLPageInfo wlPageInfo = pages.GetPage(i);
                    DocumentPageInfo docPageInfo = new DocumentPageInfo();
                    docPageInfo.pageNum = i;
                    docPageInfo.imageHeight = wlPageInfo.ImageHeight;
                    docPageInfo.imageWidth = wlPageInfo.ImageWidth;
                    docPageInfo.xdpi = wlPageInfo.LFPageInfo.ImageXResolution;
                    docPageInfo.ydpi = wlPageInfo.LFPageInfo.ImageYResolution;
                    docPageInfo.rotation = GetRotationInDegrees(wlPageInfo.LFPageInfo.ImageRotation);
                    docPageInfo.empty = !wlPageInfo.LFPageInfo.HasImage;
                    // hasImagedPages turns true as soon as any page has an image and is never
                    // reset, so it reports whether at least one page is imaged.
                    if (wlPageInfo.LFPageInfo.HasImage)
                        info.hasImagedPages = true;
                    docPageInfo.pageId = wlPageInfo.LFPageInfo.PageId;
                    pageInfos.Add(docPageInfo);
                }

                info.pageInfos = pageInfos.ToArray();

                if (((DocumentInfo)docInfo).IsElectronicDocument)
                {
                    info.extension = ((DocumentInfo)docInfo).Extension;
                    // The download link is built from the connection's database or repository
                    // parameter, the entry id, name and extension, then normalized below into a
                    // path without a leading "~" or "/".
                    info.edocUrl = Util.UrlHelper.GetEfileDownloadLink(conn.DbOrRepoParam, info.id, info.name,
                         ((DocumentInfo)docInfo).Extension);

                    // Remove relative path option for WebLinkWeb
                    if (info.edocUrl.StartsWith("~"))
                    {
                        // Substring(2) drops the "~" and the character after it, so "~/edoc/x"
                        // becomes "edoc/x"; the next check then strips a single leading "/" when
                        // one is left, so "/edoc/x" also ends as "edoc/x".
                        info.edocUrl = info.edocUrl.Substring(2);
                    }

                    if (info.edocUrl.StartsWith("/"))
                    {
                        info.edocUrl = info.edocUrl.Substring(1);
                    }

                    // A streaming URL is offered only when the request's settings allow streaming
                    // and the extension maps to a media MIME type; otherwise mediaHandlerUrl stays
                    // unset.
                    if (GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request))
                    {
                        info.mediaMimeType = MediaHelper.GetMediaMimeType(info.extension);

                        if (!string.IsNullOrEmpty(info.mediaMimeType))
                        {
                            // The current tick count is added to the query string so each call
                            // produces a distinct URL.
                            info.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", entryId,
                                DateTime.Now.Ticks, conn.DbOrRepoParam);
                        }
                    }
                }
                
                // ParentId is read in its own try so a failure there leaves parentId at its
                // default without discarding the fields already filled.
                try
                {
                    info.parentId = docInfo.ParentId;
                } catch (Exception) { }
                
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            
            return info;
        }
        
        /// <summary>
        /// Gets context hit info by calling SearchService's GetContextHitListing
        /// </summary>
        /// <returns>context search info</returns>
        [WLWebMethod]
        public ContextHitListingDatum GetContextHitListing(string repoName, int entryId, int count, int start, string search)
        {
            try
            {
                WLConnection conn = GetConnection(repoName);
                // Arguments are reordered for the search helper, which takes search before count
                // and start.
                return SearchService.GetContextHitListing(conn, entryId, search, count, start);
            }
            catch (Exception ex)
            {
                // The failure is logged at INFO level and then rethrown to the caller.
                Logger.WriteLogEntry(ex, WLLogLevel.INFO);
                throw ex;
            }
        }
        
        [WLWebMethod]
        public RectangleInfo[][] GetCoveredWordsByStartEndEx(string repoName, TextRangeInfo[] rangeInfos)
        {
                try
                {
                    WLConnection conn = GetConnection(repoName);
                    DocumentPageCache docPages = null;
                    // The result runs parallel to rangeInfos: entry i holds the merged rectangles
                    // for range i, or null when range i is null.
                    List<RectangleInfo[]> rectArrayList = new List<RectangleInfo[]>(rangeInfos.Length);
                    for (int i = 0; i < rangeInfos.Length; i++)
                    {
                        TextRangeInfo rangeInfo = rangeInfos[i];
                        PageInfo page;
                        if (rangeInfo == null)
                        {
                            rectArrayList.Add(null);
                        }
                        else
                        {
                            // Page data is reloaded only when the document id differs from the
                            // last loaded one, so consecutive ranges on the same document share
                            // one page cache lookup.
                            if (docPages == null || docPages.GetDocID() != rangeInfo.docID)
                                docPages = conn.PageCache.GetPages(conn, rangeInfo.docID);
                            page = docPages.GetPage(rangeInfo.pageNum).LFPageInfo;

                            List<WordLocationInfo> wordLocations = conn.WordLocationCache.GetWordLocations(page);
                            // Word rectangles touching the range are scaled for display resolution
                            // and then joined into runs with an x threshold of 31, a y threshold
                            // of 11 and growth along both axes.
                            List<LfRectangle> rects = GetRectsFromStartEnd(wordLocations, rangeInfo.startPos, rangeInfo.endPos);
                            RectangleInfo[] rectArr = rects.Select<LfRectangle, RectangleInfo>(rect =>
                            {
                                return ConvertDisplayDPI(page, rect);
                            }).ToArray<RectangleInfo>();
                            
                            rectArrayList.Add(JoinRects(rectArr, 31, 11, (int)page.ImageRotation,true).ToArray());
                        }
                    }
                    return rectArrayList.ToArray();
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.FATAL);
                    throw;
                }
        }

        /// <summary>
        /// Returns the rectangles of words whose start or end position falls between start and end
        /// - 1 inclusive; entries with a null word are skipped. For start 10 and end 20, a word at
        /// positions 18 to 23 is included because 18 is in range, while one at 20 to 25 is not.
        /// </summary>
        public static List<LfRectangle> GetRectsFromStartEnd(List<WordLocationInfo> wordLocations, int start, int end)
        {
            List<LfRectangle> rects = new List<LfRectangle>();
            foreach (WordLocationInfo info in wordLocations)
            {
                if (info.word != null)
                {
                    if ((((info.word.StartPosition >= start) && (info.word.StartPosition <= (end - 1))) || ((info.word.EndPosition >= start) && (info.word.EndPosition <= (end - 1)))))
                        rects.Add(info.rect);
                }
            }
            return rects;
        }
        /// <summary>
        /// Copies the four edges of an LfRectangle into a new RectangleInfo.
        /// </summary>
        public static RectangleInfo GetRectangleInfo(LfRectangle rect)
        {
            RectangleInfo info = new RectangleInfo();
            info.Top = rect.Top;
            info.Bottom = rect.Bottom;
            info.Left = rect.Left;
            info.Right = rect.Right;
            return info;
        }
        public static RectangleInfo ConvertDisplayDPI(PageInfo page, LfRectangle rect)
        {
            RectangleInfo rectInfo = GetRectangleInfo(rect);
            return ConvertDisplayDPI(page, rectInfo);
        }
        /// <summary>
        /// When the vertical resolution exceeds the horizontal one, every edge is scaled by
        /// dpiy/dpix, multiplying before the integer division; otherwise an unchanged copy is
        /// returned. Here x holds the height and y the width. For dpix 200, dpiy 400 and Top 10,
        /// Bottom 30, Left 5, Right 25 the result is Top 20, Bottom 20*2+20 = 60, Left 10, Right
        /// 20*2+10 = 50.
        /// </summary>
        public static RectangleInfo ConvertDisplayDPI(PageInfo page, RectangleInfo rect)
        {
            RectangleInfo temp = new RectangleInfo();
            int x = Math.Abs(rect.Bottom - rect.Top);
            int y = Math.Abs(rect.Right - rect.Left);
            temp.Top = rect.Top;
            temp.Bottom = rect.Bottom;
            temp.Left = rect.Left;
            temp.Right = rect.Right;
            int dpix = page.ImageXResolution;
            int dpiy = page.ImageYResolution;
            if (dpiy > dpix)
            {
                temp.Top = rect.Top * dpiy / dpix;
                temp.Bottom = x * dpiy / dpix + temp.Top;
                temp.Left = rect.Left * dpiy / dpix;
                temp.Right = y * dpiy / dpix + temp.Left;
            }
            return temp;
        }

        /// <summary>
        /// Merges rectangles into runs in input order, comparing each usable rectangle only with
        /// the most recently added result entry; rectangles with zero height or width are dropped.
        /// When rotation % 180 is 0, nXThresh is tested on Left and Right and nYThresh on Top and
        /// Bottom; otherwise the two axes swap. An empty list, or one holding only degenerate
        /// rectangles, yields an empty result.
        /// </summary>
        public static IList<RectangleInfo> JoinRects(IList<RectangleInfo> rectinfo, long nXThresh, long nYThresh, int rotation, bool bGrowAdjacent)
        {
            try
            {
                var result = new List<RectangleInfo>();

                int size = rectinfo.Count;
                if (size == 0)
                    return result;
                int iJoinedArrayIndex = 0;

                // GetWords can return degenerate rectangles
                int curIndex = 0;
                // Advances to the first rectangle with non-zero height and width, which seeds the
                // result; reaching the end first means nothing is usable.
                while (rectinfo[curIndex].Top - rectinfo[curIndex].Bottom == 0 || rectinfo[curIndex].Left - rectinfo[curIndex].Right == 0)
                {
                    ++curIndex;
                    // There could be no usable rectangles
                    if (curIndex == size)
                        return result;
                }

                if (curIndex < size)
                    result.Add(rectinfo[curIndex]);

                ++curIndex;
                for (; curIndex < size; ++curIndex)
                {
                    var curRect = rectinfo[curIndex];
                    if (curRect.Top - curRect.Bottom == 0 || curRect.Right - curRect.Left == 0)
                        continue;

                    // Only the latest joined rectangle is a merge candidate, so a rectangle that
                    // would fit an earlier run starts a new entry instead.
                    var matchRect = result[iJoinedArrayIndex];

                    bool bFoundXGap = false;

                    // On this axis the two are adjacent when the gap between one's right edge and
                    // the other's left edge, in either order, is at most nXThresh.
                    if (rotation % 180 == 0)
                    {
                        if (Math.Abs(curRect.Left - matchRect.Right) <= nXThresh)
                            bFoundXGap = true;

                        if (!bFoundXGap && (Math.Abs(curRect.Right - matchRect.Left) <= nXThresh))
                            bFoundXGap = true;
                    }
                    else
                    {
                        if (Math.Abs(curRect.Top - matchRect.Bottom) <= nXThresh)
                            bFoundXGap = true;
                        if (!bFoundXGap && (Math.Abs(curRect.Bottom - matchRect.Top) <= nXThresh))
                            bFoundXGap = true;
                    }

                    // If they are not adjacent, their extents still count as touching when an edge
                    // of curRect lies between matchRect's edges shifted by nXThresh.
                    if (rotation % 180 == 0)
                    {
                        if (!bFoundXGap && (((curRect.Left > (matchRect.Left + nXThresh)) && (curRect.Left < (matchRect.Right + nXThresh)))
                            || (((curRect.Right < (matchRect.Right + nXThresh))) && (curRect.Right > (matchRect.Left + nXThresh)))))
                            bFoundXGap = true;
                    }
                    else
                    {
                        if (!bFoundXGap && (((curRect.Top > (matchRect.Top + nXThresh)) && (curRect.Top < (matchRect.Bottom + nXThresh)))
                            || (((curRect.Bottom < (matchRect.Bottom + nXThresh))) && (curRect.Bottom > (matchRect.Top + nXThresh)))))
                            bFoundXGap = true;
                    }

                    bool bFoundYGap = false;
                    if (bFoundXGap)
                    {
                        if (rotation % 180 == 0)
                        {
                            // The rows line up when the tops or the bottoms differ by at most
                            // nYThresh; with nYThresh 11, tops at 10 and 20 pass.
                            bFoundYGap = Math.Abs(curRect.Top - matchRect.Top) <= nYThresh
                                || Math.Abs(curRect.Bottom - matchRect.Bottom) <= nYThresh;
                        }
                        else
                        {
                            bFoundYGap = Math.Abs(curRect.Left - matchRect.Left) <= nYThresh || Math.Abs(curRect.Right - matchRect.Right) <= nYThresh;
                        }
                    }
                    // With rotation 0 and thresholds 31 and 11: match Left 100, Right 150, Top 10,
                    // Bottom 30 and cur Left 170, Right 200, Top 12, Bottom 31 give a gap of 20
                    // and a top difference of 2, so the run grows to Left 100, Right 200, Top 10,
                    // Bottom 31. With cur Left 190 and Right 220 the gap is 40 and no overlap test
                    // passes, so cur starts a new entry.
                    if (bFoundXGap & bFoundYGap)
                    {
                        // Horizontal widening always happens for rotations where rotation % 180 is
                        // 0; bGrowAdjacent true makes both widening blocks run whatever the
                        // rotation.
                        if (rotation % 180 == 0 | bGrowAdjacent)
                        {
                            if (matchRect.Left > curRect.Left)
                                matchRect.Left = curRect.Left;
                            if (matchRect.Right < curRect.Right)
                                matchRect.Right = curRect.Right;
                        }
                        if ((rotation % 180 > 0) | bGrowAdjacent)
                        {
                            if (curRect.Top < matchRect.Top)
                                matchRect.Top = curRect.Top;
                            if (curRect.Bottom > matchRect.Bottom)
                                matchRect.Bottom = curRect.Bottom;
                        }
                    }
                    else
                    {
                        // The new entry becomes the comparison target for all following
                        // rectangles.
                        ++iJoinedArrayIndex;
                        result.Add(rectinfo[curIndex]);
                    }
                }
                return result;
            }
            catch (Exception ex)
            {
                // The failure is logged at FATAL level and rethrown.
                WLConfigUtility.Logger.WriteLogEntry(ex, WLLogLevel.FATAL);
                throw ex;
            }
        }
        /// <summary>
        /// Maps the three named PageRotation members to degrees; any other value, including no
        /// rotation, gives 0.
        /// </summary>
        private int GetRotationInDegrees(PageRotation ro)
        {
            if (ro == PageRotation.Ninety)
                return 90;
            if (ro == PageRotation.OneEighty)
                return 180;
            if (ro == PageRotation.TwoSeventy)
                return 270;
            return 0;
        }
 
        /// <summary>
        /// This function will return all of the annotations.
        /// </summary>
        [WLWebMethod]
        public AnnotationDisplayInfo[][] GetAllAnnotations(string repoName, int documentId)
        {
            // Entry i of the outer array holds the annotations of page i+1; unlike pageInfos in
            // GetBasicDocumentInfo there is no placeholder at index 0. If an exception occurs, the
            // pages gathered before it are returned.
            List<AnnotationDisplayInfo[]> annLists = new List<AnnotationDisplayInfo[]>();
            try
            {
            WLConnection conn = GetConnection(repoName);
            DocumentInfo di = (DocumentInfo) conn.OpenEntries.OpenEntry(documentId, OpenOption.UseCached);
            DocumentPageCache docpages = conn.PageCache.GetPages(conn, documentId);
            List<AnnotationReason> reasons = new List<AnnotationReason>();
            // Reasons are loaded only when ServerVersionNumber is at least 1030; below that the
            // list stays empty and highlight reasons are left unset.
            if (conn.Session.ServerVersionNumber >= 1030)
            {
                reasons = Annotation.GetAnnotationReasons(conn.Session).ToList();
            }
            int pageCount = docpages.GetPageCount();
            for (int i = 1; i <= pageCount; i++)
            {
                WLPageInfo pageInfo = docpages.GetPage(i);
                annLists.Add(this.GetAnnotationsForPage(conn, pageInfo.LFPageInfo, reasons));
            }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            return annLists.ToArray();
        }

        [WLWebMethod]
        public AnnotationDisplayInfo[] GetStickyNotesForPage(string repoName, int documentId, int pageNum)
        {
            List<AnnotationDisplayInfo> stickies = new List<AnnotationDisplayInfo>();
            try
            {
                WLConnection conn = GetConnection(repoName);
                DocumentInfo di = (DocumentInfo)conn.OpenEntries.OpenEntry(documentId, OpenOption.UseCached);
                DocumentPageCache docpages = conn.PageCache.GetPages(conn, documentId);
                WLPageInfo pageInfo = docpages.GetPage(pageNum);
                PageInfo page = pageInfo.LFPageInfo;

                ICollection<AnnotationBase> ancolT = page.GetAnnotations();
                int stickycount = 0;

                // Loop through the collection accumulating the sticky notes
                foreach (AnnotationBase anTemp in ancolT)
                {
                    if (anTemp.AnnotationType == AnnotationType.StickyNote)
                    {
                        stickycount++;
                        NoteAnnotation c = (NoteAnnotation)anTemp;
                        
                        AnnotationDisplayInfo displayInfo = new AnnotationDisplayInfo();
                         
                        // annTypeIndex numbers the sticky notes 1, 2, 3 in collection order, the
                        // same numbering noteCount produces in GetAnnotationsForPage.
                        displayInfo.annTypeIndex = stickycount;
                        
                        // This is a sticky note.  it has x/y position information.
                        displayInfo.annCurrentText = c.Text;
                        displayInfo.annPosX = c.Position.X;
                        displayInfo.annPosY = c.Position.Y;
                        // Must convert from LfColor to standard 8/8/8 bit RGB.
                        LfColor p = c.Color;
                        UInt32 lu32 = (UInt32) p.ToBgr();
                        // get the raw hex code and pad out the front to match the total length
                        displayInfo.annColor = lu32.ToString("X6");
                        stickies.Add(displayInfo);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            //Copy over the array from the List
            return stickies.ToArray<AnnotationDisplayInfo>();

        }

        [WLWebMethod]
        public EmailInfo GetEmailPreview(string repoName, int docId, int maxLength)
        {
            Dictionary<string, string> moreInfo = new Dictionary<string, string>();
            EmailInfo email = new EmailInfo();
            // Every text field starts as an empty string so callers get "" rather than null for
            // anything not filled, including on the early returns below.
            email.from = "";
            email.received = "";
            email.to = "";
            email.cc = "";
            email.subject = "";
            email.body = "";

            email.error = "";

            // 52428800 bytes is 50 × 1024 × 1024.
            const int MESSAGE_LIMIT = 52428800; // 50MB 

            try
            {
                WLConnection conn = GetConnection(repoName);
                Internationalizer intl = new Internationalizer();
                intl.LoadStrings();

                // FollowShortcut means that passing a shortcut's id previews the document it
                // points to.
                DocumentInfo dinfo = (DocumentInfo)conn.OpenEntries.GetEntry(docId, OpenOption.UseCached,
                    ShortcutOption.FollowShortcut);

                // The extension test is case-insensitive; only "msg" and "eml" pass, anything else
                // returns the localized not-an-email message.
                if (dinfo.Extension.ToLower() != "msg" && dinfo.Extension.ToLower() != "eml")
                {
                    email.error = intl.GetString("ERROR_NOT_AN_EMAIL");
                    return email;
                }

                // Checking the size here also keeps the int cast of ElecDocumentSize below within
                // range.
                if (dinfo.ElecDocumentSize > MESSAGE_LIMIT)
                {
                    email.error = intl.GetString("ERROR_EMAIL_TOO_LARGE");
                    return email;
                }

                string filename;
                using (ObnevioReadStream s = dinfo.ReadEdoc(out filename))
                {
                    // An empty stream returns the email with all fields empty and no error set.
                    if (s.Length == 0)
                    {
                        // Return empty data in case of corrupt documents, instead of
                        // return an error string.
                        return email;
                    }

                    // The MemoryStream is seekable and rewound to 0, which the .eml path needs
                    // because it copies the stream to a file and then seeks back to parse it.
                    using (MemoryStream ms = new MemoryStream((int)dinfo.ElecDocumentSize))
                    {
                        s.CopyTo(ms);
                        ms.Seek(0, SeekOrigin.Begin);
                        // At this point, the ObnevioReadStream may have an open ISession still attached,
                        // that will time out eventually. Manually close it to prevent that.
                        s.Close();
                        GetEmailPreviewHelper(repoName, ms, dinfo.Extension, maxLength, conn, ref email);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                // Any exception ends up in email.error as the exception message, leaving fields
                // filled before the failure in place.
                email.error = ex.Message;
            }

            return email;
        }

        /// <summary>
        /// Fills email from a stream positioned at its start: "msg" in any case is parsed as an
        /// Outlook message, any other extension as .eml. Content that looks corrupt sets
        /// email.error and returns with the other fields as they were. A maxLength of 0 or less
        /// disables truncation.
        /// </summary>
        public static void GetEmailPreviewHelper(string repoName, Stream emailStream, string extension, int maxLength,
            WLConnection conn, ref EmailInfo email)
        {
            Internationalizer intl = new Internationalizer();
            intl.LoadStrings();
            if (extension.ToLower() == "msg")
            {
                using (OutlookStorage.Message msg = new OutlookStorage.Message(emailStream,
                    new OutlookStorage.OutlookWebServiceSettings(conn.SettingsCache.GetUserSettings(conn))))
                {
                    //If no email properties were returned, we have a corrupt document
                    if (msg == null || msg.BodyText == null)
                    {
                        email.error = intl.GetString("ERROR_EMAIL_CORRUPT");
                        return;
                    }

                    // The received time is converted to the session's local time and formatted
                    // with the session's short date and short time patterns joined by a space.
                    SessionLocale sl = conn.Session.GetSessionLocale();

                    email.from = msg.From;
                    try
                    {
                        email.received = sl.FormatCustom(sl.ToLocalTime(msg.TimeReceived),
                        sl.ShortDatePattern + " " + sl.ShortTimePattern);
                    }
                    catch (NullReferenceException) // If the message has no time received
                    {
                        email.received = "";
                    }
                    
                    // Recipient display names are joined with ", ", as are the CC entries below.
                    email.to = string.Join(", ", msg.RecipientsDisplayName);

                    email.cc = string.Join(", ", msg.RecipientsCC);

                    email.subject = msg.Subject;

                    // Truncate preview to maxLength characters if necessary
                    string body = "";
                    // For maxLength 500 and a 1200-character body, the first 500 characters are
                    // kept and truncated is set to "1"; truncation happens before cleanup, so the
                    // limit counts raw characters.
                    if (maxLength > 0 && msg.BodyText.Length > maxLength)
                    {
                        body = msg.BodyText.Substring(0, maxLength);
                        email.truncated = "1";
                    }
                    else
                    {
                        body = msg.BodyText;
                    }

                    // CleanupBodyText HTML-encodes the text before MarkupURL runs, so only links
                    // added by MarkupURL appear as markup.
                    email.body = CleanupBodyText(body);

                    // Re-add the clickable links to email preview. 
                    email.body = FolderListingService.MarkupURL(email.body);
                }
            }
            else
            {
                string tempFile = null;
                try
                {
                    // The file name combines the session id and a new GUID under an "Emails"
                    // folder in the system temp path, so concurrent previews get separate files.
                    tempFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Emails\\emailPreview_" +
                                                                             conn.SafeSessionID + "_" +
                                                                             Guid.NewGuid().ToString());
                    if (!File.Exists(tempFile))
                    {
                        // Directory.CreateDirectory does nothing for an existing folder, so in
                        // practice this only creates the Emails folder on first use.
                        Directory.CreateDirectory(Path.GetDirectoryName(tempFile));
                    }
                    // CreateNew throws if a file with this name already exists.
                    using (FileStream fileStream = new FileStream(tempFile, FileMode.CreateNew))
                    {
                        emailStream.CopyTo(fileStream);
                    }
                    // Parsing reads from the rewound stream, not from the temporary file.
                    emailStream.Seek(0, SeekOrigin.Begin); // Reset to start after copy all its contents to another FileStream

                    // Parse the eml document
                    IEmail msg = new OutlookImport.EmlParser().Parse(emailStream);

                    // Check for some essential fields to see if we have a corrupt document.
                    string body = null;
                    var eml = msg as OutlookImport.Eml;
                    if (eml != null)
                    {
                        OutlookImport.TextMailPart bodyPart = FindTextBody(eml);
                        body = bodyPart?.Body;
                    }

                    // The document counts as corrupt only when sender, body text and received time
                    // are all missing together.
                    if (string.IsNullOrEmpty(msg.From) && string.IsNullOrEmpty(body) && msg.TimeReceived == DateTime.MinValue)
                    {
                        email.error = intl.GetString("ERROR_EMAIL_CORRUPT");
                        return;
                    }

                    SessionLocale sl = conn.Session.GetSessionLocale();

                    email.from = msg.From;
                    // DateTime.MinValue stands for no received time, leaving received as "".
                    if (msg.TimeReceived != DateTime.MinValue)
                    {
                        email.received = sl.FormatCustom(sl.ToLocalTime(msg.TimeReceived),
                            sl.ShortDatePattern + " " + sl.ShortTimePattern);
                    }
                    // For each recipient the display name is used, or the e-mail address when the
                    // display name is empty.
                    email.to = String.Join(", ", msg.Recipients.Select(recip => String.IsNullOrEmpty(recip.DisplayName) ? recip.Email : recip.DisplayName));
                    email.cc = string.Join(", ", msg.RecipientsCC);
                    email.subject = msg.Subject;

                    // Truncate preview to maxLength characters if necessary
                    string cleanText = "";
                    if (maxLength > 0 && body.Length > maxLength)
                    {
                        cleanText = body.Substring(0, maxLength);
                        email.truncated = "1";
                    }
                    else
                    {
                        cleanText = body;
                    }
                    email.body = CleanupBodyText(cleanText);

                    // Re-add the clickable links to email preview. 
                    email.body = FolderListingService.MarkupURL(email.body);
                }
                finally
                {
                    // The finally block deletes the temp file on every exit path, including the
                    // corrupt-document return.
                    if (!string.IsNullOrEmpty(tempFile))
                    {
                        File.Delete(tempFile);
                    }
                }
            }
        }

        /// <summary>
        /// Matches http, mailto, file, cid and image markers in angle or square brackets,
        /// case-insensitively, together with one optional space on each side; "a &lt;http…&gt; b"
        /// therefore becomes "ab".
        /// </summary>
        private static Regex linkRegex = new Regex(@" ?<http[^>]+> ?| ?\[http[^\]]+\] ?| ?<mailto:[^>]+> ?| ?<file:[^>]+> ?| ?\[cid:[^\]]+\] ?| ?\[image:[^\]]+\] ?", RegexOptions.IgnoreCase);

        // Eg. &#169;     &#xA9;
        private static Regex unicodeHexRegex = new Regex(@"&#[xX]([0-9A-F]{0,6});");
        /// <summary>
        /// Decimal references of up to seven digits, such as "&amp;#169;".
        /// </summary>
        private static Regex unicodeDecimalRegex = new Regex(@"&#([0-9]{0,7});");

        /// <summary>
        /// Returns null or empty input unchanged. Otherwise removes link markers, decodes numeric
        /// character references to single chars, HTML-encodes the whole text and turns line breaks
        /// into "&lt;br /&gt;".
        /// </summary>
        public static string CleanupBodyText(string body)
        {
            if (string.IsNullOrEmpty(body))
            {
                return body;
            }

            String result = linkRegex.Replace(body, "");

            // Decoding runs only when "&#" occurs, and before HtmlEncode, so a decoded "&#60;"
            // ends as "&lt;" rather than a raw tag. The hex substring skips "&#x" and the trailing
            // ";": "&#xA9;" yields "A9", and "&#169;" yields "169".
            if (result.IndexOf("&#") >= 0)
            {
                // For Hex Encoded Chars,  Eg. &#xA9;  -> ©
                result = unicodeHexRegex.Replace(result, 
                    (match) => ((char) int.Parse(match.Value.Substring(3, match.Value.Length - 4), NumberStyles.HexNumber)).ToString());

                // For Decimal Encoded Chars,   Eg. &#169; ->  ©
                result = unicodeDecimalRegex.Replace(result,
                    (match) =>((char) int.Parse(match.Value.Substring(2, match.Value.Length - 3))).ToString());
            }

            result = HttpUtility.HtmlEncode(result);

            // "\r\n\r\n" is replaced first so a blank line between paragraphs becomes one break:
            // "a\r\n\r\nb" gives "a<br />b".
            result = result.Replace("\r\n\r\n", "<br />");
            result = result.Replace("\r\n", "<br />");
            return result;
        }
        
        private static OutlookImport.TextMailPart FindTextBody(OutlookImport.Eml msg)
        {
            return FindTextBody(msg.Parts);
        }

        /// <summary>
        /// Returns the last text part at this level; when there is none, each multipart child is
        /// searched recursively and the last non-null result found wins.
        /// </summary>
        private static OutlookImport.TextMailPart FindTextBody(IEnumerable<OutlookImport.MailPart> parts)
        {
            OutlookImport.TextMailPart msgBody = (OutlookImport.TextMailPart)parts.Where(p => p is OutlookImport.TextMailPart).LastOrDefault();
            if (msgBody == null)
            {
                foreach (OutlookImport.MailPart part in parts)
                {
                    if (part is OutlookImport.MultipartMailPart)
                    {
                        OutlookImport.TextMailPart temp = FindTextBody(((OutlookImport.MultipartMailPart)part).Parts);
                        if (temp != null)
                        {
                            msgBody = temp;
                        }
                    }
                }
            }
            return msgBody;
        }

        /// <summary>
        /// This function will return the attachment annotations of a page
        /// </summary>
        [WLWebMethod]
        public AnnotationDisplayInfo[] GetAttachmentAnnotationsForPage(string repoName, int documentId, int pageNum)
        {
            // Returns one entry per attachment annotation on the page; on failure the attachments
            // collected before it are returned.
            List<AnnotationDisplayInfo> annotations = new List<AnnotationDisplayInfo>();
            try
            {
            WLConnection conn = GetConnection(repoName);
            DocumentInfo di = (DocumentInfo)conn.OpenEntries.OpenEntry(documentId, OpenOption.UseCached);
            DocumentPageCache docpages = conn.PageCache.GetPages(conn, documentId);
            WLPageInfo pageInfo = docpages.GetPage(pageNum);
            PageInfo page = pageInfo.LFPageInfo;

            ICollection<AnnotationBase> ancolT = page.GetAnnotations();
            int countT = 0;

            // Loop through the collection accumulating the attachments
            foreach (AnnotationBase anTemp in ancolT)
            {
                if (anTemp.AnnotationType == AnnotationType.Attachment)
                {
                    countT++;
                    // Get the attachment
                    Obnevio.RepositoryAccess.AttachmentAnnotation c = (Obnevio.RepositoryAccess.AttachmentAnnotation)anTemp;
                    AnnotationDisplayInfo displayInfo = new AnnotationDisplayInfo();
                    // countT numbers attachments 1, 2, 3 in collection order, the same numbering
                    // GetAnnotationsForPage uses, so both build the same attachment URL for a
                    // given annotation.
                    displayInfo.annTypeIndex = countT;
                    displayInfo.annPosX = c.Position.X;
                    displayInfo.annPosY = c.Position.Y;
                    // VirtualPathUtility.ToAbsolute turns the app-relative "~/doc/..." path into a
                    // path rooted at the application.
                    displayInfo.annLinkRef = VirtualPathUtility.ToAbsolute(GetAttachmentUrl(page.EntryId, page.PageNumber, countT, conn.DbOrRepoParam));
                    annotations.Add(displayInfo);
                }
            }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            return annotations.ToArray();
        }

        [WLWebMethod]
        public bool HasPrintRights(string repoName)
        {
            WLConnection conn = GetConnection(repoName);
            // True only when the session holds the PrintDocument feature right.
            return conn.Session.HasAllFeatureRights(FeatureRights.PrintDocument);
        }

        /// <summary>
        /// A helper Method which gets an array of AnnotationDisplayInfo for a page.
        /// </summary>
        private AnnotationDisplayInfo[] GetAnnotationsForPage(WLConnection conn, PageInfo pageInfo, List<AnnotationReason> reasons)
        {
            // annIndex counts all annotations, while noteCount and attachmentCount count only
            // their own types: a page with a note, a text box and an attachment gives annIndex 1,
            // 2, 3 and annTypeIndex 1 for both the note and the attachment.
            List<AnnotationDisplayInfo> annotations = new List<AnnotationDisplayInfo>();
            try
            {
            ICollection<AnnotationBase> ancol = pageInfo.GetAnnotations();
            int index = 0;
            int noteCount = 0;
            int attachmentCount = 0;
                foreach (AnnotationBase ann in ancol)
                {
                    index++;
                    AnnotationDisplayInfo ai = new AnnotationDisplayInfo();
                    ai.annType = (int)ann.AnnotationType;
                    ai.annIndex = index;
                    ai.annId = ann.ItemId;
                    // "g" is the general short date and time pattern of the current culture.
                    ai.annCreated = ann.Created.ToString("g");
                    ai.annModified = ann.LastModified.ToString("g");
                    ai.annComments = ann.Comment;

                    switch (ann.AnnotationType)
                    {
                        case AnnotationType.TextBox:
                            TextBoxAnnotation txt = (TextBoxAnnotation)ann;
                            ai.annCurrentText = txt.Text;
                            break;
                        case AnnotationType.Callout:
                            CalloutAnnotation callout = (CalloutAnnotation)ann;
                            ai.annCurrentText = callout.Text;
                            break;
                        case AnnotationType.StickyNote:
                            noteCount++;
                            ai.annTypeIndex = noteCount;
                            NoteAnnotation n = (NoteAnnotation)ann;
                            ai.annCurrentText = n.Text;
                            ai.annPosX = n.Position.X;
                            ai.annPosY = n.Position.Y;
                            break;
                        case AnnotationType.Attachment:
                            attachmentCount++;
                            ai.annTypeIndex = attachmentCount;
                            Obnevio.RepositoryAccess.AttachmentAnnotation a = (Obnevio.RepositoryAccess.AttachmentAnnotation)ann;
                            ai.annFileName = a.FileName;
                            // The size is sent twice: formatted for display and as the raw byte
                            // count.
                            ai.annFileSize = PrettyPrintFileSize(a.AttachmentLength);
                            ai.annFileSizeRaw = a.AttachmentLength;

                            ai.annLinkRef = VirtualPathUtility.ToAbsolute(
                                GetAttachmentUrl(pageInfo.EntryId,
                                pageInfo.PageNumber,
                                attachmentCount,
                                conn.DbOrRepoParam));

                            break;
                        case AnnotationType.HighlightReason:
                            // find reason that matches entry number
                            AnnotationReason matchingReason = reasons.Find(delegate(AnnotationReason reason)
                            {
                                return reason.Id == ann.ReasonId;
                            });

                            if (matchingReason != null)
                            {
                                ai.annReason = matchingReason.Text;
                            }
                            break;
                    }

                    // The creator is resolved to an account name through AccountNameCache using
                    // the page's session.
                    ai.annCreator = AccountNameCache.Lookup(ann.Creator, pageInfo.Session);

                    annotations.Add(ai);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }

            return annotations.ToArray();
        }

        /// <summary>
        /// Gets the text from the PageInfo.ReadTextPagePart()
        /// </summary>
        /// <returns>the text for the page as html</returns>
        [WLWebMethod]
        public HyperLinkInfo GetTextHtmlForPage(string repoName, int documentId, int pageNum, bool showAnn, string searchUuid)
        {
            HyperLinkInfo hyperLinkInfo = new HyperLinkInfo();
            string str = "";
            try
            {
                WLConnection conn = GetConnection(repoName);
                DocumentInfo di = (DocumentInfo) conn.OpenEntries.OpenEntry(documentId, OpenOption.UseCached);

                Internationalizer intl = new Internationalizer();
                intl.LoadStrings();

                // When the user lacks read rights on the document's volume, a localized message is
                // returned in text instead of the page text.
                VolumeRights volumeRightsForCurrentUser = Volume.GetEffectiveRights(di.VolumeName, conn.Session);
                bool hasVolumeReadRights =
                    volumeRightsForCurrentUser.HasFlag(VolumeRights.Read);
                if (!hasVolumeReadRights)
                {
                    hyperLinkInfo.text = intl.GetString("STR_DOCUMENT_NO_VOLUME_READ_RIGHTS");
                    return hyperLinkInfo;
                }

                DocumentPageCache docpages = conn.PageCache.GetPages(conn, documentId);

                PageInfo page = docpages.GetPage(pageNum).LFPageInfo;
                using (StreamReader sr = page.ReadTextPagePart())
                {
                    str = sr.ReadToEnd();
                }

                // Encoding happens before breaks are inserted, so the "<br>" tags survive while
                // any markup in the page text is escaped.
                str = HttpUtility.HtmlEncode(str);

                GlobalSettings settings = new GlobalSettings();
                // When FixedSpaceText is set, the text keeps its raw newlines.
                if (!settings.FixedSpaceText)
                {
                    // not using the fixed space text mode.
                    str = InsertBreaksAndSpans(str);
                }
                
                return FolderListingService.MarkupURL(str, conn, page);
            }

            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                throw;
            }
        }

        [WLWebMethod]
        public PDFProgress PDFTransition(string Key)
        {
            // Uses the session and request connection, because the PDF thread is looked up on that
            // connection by Key.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);

            PDFProgress progress = new PDFProgress();

            // The response covers four cases: no thread for the key, finished with an error,
            // finished successfully, or still running with its completion value.
            PdfCreatorThread thread = conn.GetPdfCreatorThread(Key);

            Internationalizer intl = new Internationalizer();
            intl.LoadStrings();

            // for some reason we are not tracking this download anymore
            if (thread == null)
            {
                progress.errMsg = intl.GetString("STR_PDF_ERROR").JSEscape();
                progress.success = false;
                progress.finished = true;
                return progress;
            }

            //done
            if (thread.Finished)
            {
                //error
                if (thread.ErrorMessage != null)
                {
                    // An empty but non-null error message is replaced with the not-configured text
                    // and written back to the thread, so later polls report the same text.
                    if (thread.ErrorMessage.Length == 0)
                    {
                        // Attempt to show off configuration problems with the document converter.
                        thread.ErrorMessage = intl.GetString("STR_PDF_NOT_CONFIGURED");
                    }

                    progress.errMsg = thread.ErrorMessage.JSEscape();
                    progress.success = false;
                }
                else
                {
                    progress.success = true;
                }

                progress.finished = true;
            }
            else
            {
                progress.finished = false;
                // finished stays false and completion carries the thread's progress for the client
                // to poll again.
                progress.completion = thread.Completion;
            }

            return progress;
        }

        [WLWebMethod]
        public Dictionary<string,string> GetDocViewerSettings(string vdirName, string repoName)
        {
            Dictionary<string, string> settingsDic = new Dictionary<string, string>();

            try
            {
                // Configuration is looked up by the account id derived from repoName; vdirName
                // selects the virtual directory within it.
                string accountID = WLConnectionManager.GetAccountId(repoName);
                IConfigurationData configData = WLConfigHelper.GetConfiguration(accountID);

                WLVirtualDirectory vDir;
                configData.TryGetWLVirtualDirectory(vdirName, out vDir);

                // Boolean settings are sent as "1" or "0", and showAnnotations is the inverse of
                // DisableDocViewerAnnDefault. If any step throws, the error is logged and the
                // dictionary is returned with the entries added so far.
                settingsDic.Add("cursorMode", vDir.ImageViewerCursor);
                settingsDic.Add("scaleProp", vDir.ImageViewerZoom);
                settingsDic.Add("showBreadcrumb", (vDir.ShowDocViewBreadcrumb) ? "1" : "0");
                settingsDic.Add("showAnnotations", (vDir.DisableDocViewerAnnDefault) ? "0" : "1");

            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.FATAL);
            }

            return settingsDic;

        }

        /// <summary>
        /// Formats a byte count with a unit suffix and three significant digits; 0 returns "0B"
        /// directly. The number is formatted with the current culture, so the decimal separator can
        /// vary.
        /// </summary>
        private static String PrettyPrintFileSize(long size)
        {
            if (size == 0)
                return "0B";

            String[] suffix = new String[] { " ", "B", "KB", "MB", "GB", "TB" };
            // factor is the power of 1024 plus one and indexes suffix: 1 for bytes, 2 for KB and
            // so on up to 5 for TB.
            int factor = (int)Math.Floor(Math.Log(size, 1024)) + 1;
            double temp = (double)size / Math.Pow(1024, factor - 1);
            // Rounds to three significant digits: 123456 bytes gives factor 2, temp 120.5625, exp
            // 2 and temp2 1.205625, rounded to 1.21 and scaled back by 100 to about 121 KB; 1536
            // bytes gives "1.5KB".
            int exp = (int)Math.Floor(Math.Log(temp, 10));
            double temp2 = temp / Math.Pow(10.0, exp);
            double rt = Math.Round(temp2 * 100) / 100 * Math.Pow(10.0, exp);

            return String.Format("{0}{1}", rt, suffix[factor]);
        }

        private static string GetAttachmentUrl(int docid, int pageIndex, int annIndex, string dbOrRepoParam)
        {
            // For document 42, page 3 and attachment 2 this yields "~/doc/42/Attachment3-2.aspx?"
            // followed by the database or repository parameter.
            string url = string.Format("~/doc/{1}/Attachment{2}-{3}.aspx?{0}", dbOrRepoParam, docid, pageIndex, annIndex);
            return url;
        }

        private string InsertBreaksAndSpans(string pageText)
        {
            // Only "\n" is replaced; a "\r" before it stays in the output.
            pageText = pageText.Replace("\n", "<br>");
            return pageText;
        }
    }
}
