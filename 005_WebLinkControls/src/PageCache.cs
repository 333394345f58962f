/*
 * Caches per-connection page listings of documents, keyed by document id plus an optional version
 * suffix. GetPages serves a cached listing only if its page count still matches the document. It
 * must also have been loaded after the last close time recorded for that id in session web
 * storage; otherwise the listing is rebuilt through the computation cache and ExportPagesFunc.
 * ClosePages, ClearPagesUnderEntry and CheckExpiration drop listings, and ClosePages also stamps
 * the close time that GetPages checks.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using Web.Util.Cache;
using WebLinkCommon;
using WLConfigUtility;


namespace WebLinkControls
{
	public class PageCache
	{
		private ConcurrentDictionary<string, DocumentPageCache> m_pagesCache;
		private ComputationCache<string, DocumentPageCache> m_mruCache;
		private IDictionary<string, DateTime> m_cacheUpdated;

		public PageCache(WLConnection conn)
		{
			IStateServer storage = WebStorageUtil.GetWebStorage(conn.SessionID);
			// Close times live in session storage under a per-connection name, so they outlive
			// this object, while listings stay in memory.
			m_cacheUpdated = storage.GetDictionary<DateTime>("PageCacheUpdated/" + conn.Name, true, WebStorageTech.Default, WebStorageType.Session);
			m_pagesCache = new ConcurrentDictionary<string, DocumentPageCache>();
			m_mruCache = new ComputationCache<string, DocumentPageCache>(m_pagesCache);
		}

		public DocumentPageCache GetPages(WLConnection conn, int id, OpenOption ooption = OpenOption.UseCached)
		{
			return GetPages(conn, id, 0, ooption);
		}

		private DocumentPageCache ExportPagesFunc(WLConnection conn, DocumentInfo doc, int version, bool discardCached = false)
		{
			string uid = MakeUID(doc.Id, version);
			// The non-short-circuit | means the key lookup always runs. A listing is rebuilt when
			// it is missing or when discardCached is set.
			if (!m_pagesCache.ContainsKey(uid) | discardCached)
			{
				DocumentPageCache pages = new DocumentPageCache(doc.GetPageInfos(), doc.Id, 0, doc.ETag);
				m_pagesCache[uid] = pages;
			}
			return m_pagesCache[uid];
		}

		/// <summary>
		/// Drops every listing loaded more than 10 minutes ago; runs at the start of each GetPages.
		/// </summary>
		private void TrimCache()
		{
			foreach (KeyValuePair<string, DocumentPageCache> item in m_pagesCache)
			{
				if (DateTime.UtcNow.Subtract(item.Value.GetDateLoaded()).TotalMinutes > 10d)
				{
					DocumentPageCache removed;
					m_pagesCache.TryRemove(item.Key, out removed);
				}
			}
		}

		public void CheckExpiration(int id, WLConnection conn, string etag = null)
		{
			string uid = MakeUID(id, 0);
			DocumentPageCache pages;
			bool isOpen = conn.OpenEntries.IsEntryOpen(id);
			// Both conditions are evaluated, so pages is filled even when the entry is also open.
			// With no etag given, it is read from the entry, following one shortcut, and stays
			// null for non-documents.
			if (m_pagesCache.TryGetValue(uid, out pages) | isOpen)
			{
				if (string.IsNullOrEmpty(etag))
				{
					EntryInfo info = Entry.GetEntryInfo(id, conn.Session);
					if (info.EntryType == EntryType.Shortcut)
					{
						info = Entry.GetEntryInfo(((ShortcutInfo)info).TargetId, conn.Session);
					}
					if (info.EntryType == EntryType.Document)
					{
						etag = info.ETag;
					}
				}
				if (pages != null && pages.GetDocumentEtag() != etag)
				{
					m_pagesCache.TryRemove(uid, out pages);
				}
				if (isOpen)
				{
					EntryInfo openEntry = conn.OpenEntries.GetEntry(id, OpenOption.UseCached, ShortcutOption.FollowShortcut);
					if (openEntry.ETag != etag)
					{
						conn.OpenEntries.Close(id);
					}
				}
			}
		}

		/// <summary>
		/// A shortcut resolves to a target with a different id, so the method recurses with that
		/// id. A stale or forced load removes the key from the computation cache first, so the
		/// factory runs and rebuilds the listing.
		/// </summary>
		public DocumentPageCache GetPages(WLConnection conn, int id, int version, OpenOption ooption)
		{
			TrimCache();
			string uid = MakeUID(id, version);
			EntryInfo entry = conn.OpenEntries.GetEntry(id, ooption, ShortcutOption.FollowShortcut);
			DocumentPageCache pages;
			if (ooption == OpenOption.UseCached && m_pagesCache.TryGetValue(uid, out pages) && pages.GetPageCount() == ((DocumentInfo)entry).PageCount)
			{
				DateTime updated;
				if (m_cacheUpdated.TryGetValue(id.ToString(), out updated))
				{
					if (pages.GetDateLoaded() > updated)
					{
						return pages;
					}
					m_pagesCache.TryRemove(uid, out pages);
				}
				else
				{
					return pages;
				}
			}
			if (entry.EntryType != EntryType.Document)
			{
				throw new Exception("Entry is not a document");
			}
			if (entry.Id != id)
			{
				return GetPages(conn, entry.Id, version, ooption);
			}
			m_mruCache.Remove(uid);
			pages = m_mruCache.QueryCache(uid, k => ExportPagesFunc(conn, (DocumentInfo)entry, version, true));
			return pages;
		}

		public void ClosePages()
		{
			foreach (DocumentPageCache pages in m_pagesCache.Values)
			{
				ClosePages(pages.GetDocID());
			}
			m_pagesCache.Clear();
		}

		public void ClosePages(int id)
		{
			string uid = MakeUID(id);
			DocumentPageCache removed;
			m_pagesCache.TryRemove(uid, out removed);
			// The recorded UTC close time makes GetPages reject any listing loaded before it.
			m_cacheUpdated[id.ToString()] = DateTime.UtcNow;
		}

		/// <summary>
		/// Only folders are handled: a cached document is closed when its path starts with the
		/// folder's path. Ids are collected first and closed after the loop, and a failed lookup is
		/// logged and skipped.
		/// </summary>
		public void ClearPagesUnderEntry(EntryInfo en)
		{
			List<int> toClose = new List<int>();
			foreach (KeyValuePair<string, DocumentPageCache> item in m_pagesCache)
			{
				try
				{
					if (en.EntryType == EntryType.Folder)
					{
						FolderInfo folder = (FolderInfo)en;
						Session session = en.Session;
						EntryInfo docInfo = Entry.GetEntryInfo(item.Value.GetDocID(), session);
						if (docInfo.Path.IndexOf(folder.Path) == 0)
						{
							toClose.Add(item.Value.GetDocID());
						}
					}
				}
				catch (Exception ex)
				{
					Logger.WriteLogEntry(ex, WLLogLevel.Debug);
				}
			}
			foreach (int docId in toClose)
			{
				ClosePages(docId);
			}
		}

		protected string MakeUID(int id)
		{
			return MakeUID(id, 0);
		}

		/// <summary>
		/// Version 0 or below gives the plain id; id 42 with version 3 gives "42v3".
		/// </summary>
		protected string MakeUID(int id, int version)
		{
			string uid = id.ToString();
			if (version > 0)
			{
				uid = uid + "v" + version.ToString();
			}
			return uid;
		}
	}
}
