using System.Collections.Generic;
using System.Web;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// The persisted objects a request has used, kept in HttpContext.Items["PersistableCollection"].
    /// Save writes their current state, so changes made to the objects themselves are kept; a
    /// page calls it before it ends the request early (Server.Transfer).
    /// </summary>
    public class PersistableCollection
    {
        public const string ItemsKey = "PersistableCollection";

        private readonly List<IPersistable> m_items = new List<IPersistable>();

        public void Add(IPersistable item)
        {
            lock (m_items)
            {
                if (!m_items.Contains(item))
                {
                    m_items.Add(item);
                }
            }
        }

        public void Save()
        {
            IPersistable[] items;
            lock (m_items)
            {
                items = m_items.ToArray();
            }
            foreach (IPersistable item in items)
            {
                item.Persist();
            }
        }

        /// <summary>
        /// The collection of the current request, made on first use; null outside a request.
        /// </summary>
        internal static PersistableCollection ForCurrentRequest()
        {
            HttpContext context = HttpContext.Current;
            if (context == null)
            {
                return null;
            }
            lock (context.Items.SyncRoot)
            {
                PersistableCollection collection = context.Items[ItemsKey] as PersistableCollection;
                if (collection == null)
                {
                    collection = new PersistableCollection();
                    context.Items[ItemsKey] = collection;
                }
                return collection;
            }
        }
    }
}
