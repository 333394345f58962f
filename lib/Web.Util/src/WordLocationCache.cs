using System.Collections.Generic;
using Obnevio.RepositoryAccess;

namespace Web.Util
{
    /// <summary>
    /// The word locations of the pages a connection looked at last, so that highlighting search
    /// hits and links on a page does not read its text again for every request. A page whose
    /// text changed size is read again.
    /// </summary>
    public class WordLocationCache
    {
        /// <summary>
        /// How many pages are kept; the page read longest ago goes first.
        /// </summary>
        public const int MaxPages = 32;

        private readonly Dictionary<int, KeyValuePair<long, List<WordLocationInfo>>> m_pages = new Dictionary<int, KeyValuePair<long, List<WordLocationInfo>>>();
        private readonly LinkedList<int> m_order = new LinkedList<int>();

        public List<WordLocationInfo> GetWordLocations(PageInfo page)
        {
            long textSize = page.TextDataSize;
            lock (m_pages)
            {
                KeyValuePair<long, List<WordLocationInfo>> cached;
                if (m_pages.TryGetValue(page.PageId, out cached) && cached.Key == textSize)
                {
                    m_order.Remove(page.PageId);
                    m_order.AddLast(page.PageId);
                    return cached.Value;
                }
            }

            List<WordLocationInfo> locations = page.GetWordLocations();
            lock (m_pages)
            {
                if (!m_pages.ContainsKey(page.PageId))
                {
                    m_order.AddLast(page.PageId);
                }
                m_pages[page.PageId] = new KeyValuePair<long, List<WordLocationInfo>>(textSize, locations);
                while (m_order.Count > MaxPages)
                {
                    m_pages.Remove(m_order.First.Value);
                    m_order.RemoveFirst();
                }
            }
            return locations;
        }
    }
}
