/*
 * Renders document pages to image files in a per-session folder and returns their paths, reusing
 * the file of an equal key. A request resolves a connection and opens the document for its
 * last-modified time. That time joins the repository, page, scale, rotation, search, annotation
 * flag and format to form the key. A missing key is rendered by the exporter, and Dispose disposes
 * every entry and empties the map.
 */
using Obnevio.DocumentServices;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Common;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Threading.Tasks;
using System.Web;
using WLConfigUtility;

namespace WebLinkControls.Tiling
{
    /// <summary>
    /// The page bitmaps of one session, rendered once per CacheKey into the virtual directory's temporary image
    /// cache and removed with the cache.
    /// </summary>
    public class ImageCache : IDisposable
    {
        private readonly string m_folder;
        private readonly ConcurrentDictionary<CacheKey, CacheEntry> m_entries = new ConcurrentDictionary<CacheKey, CacheEntry>();

        public ImageCache(string sessionId)
        {
            WLVirtualDirectory vdir;
            string root = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir)
                ? vdir.TemporaryImageCache : Path.Combine(Path.GetTempPath(), "WebLinkImageCache");
            // A null session id gets a fresh random folder name, so such a cache shares no folder
            // with any other.
            m_folder = Path.Combine(root, sessionId ?? Guid.NewGuid().ToString("N"));
        }

        public Task<string> GetBitmapCacheEntryPath(HttpContext context, string repo, string pageId, int rotation, int scale, int docId, int pageNum, string search, bool showAnn, DocumentPageFormat format)
        {
            WLConnection conn = WLConnectionManager.GetConnectionHelper(context.Session, context.Request);
            return GetBitmapCacheEntryPathUseAnyScale(conn, repo, pageId, rotation, scale, docId, pageNum, search, showAnn, format, false);
        }

        /// <summary>
        /// Scale is in hundredths of a percent and rotation in degrees; search is the uuid of the search whose hits
        /// are highlighted, or empty.
        /// </summary>
        public Task<string> GetBitmapCacheEntryPathUseAnyScale(WLConnection conn, string repo, string pageId, int rotation, int scale, int docId, int pageNum, string search, bool showAnn, DocumentPageFormat format, bool forceGenerate)
        {
            return Task.Run(() =>
            {
                var doc = (DocumentInfo)conn.OpenEntries.GetEntry(docId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                // Because the document's last-modified time is in the key, an edited document
                // yields a new key rather than the earlier bitmap.
                var key = new CacheKey(repo, pageId, scale, rotation, doc.LastModifiedTime, search, showAnn, format);
                CacheEntry entry;
                // With forceGenerate, the existing entry is removed and disposed first, so
                // GetOrAdd below has to render again.
                if (forceGenerate && m_entries.TryRemove(key, out entry))
                {
                    entry.Dispose();
                }
                // ConcurrentDictionary may run the factory for several concurrent callers of one
                // key but keeps a single entry.
                return m_entries.GetOrAdd(key, k => Render(conn, doc, k, pageNum)).FileName;
            });
        }

        private CacheEntry Render(WLConnection conn, DocumentInfo doc, CacheKey key, int pageNum)
        {
            Directory.CreateDirectory(m_folder);
            // Every render gets a new random file name; only the Png format gets ".png", all
            // others ".img".
            string fileName = Path.Combine(m_folder, Guid.NewGuid().ToString("N") + (key.DocumentFormat == DocumentPageFormat.Png ? ".png" : ".img"));
            var exporter = new DocumentExporter();
            exporter.PageFormat = key.DocumentFormat;
            exporter.ScaleFactor = key.Scale;
            // Degrees are multiplied by 100, so a rotation of 90 is passed as 9000.
            exporter.RotationAngle = key.Rotation * 100;
            exporter.IncludeAnnotations = key.ShowAnn;
            // Only a non-null search uuid adds highlights, taken from that search's hits on this
            // page.
            if (key.SearchGuid != null)
            {
                Search search = Search.Get(new Guid(key.SearchGuid), conn.Session);
                exporter.AddSearchHitHighlights(search.GetHitHighlights(doc.Id, pageNum), new LfColor(0, 197, 75));
            }
            exporter.ExportPage(doc, pageNum, fileName);
            return new CacheEntry(key, fileName);
        }

        public void Dispose()
        {
            foreach (var entry in m_entries.Values)
            {
                entry.Dispose();
            }
            // Clearing after disposal leaves no disposed entry in the map.
            m_entries.Clear();
        }
    }
}
