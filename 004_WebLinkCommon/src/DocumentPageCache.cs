using Obnevio.Imaging;
using Obnevio.RepositoryAccess;
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.IO;
using WLConfigUtility;

namespace WebLinkCommon
{
    [Serializable]
    public class WLPageInfo
    {
        public PageInfo LFPageInfo;
        public int ImageHeight;
        public int ImageWidth;
    }

    /// <summary>
    /// Utility class to contain an entire documents page information.
    /// 
    /// For any document that has had it's page info retrieved, there should be  
    /// one corresponding instance of this cache object, containing the page info for each page
    /// in the <see cref="Document"/>.
    /// 
    /// </summary>
    [Serializable]
    public class DocumentPageCache
    {
        private int m_docId;
        private int m_version;
        private DateTime m_dateLoaded;
        private string m_etag;
        private ConcurrentDictionary<int, WLPageInfo> m_pageInfos = new ConcurrentDictionary<int, WLPageInfo>();

        /// <summary>
        /// Constructor. takes in all of the page info from <see cref="PageInfoReader"/> for a <see cref="Document"/>,
        /// and converts this information to a memory cache of all pages
        /// </summary>
        /// <param name="pageInfo"></param>
        /// <param name="docId"></param>
        /// <param name="version"></param>
        /// <param name="etag"></param>
        public DocumentPageCache(PageInfoReader pageInfo, int docId, int version, string etag)
        {
            m_docId = docId;
            m_version = version;
            if (pageInfo != null)
            {
                while (pageInfo.Read())
                {
                    PageInfo info = (PageInfo)pageInfo.Item;
                    // Entries are keyed by page number; a duplicate page number overwrites the
                    // earlier entry.
                    m_pageInfos[info.PageNumber] = new WLPageInfo
                    {
                        LFPageInfo = info,
                        ImageHeight = info.ImageHeight,
                        ImageWidth = info.ImageWidth
                    };

                    try
                    {
                        // if the width or height are set to 0 in the page info when we get it, load the part 0 and get the dimensions from there.
                        if (info.ImageDataSize > 0 && (info.ImageHeight == 0 || info.ImageWidth == 0))
                        {
                            Logger.WriteLogEntry("PageInfo retrieved from server had width or height set to 0", WLLogLevel.DEBUG);
                            // The page data is copied into memory so the repository stream can
                            // close before the bitmap is decoded.
                            MemoryStream tempStream = new MemoryStream();
                            using (ObnevioReadStream st = info.ReadPagePart(PagePart.OriginalData, LocationDataFormat.NoLocation))
                            {
                                st.CopyTo(tempStream);
                            }
                            // Rewind so the bitmap reader starts at the first byte of the copied
                            // data.
                            tempStream.Seek(0, SeekOrigin.Begin);


                            using (LfiWriteableBitmap bmp = new LfiWriteableBitmap(tempStream))
                            {
                                m_pageInfos[info.PageNumber].ImageWidth = bmp.PixelWidth;
                                m_pageInfos[info.PageNumber].ImageHeight = bmp.PixelHeight;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // On any failure the page stays cached with 0 x 0 dimensions and the
                        // document still loads.
                        m_pageInfos[info.PageNumber].ImageWidth = 0;
                        m_pageInfos[info.PageNumber].ImageHeight = 0;
                        Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                    }
                }

            }
            m_etag = etag;
            // Load time is recorded in UTC so callers can compare ages independent of server time
            // zone.
            m_dateLoaded = DateTime.UtcNow;
        }

        /// <summary>
        /// Returns the last time this document page cached was loaded
        /// </summary>
        /// <returns></returns>
        public DateTime GetDateLoaded()
        {
            return m_dateLoaded;
        }

        /// <summary>
        /// Returns the documents Etag, whichf is used for setting Cache-Control header on document images
        /// </summary>
        /// <returns></returns>
        public string GetDocumentEtag()
        {
            return m_etag;
        }

        /// <summary>
        /// Returns the CacheEntries document ID
        /// </summary>
        /// <returns></returns>
        public int GetDocID()
        {
            return m_docId;
        }

        /// <summary>
        /// Returns the version of the document this cache corresponds to
        /// </summary>
        /// <returns></returns>
        public int GetVersion()
        {
            return m_version;
        }

        /// <summary>
        /// Returns the number of pages within the document that this memory cache contains page info for
        /// </summary>
        /// <returns></returns>
        public int GetPageCount()
        {
            return m_pageInfos.Count();
        }

        /// <summary>
        /// Returns back the page info for a given page number if it exists, otherwise, throw an exception.
        /// </summary>
        /// <param name="pageNumber"></param>
        /// <returns></returns>
        public WLPageInfo GetPage(int pageNumber)
        {
            WLPageInfo result;
            if (!m_pageInfos.TryGetValue(pageNumber, out result))
            {
                // Missing page numbers throw rather than return null, so callers must handle the
                // exception.
                throw new ObjectNotFoundException();
            }
            return result;
        }

        /// <summary>
        /// Finds a page with a given page id
        /// </summary>
        /// <param name="pageId"></param>
        /// <returns></returns>
        public WLPageInfo GetPageById(long pageId)
        {
            // Linear scan over all pages, since the dictionary is keyed by page number, not page
            // id.
            foreach (var page in m_pageInfos)
            {
                if (page.Value.LFPageInfo.PageId == pageId)
                    return page.Value;
            }
            throw new ObjectNotFoundException();
        }
    }
}
