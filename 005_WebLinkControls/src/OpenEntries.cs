/*
 * Tracks which repository entries a session has opened and keeps them in web storage. It holds a
 * set of open ids plus one persisted OpenEntryObject per id, keyed by connection name. OpenEntry
 * returns the cached entry or loads it from the repository. When the id is a shortcut, it also
 * opens the target and records the shortcut on the target's object. CloseHelper follows those
 * links both ways, closing targets and shortcuts together and disposing their entries. GetEntry
 * reads the cache without recording anything.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using EntryInfo = Obnevio.RepositoryAccess.EntryInfo;
using Logger = WLConfigUtility.Logger;
using LogLevel = WLConfigUtility.WLLogLevel;

using WebStorage = Obnevio.WebAccess.WebStorage;


namespace WebLinkControls
{
    public class OpenEntries
    {
        private WLConnection m_conn;

        /// <summary>
        /// Ids are held as strings, e.g. "42", so every lookup converts the int id with ToString.
        /// </summary>
        private ISet<string> m_openEntrySet;

        private WebStorage.IStateServer m_webStorage;

        public OpenEntries(WLConnection conn)
        {
            m_conn = conn;
            // Storage is chosen by session id, and the set key includes the connection name, so
            // each connection in a session has its own open-entry set.
            m_webStorage = WebStorage.WebStorageUtil.GetWebStorage(conn.SessionID);
            m_openEntrySet = m_webStorage.GetSet("OpenEntries/" + conn.Name);
        }
        /// <summary>
        /// Only m_conn changes. The storage and set fetched in the constructor stay, while keys
        /// built later from m_conn.Name (persisted entries, OpenFolderId) use the new name.
        /// </summary>
        public void UpdateConnection(WLConnection conn)
        {
            m_conn = conn;
        }
        public Obnevio.RepositoryAccess.EntryInfo OpenEntry(int id)
        {
            // Defaults to UseCached, so an already open entry is returned without a repository
            // call.
            return OpenEntry(id, OpenOption.UseCached);
        }

        private WebStorage.IPersistedObject<OpenEntryObject> LoadPersistentEntryObject(int id)
        {
            // Key format is "OpenEntry/<connection name>/<id>", e.g. "OpenEntry/Main/42".
            return m_webStorage.GetPersistedObject<OpenEntryObject>("OpenEntry/" + m_conn.Name + "/" + id);
        }

        public Obnevio.RepositoryAccess.EntryInfo OpenEntry(int id, OpenOption option)
        {
            bool isOpen = m_openEntrySet.Contains(id.ToString());

            if (isOpen)
            {
                //we need to reload here because shortcuts can share the same entry object
                WebStorage.IPersistedObject<OpenEntryObject> objPersist = LoadPersistentEntryObject(id);
                // An id listed as open but with no persisted object falls through and is reloaded
                // from the repository.
                if (objPersist.Value != null)
                {
                    if (option == OpenOption.UseCached)
                    {
                        // For a shortcut, the target's entry is returned, so callers get the
                        // shortcut's target rather than the shortcut itself.
                        if (objPersist.Value.Target != null)
                        {
                            return objPersist.Value.Target.Entry;
                        }
                        else
                        {
                            return objPersist.Value.Entry;
                        }
                    }
                    else
                    {
                        // DiscardCached closes first, which cascades to linked shortcuts or
                        // targets, and then reloads below.
                        Close(id);
                    }
                }
            }

            EntryInfo entry = Obnevio.RepositoryAccess.Entry.GetEntryInfo(id, m_conn.Session);
            WebStorage.IPersistedObject<OpenEntryObject> objEntryPersist = LoadPersistentEntryObject(id);

            //if the id is a shortcut
            if (entry.EntryType == Obnevio.RepositoryAccess.EntryType.Shortcut)
            {
                //we're going to have to load up the target as well
                EntryInfo targetEntry = Obnevio.RepositoryAccess.Entry.GetShortcutTarget(id, m_conn.Session);
                WebStorage.IPersistedObject<OpenEntryObject> objPersistTarget = LoadPersistentEntryObject(targetEntry.Id);
                // An already open target object is reused, so several shortcuts share one target
                // object and its Shortcuts map gathers all of them.
                if (objPersistTarget.Value == null)
                {
                    objPersistTarget.Value = new OpenEntryObject(targetEntry);
                    m_openEntrySet.Add(targetEntry.Id.ToString());
                }
                objEntryPersist.Value = new OpenEntryObject(entry, objPersistTarget.Value);
                // Recording the shortcut id on the target lets closing the target also close this
                // shortcut.
                objPersistTarget.Value.Shortcuts[entry.Id] = true;
            }
            else
            {
                objEntryPersist.Value = new OpenEntryObject(entry);
            }
            // The id joins the set only after its persisted object is written.
            m_openEntrySet.Add(id.ToString());
            if (objEntryPersist.Value.Target != null)
            {
                return objEntryPersist.Value.Target.Entry;
            }
            return objEntryPersist.Value.Entry;
        }

        /// <summary>
        /// Unlike OpenEntry, this never adds to the open set or persists anything. A cached entry
        /// is used only if it is still connected; otherwise it is fetched fresh.
        /// </summary>
        public Obnevio.RepositoryAccess.EntryInfo GetEntry(int id, OpenOption ooption, ShortcutOption scoption)
        {
            EntryInfo entry;

            if (ooption == OpenOption.UseCached)
            {
                bool isOpen = m_openEntrySet.Contains(id.ToString());
                if (isOpen)
                {
                    entry = GetEntryFromCache(id, scoption);
                    if ((entry != null) && (entry.IsConnected))
                    {
                        return entry;
                    }
                }
            }
            entry = Obnevio.RepositoryAccess.Entry.GetEntryInfo(id, m_conn.Session);
            if (scoption == ShortcutOption.FollowShortcut && entry.EntryType == Obnevio.RepositoryAccess.EntryType.Shortcut)
            {
                // With FollowShortcut, a shortcut id resolves to its target entry.
                entry = Obnevio.RepositoryAccess.Entry.GetShortcutTarget(id, m_conn.Session);
            }

            return entry;
        }

        private EntryInfo GetEntryFromCache(int id, ShortcutOption scoption)
        {
            WebStorage.IPersistedObject<OpenEntryObject> objPersist = LoadPersistentEntryObject(id);
            if (objPersist.Value != null)
            {
                if (scoption == ShortcutOption.FollowShortcut && objPersist.Value.Target != null)
                {
                    return objPersist.Value.Target.Entry;
                }
                // Without FollowShortcut, or for a non-shortcut, the entry stored under this id is
                // returned.
                return objPersist.Value.Entry;
            }
            return null;
        }

        //Assumes that the ID parameter is an ordinary entry (non-shortcut), if it has any associated shortcut
        //it won't update those shortcuts!
        public void Refresh(int id)
        {
            try
            {
                // Only entries already open are reloaded. Failures are logged, not thrown.
                if (IsEntryOpen(id))
                {
                    OpenEntry(id, OpenOption.DiscardCached);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, LogLevel.Error);
            }
        }

        public void CloseAll()
        {
            // Each entry is disposed and its persisted object cleared. A failure on one id is
            // logged as a warning and the loop continues. Targets are handled through their own
            // ids in the set.
            foreach (string s in m_openEntrySet)
            {
                try
                {
                    WebStorage.IPersistedObject<OpenEntryObject> objPersistEntry = LoadPersistentEntryObject(int.Parse(s));
                    if (objPersistEntry.Value != null)
                    {
                        EntryInfo entry = objPersistEntry.Value.Entry;
                        entry.Dispose();
                        objPersistEntry.Value = null;
                    }
                }
                catch (Exception e)
                {
                    Logger.WriteLogEntry(e, LogLevel.Warn);
                }
            }
            m_openEntrySet.Clear();
        }

        public bool Close(int id)
        {
            return CloseHelper(id, false);
        }

        public bool Close(int id, bool undoCheckout)
        {
            return CloseHelper(id, undoCheckout);
        }

        private bool CloseHelper(int id, bool undoCheckout)
        {
            // Returns false for an id that was never opened or is already closed.
            if (!IsEntryOpen(id))
                return false;
            WebStorage.IPersistedObject<OpenEntryObject> objPersist = LoadPersistentEntryObject(id);
            if (objPersist.Value == null)
            {
                // A stale id whose persisted object is gone is dropped from the set.
                m_openEntrySet.Remove(id.ToString());
                return false;
            }

            try
            {
                EntryInfo entry = objPersist.Value.Entry;
                var active = entry.IsLocked;
                // Removing the id before cascading stops the mutual recursion. When a target
                // closes its shortcuts, each shortcut's Close of the target finds it no longer
                // open and returns false.
                m_openEntrySet.Remove(id.ToString());

                if (entry.EntryType == Obnevio.RepositoryAccess.EntryType.Shortcut)
                {
                    //discard the target that is associated with this one,
                    //releasing all of the incoming shortcut links, which if the target is explicitly closed,
                    //it should be considered referenced only by other shortcuts
                    if (objPersist.Value.Target != null)
                    {
                        // Closing a shortcut also closes its target, passing undoCheckout along.
                        Close(objPersist.Value.Target.Entry.Id, undoCheckout);
                    }
                }
                else
                {
                    // Closing an ordinary entry closes every shortcut recorded against it.
                    foreach (KeyValuePair<int, bool> shortcut in objPersist.Value.Shortcuts)
                    {
                        Close(shortcut.Key, undoCheckout);
                    }
                }

                // The entry is disposed only after the linked entries are closed. The persisted
                // slot is then cleared.
                entry.Dispose();
                objPersist.Value = null;

            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, LogLevel.Warn);
            }

            // Returns true whenever the entry was found open, even if disposal logged an
            // exception.
            return true;
        }

        public bool IsEntryOpen(int id)
        {
            return m_openEntrySet.Contains(id.ToString());
        }

        public int OpenFolderId
        {
            get
            {
                // The open folder id is stored per connection name in the same session storage.
                WebStorage.IStorageCell<int> cell = m_webStorage.GetStorage<int>("OpenFolderId/" + m_conn.Name);
                return cell.Read();
            }
            set
            {
                WebStorage.IStorageCell<int> cell = m_webStorage.GetStorage<int>("OpenFolderId/" + m_conn.Name);
                cell.Write(value);
            }
        }

        /// <summary>
        /// Serializable so web storage can persist it. Target holds a reference to the target's own
        /// object, which is what lets several shortcuts share it.
        /// </summary>
        [Serializable]
        private class OpenEntryObject
        {
            public readonly EntryInfo Entry;
            public readonly OpenEntryObject Target;
            /// <summary>
            /// Keys are shortcut ids; the value is always set to true, so the map acts as a set.
            /// </summary>
            public readonly ConcurrentDictionary<int, bool> Shortcuts = new ConcurrentDictionary<int, bool>();

            public OpenEntryObject(EntryInfo entry)
            {
                Entry = entry;
            }
            public OpenEntryObject(EntryInfo entry, OpenEntryObject target)
            {
                Entry = entry;
                Target = target;
            }
        }
    }
}
