using System;
using Microsoft.Win32;

namespace WLConfigUtility
{
    /// <summary>
    /// The install folder: the InstallPath value of the product's registry key (HKLM), else the
    /// default folder under Program Files. The same key and default as WebLinkCommon.InstallDir.
    /// </summary>
    public class InstallDir
    {
        public const string PROGRAM_KEY = @"SOFTWARE\Obnevio\Obnevio WebLink";
        public const string INSTALL_PATH_VALUE = "InstallPath";

        public static string Path
        {
            get
            {
                try
                {
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(PROGRAM_KEY))
                    {
                        string path = key == null ? null : key.GetValue(INSTALL_PATH_VALUE) as string;
                        if (!string.IsNullOrEmpty(path))
                        {
                            return path;
                        }
                    }
                }
                catch (Exception)
                {
                }
                // default to something
                return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\Obnevio\WebLink\";
            }
        }
    }
}
