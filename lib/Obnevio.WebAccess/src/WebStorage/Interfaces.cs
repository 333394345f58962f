using System;
using System.Collections.Generic;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// Where a value would be kept by a distributed storage. In-process storage keeps every value
    /// in the memory of its session's storage, whatever the technology asked for.
    /// </summary>
    public enum WebStorageTech
    {
        Default,
        ASPSession,
        DataCache,
        Distributed,
        IFRAME,
        Persistent,
        Session,
        Volatile
    }

    /// <summary>
    /// How widely a value would be shared by a distributed storage (see WebStorageTech).
    /// </summary>
    public enum WebStorageType
    {
        Application,
        Global,
        Memory,
        Server,
        Session,
        Shared,
        State
    }

    /// <summary>
    /// A value kept under a key: Read gives what was last written (default when nothing was).
    /// </summary>
    public interface IStorageCell<T>
    {
        T Read();
        void Write(T value);
    }

    /// <summary>
    /// An object kept under a key and used in place; changes made to the object itself are kept
    /// when it is persisted.
    /// </summary>
    public interface IPersistedObject<T>
    {
        T Value { get; set; }
    }

    /// <summary>
    /// Something that writes its current state to the storage.
    /// </summary>
    public interface IPersistable
    {
        void Persist();
    }

    /// <summary>
    /// A job whose result file is kept in a WLDataStore.
    /// </summary>
    public interface IStoredContent
    {
        Guid Token { get; }
        string MimeType { get; }
        string AlternateKey { get; }
    }

    /// <summary>
    /// The web storage of one session (or of "&lt;global&gt;", shared by all sessions).
    /// </summary>
    public interface IStateServer
    {
        IStorageCell<T> GetStorage<T>(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session);

        IPersistedObject<T> GetPersistedObject<T>(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session);

        /// <summary>
        /// Keeps value under key, as GetPersistedObject(key).Value = value does.
        /// </summary>
        void AddPersistedObject<T>(string key, T value, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session);

        /// <summary>
        /// The dictionary kept under key; when there is none, a new empty one if create, else null.
        /// </summary>
        IDictionary<string, T> GetDictionary<T>(string key, bool create, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session);

        /// <summary>
        /// The set kept under key, made empty on first use.
        /// </summary>
        ISet<T> GetSet<T>(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session);

        ISet<string> GetSet(string key, WebStorageTech tech = WebStorageTech.Default, WebStorageType type = WebStorageType.Session);
    }
}
