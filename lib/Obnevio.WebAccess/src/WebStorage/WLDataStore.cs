using System;
using System.IO;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// Files that jobs produce (exported PDFs and zips), one per job token, in a folder per
    /// application and category: under the persistent web storage folder in persistent mode,
    /// else under the temporary folder.
    /// </summary>
    [Serializable]
    public class WLDataStore
    {
        private readonly string m_application;
        private readonly string m_category;

        private WLDataStore(string application, string category)
        {
            m_application = application;
            m_category = category;
        }

        public static WLDataStore GetDataStore(string application, string category)
        {
            return new WLDataStore(application, category);
        }

        private string Folder
        {
            get
            {
                string root = WebStorageUtil.PersistentStorageMode()
                    ? Path.Combine(System.Configuration.ConfigurationManager.AppSettings[WebStorageUtil.PERSISTENT_FOLDER_SETTING], "DataStore")
                    : Path.Combine(Path.GetTempPath(), "WebLinkDataStore");
                return Path.Combine(Path.Combine(root, m_application), m_category);
            }
        }

        /// <summary>
        /// The path of the store's file for the token, with the extension appended ("" for none).
        /// </summary>
        public string GetLocalPath(Guid token, string extension)
        {
            string folder = Folder;
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, token.ToString("N") + (extension ?? ""));
        }

        /// <summary>
        /// Makes the file at path the content's file in the store, moving it or (moveFile false)
        /// copying it; a path that already is the content's file stays as it is.
        /// </summary>
        public void SetFileContents(IStoredContent content, string path, bool moveFile = true)
        {
            string target = GetLocalPath(content.Token, "");
            if (string.Equals(Path.GetFullPath(path), Path.GetFullPath(target), StringComparison.OrdinalIgnoreCase))
            {
                return;
            }
            if (File.Exists(target))
            {
                File.Delete(target);
            }
            if (moveFile)
            {
                File.Move(path, target);
            }
            else
            {
                File.Copy(path, target);
            }
        }

        /// <summary>
        /// The path of the content's file; throws FileNotFoundException when it has none.
        /// </summary>
        public string GetLocalFile(IStoredContent content)
        {
            string path = GetLocalPath(content.Token, "");
            if (!File.Exists(path))
            {
                throw new FileNotFoundException("The job has no stored file.", path);
            }
            return path;
        }
    }
}
