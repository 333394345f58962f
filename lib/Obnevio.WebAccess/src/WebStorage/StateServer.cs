/*
 * Keeps one session's values by key in a concurrent in-memory dictionary and, when a persistent
 * root is given, mirrors each key into its own serialized file under a per-session folder. Callers
 * get handles (StorageCell, PersistedObject, StorageSet, StorageDictionary) whose reads go through
 * Get and Load and whose writes go through Set and Save, so memory and files change together. Load
 * fills memory from a key's file only on the first miss; after that the in-memory value wins.
 * GetPersistedObject registers its handle with the request's PersistableCollection, so in-place
 * changes are written when that collection saves.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using WLConfigUtility;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// The web storage of one session: values by key in memory. In persistent mode every value
    /// is also written to a file in the session's folder when it changes, and read back from
    /// there when this process has not seen it yet (after a restart, or from another server
    /// sharing the folder).
    /// </summary>
    internal sealed class StateServer : IStateServer
    {
        private readonly string m_sessionId;
        /// <summary>
        /// Null when no persistent root was given; Load and Save test it to pick memory-only mode.
        /// </summary>
        private readonly string m_folder;
        /// <summary>
        /// Shared by every handle of this session and used from any thread.
        /// </summary>
        private readonly ConcurrentDictionary<string, object> m_values = new ConcurrentDictionary<string, object>();

        internal StateServer(string sessionId, string persistentRoot)
        {
            m_sessionId = sessionId;
            // The folder is the root plus FolderName, e.g. root "state" and id "abc" give
            // "state/abc".
            m_folder = string.IsNullOrEmpty(persistentRoot) ? null : Path.Combine(persistentRoot, FolderName(sessionId));
            Touch();
        }

        /// <summary>
        /// Set by Touch, which every public accessor and Save call.
        /// </summary>
        internal DateTime LastAccessUtc { get; private set; }

        internal void Touch()
        {
            LastAccessUtc = DateTime.UtcNow;
        }

        /// <summary>
        /// Folder of a session's files: its safe id, or a hash when that is not a usable name.
        /// </summary>
        internal static string FolderName(string sessionId)
        {
            string safe = PersistentBase.SafeSessionId(sessionId);
            // "abc-1" passes SafeSessionId unchanged, so it is its own folder name; "a/b" becomes
            // "a_b", which differs from the id, so the folder is "_" plus the hash of "a/b"; null
            // and "" give an empty safe id and also take the hash branch.
            return (safe.Length > 0 && safe == sessionId) ? safe : "_" + Hash(sessionId ?? "");
        }

        private static string Hash(string text)
        {
            using (SHA1 sha = SHA1.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(text));
                // The 20 SHA-1 bytes become 40 lowercase hex characters with the dashes removed,
                // usable as a name for any input.
                return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant();
            }
        }

        #region IStateServer

        public IStorageCell<T> GetStorage<T>(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session)
        {
            Touch();
            // The cell holds only the key; each Read and Write goes back to this server, so a cell
            // keeps no copy of the value.
            return new StorageCell<T>(this, key);
        }

        public IPersistedObject<T> GetPersistedObject<T>(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session)
        {
            Touch();
            PersistedObject<T> persisted = new PersistedObject<T>(this, key);
            // Outside a request there is no collection and the handle is not tracked; inside one,
            // the collection's Save writes changes made to the object behind Value.
            PersistableCollection requestObjects = PersistableCollection.ForCurrentRequest();
            if (requestObjects != null)
            {
                requestObjects.Add(persisted);
            }
            return persisted;
        }

        public void AddPersistedObject<T>(string key, T value, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session)
        {
            Touch();
            // Same path as writing Value: a null value removes the key and its file.
            Set(key, value);
        }

        public IDictionary<string, T> GetDictionary<T>(string key, bool create, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session)
        {
            Touch();
            // The cast gives null both when the key is absent and when it holds a value of another
            // type.
            StorageDictionary<T> dictionary = Load(key) as StorageDictionary<T>;
            if (dictionary == null)
            {
                if (!create)
                {
                    return null;
                }
                // GetOrAdd, so two threads creating the same key end up with one shared instance.
                dictionary = (StorageDictionary<T>)m_values.GetOrAdd(key, k => new StorageDictionary<T>());
            }
            // The callback is not serialized, so a dictionary read back from a file has none;
            // attaching on every call restores it, replacing any earlier one.
            dictionary.Attach(() => Save(key));
            return dictionary;
        }

        public ISet<T> GetSet<T>(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session)
        {
            Touch();
            StorageSet<T> set = Load(key) as StorageSet<T>;
            if (set == null)
            {
                set = (StorageSet<T>)m_values.GetOrAdd(key, k => new StorageSet<T>());
            }
            set.Attach(() => Save(key));
            return set;
        }

        public ISet<string> GetSet(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session)
        {
            return GetSet<string>(key, tech, type);
        }

        #endregion

        internal T Get<T>(string key)
        {
            object value = Load(key);
            // A missing key or a value of another type reads as default(T), e.g. 0 for int.
            return (value is T) ? (T)value : default(T);
        }

        /// <summary>
        /// Keeps value under key; null removes the key.
        /// </summary>
        internal void Set(string key, object value)
        {
            if (value == null)
            {
                object removed;
                m_values.TryRemove(key, out removed);
            }
            else
            {
                m_values[key] = value;
            }
            Save(key);
        }

        /// <summary>
        /// The value in memory, else (persistent mode) the one in the key's file, else null.
        /// </summary>
        private object Load(string key)
        {
            object value;
            // In memory-only mode a miss returns the null left by TryGetValue.
            if (m_values.TryGetValue(key, out value) || m_folder == null)
            {
                return value;
            }
            string file = FileOf(key);
            if (!File.Exists(file))
            {
                return null;
            }
            DateTime began = DateTime.Now;
            Stopwatch watch = Stopwatch.StartNew();
            try
            {
                value = PersistentBase.Deserialize<object>(File.ReadAllBytes(file));
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry("Web storage: could not read " + key + " of session " + PersistentBase.SafeSessionId(m_sessionId), WLLogLevel.Error);
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
                // An unreadable file counts as absent and is not cached, so the next Load reads it
                // again.
                return null;
            }
            StorageEvents.RaisePerformanceEvent("Read", key, m_sessionId, began, (int)watch.ElapsedMilliseconds, null);
            // If another thread loaded or set the key meanwhile, its value is kept and returned
            // instead of this one.
            return m_values.GetOrAdd(key, value);
        }

        /// <summary>
        /// Persistent mode: writes the key's value to its file (deletes the file for no value).
        /// A value that cannot be serialized stays in memory only.
        /// </summary>
        internal void Save(string key)
        {
            Touch();
            if (m_folder == null)
            {
                return;
            }
            DateTime began = DateTime.Now;
            Stopwatch watch = Stopwatch.StartNew();
            string file = FileOf(key);
            try
            {
                object value;
                // A key missing from memory was removed, so its file is deleted.
                if (!m_values.TryGetValue(key, out value))
                {
                    if (File.Exists(file))
                    {
                        File.Delete(file);
                    }
                }
                else
                {
                    // Serialized before any file is touched, so a value that cannot be serialized
                    // leaves the old file in place.
                    byte[] data = PersistentBase.Serialize(value);
                    Directory.CreateDirectory(m_folder);
                    // Written beside the file and moved over it, so a reader never sees half of it.
                    string temp = file + "." + Guid.NewGuid().ToString("N") + ".tmp";
                    File.WriteAllBytes(temp, data);
                    if (File.Exists(file))
                    {
                        // Replace swaps the new file over an existing one; Move is used for the
                        // first write.
                        File.Replace(temp, file, null);
                    }
                    else
                    {
                        File.Move(temp, file);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry("Web storage: could not write " + key + " of session " + PersistentBase.SafeSessionId(m_sessionId), WLLogLevel.Error);
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
                // A failed write raises no performance event.
                return;
            }
            StorageEvents.RaisePerformanceEvent("Write", key, m_sessionId, began, (int)watch.ElapsedMilliseconds, null);
        }

        private string FileOf(string key)
        {
            // The key is hashed, so a key of any length or characters gives a valid file name.
            return Path.Combine(m_folder, Hash(key) + ".bin");
        }
    }

    internal sealed class StorageCell<T> : IStorageCell<T>
    {
        private readonly StateServer m_server;
        private readonly string m_key;

        internal StorageCell(StateServer server, string key)
        {
            m_server = server;
            m_key = key;
        }

        public T Read()
        {
            return m_server.Get<T>(m_key);
        }

        public void Write(T value)
        {
            // Set also persists the key in persistent mode.
            m_server.Set(m_key, value);
        }
    }

    internal sealed class PersistedObject<T> : IPersistedObject<T>, IPersistable
    {
        private readonly StateServer m_server;
        private readonly string m_key;

        internal PersistedObject(StateServer server, string key)
        {
            m_server = server;
            m_key = key;
        }

        public T Value
        {
            get { return m_server.Get<T>(m_key); }
            set { m_server.Set(m_key, value); }
        }

        /// <summary>
        /// Writes the object's current state, including changes made to it in place.
        /// </summary>
        public void Persist()
        {
            // Re-serializes whatever object is in memory, so changes made to it in place are
            // written even though Set was not called.
            m_server.Save(m_key);
        }
    }
}
