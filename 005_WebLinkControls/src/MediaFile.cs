/*
 * Copies a repository read stream into a uniquely named temporary file and tracks that file's
 * lifetime. Construct it with the stream, call Init once to pick the cache folder and copy, then
 * read FilePath. FilePath blocks on a manual reset event until Init or Dispose signals it. A
 * failure inside Init disposes the object, and Dispose closes the stream, signals and releases the
 * event, and deletes the file. The stream and event are NonSerialized, so after binary
 * deserialization they are null and FilePath no longer waits.
 */
using Obnevio.RepositoryAccess;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Threading;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// This object represents a temporary media file.
    /// </summary>
    [Serializable]
    public class MediaFile : IDisposable
    {
        // FIELDS - public read-only fields should
        // be in PascalCase to adhere to .NET conventions

        public readonly string Repository;
        public readonly int Id;
        public readonly string Extension;
        public readonly string SessionId;
        public readonly DateTime LastChanged;

        // FIELDS - all other non-constant fields

        private const int ELECT_FILE_CHUNK = 1048576; // 1 MB

        /// <summary>
        /// Null until Init chooses a name. File.Exists returns false for null, so the delete checks
        /// cope with Init never running.
        /// </summary>
        private string m_filePath;
        private bool m_initialized;
        private bool m_disposed;

        [NonSerialized]
        private ObnevioReadStream stream;

        // PROPERTIES

        // This getter will stop blocking the thread after a stream of unknown length has finished downloading.
        public string FilePath
        {
            get
            {
                // Skipped once disposed or when the event is gone, so Dispose can read this
                // property without waiting on itself.
                if (!m_disposed && m_manualResetEvent != null)
                {
                    m_manualResetEvent.WaitOne();
                }
                return m_filePath;
            }
        }

        public bool Initialized
        {
            get { return m_initialized; }
        }

        public bool Disposed
        {
            get { return m_disposed; }
        }

        // m_manualResetEvent is used to block certain methods until Init has finished.

        [NonSerialized]
        private ManualResetEvent m_manualResetEvent = new ManualResetEvent(false);

        // CONSTRUCTORS

        /// <summary>
        /// Creates an object to represent a temporary media file.
        /// </summary>
        /// <param name="readStream"></param>
        public MediaFile(string sessionId, string repository, int docId, EFileInfo eFileInfo, ObnevioReadStream readStream)
        {
            SessionId = sessionId;
            Repository = repository;
            Id = docId;
            // eFileInfo must not be null, since its values are read here.
            Extension = eFileInfo.Extension;
            LastChanged = eFileInfo.LastChanged;
            stream = readStream;
        }


        public void Init()
        {
            // A second call does nothing, even after a failed first attempt, because the finally
            // block marks the object initialized either way.
            if (m_initialized)
            {
                return;
            }

            try
            {
                WLVirtualDirectory vdir;
                IConfigurationData localConfig = WLConfigHelper.GetLocalConfiguration();
                // If no directory entry is found, vdir stays null, the next line throws, and the
                // outer catch disposes the object.
                localConfig.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);

                string repository = vdir.TemporaryImageCache;
                string path = repository;

                if (!Directory.Exists(path))
                {
                    try
                    {
                        Directory.CreateDirectory(path);
                    }
                    catch (Exception ex)
                    {
                        string message = string.Format("Couldn't create folder {0} for caching.  Exception: {1}",
                            path, ex.Message);
                        Logger.WriteLogEntry(message, WLLogLevel.Debug);
                        // Path.GetTempPath ends with a separator, so this names a subfolder of the
                        // system temp folder. If creating it also fails, the outer catch handles
                        // it.
                        path = Path.GetTempPath() + "tempDirectory";
                        Directory.CreateDirectory(path);
                    }
                }

                string filename;
                // Draws fresh random names until one is not already in the folder.
                do
                {
                    filename = Path.GetRandomFileName();
                    filename += ".TMP";
                    repository = Path.Combine(path, filename);
                } while (File.Exists(repository));
                m_filePath = repository;

                using (FileStream writeStream = File.Create(m_filePath))
                {
                    using (stream)
                    {
                        // Copies in 1 MB chunks until Read returns 0. For example, if each Read
                        // fills the buffer, a 2.5 MB file takes three reads with data and a fourth
                        // that returns 0.
                        int length = ELECT_FILE_CHUNK;
                        byte[] buffer = new byte[length];

                        int bytesRead = stream.Read(buffer, 0, length);
                        while (bytesRead > 0)
                        {
                            writeStream.Write(buffer, 0, bytesRead);
                            bytesRead = stream.Read(buffer, 0, length);
                        }
                    }
                }
            }
            catch
            {
                // The exception is swallowed, so callers see the failure only through Disposed.
                // Dispose also deletes any partial file.
                Dispose();
            }
            finally
            {
                // Set even on failure so Init is not repeated. Setting the event releases threads
                // waiting in FilePath. After a failure, Dispose has already set it and nulled it.
                m_initialized = true;

                if (m_manualResetEvent != null)
                {
                    m_manualResetEvent.Set();
                }
                // Extra cleanup
                try
                {
                    // Deletes the file if the object was disposed before or during the copy, since
                    // Dispose cannot remove a file created after it ran.
                    if (m_disposed && File.Exists(m_filePath))
                    {
                        File.Delete(m_filePath);
                    }
                }
                catch
                {
                    /* This is best-effort only... don't log or throw */
                }
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Set first so the FilePath reads below skip the wait. Otherwise Dispose could block
            // on an event that Init never sets.
            m_disposed = true;

            if (disposing)
            {
                if (stream != null)
                {
                    stream.Dispose();
                    stream = null;
                }
                if (m_manualResetEvent != null)
                {
                    // Set before disposing so no waiting thread stays blocked.
                    m_manualResetEvent.Set();
                    m_manualResetEvent.Dispose();
                    m_manualResetEvent = null;
                }
            }

            if (File.Exists(FilePath))
            {
                File.Delete(FilePath);
            }
        }
    }
}
