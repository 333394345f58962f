/*
 * Gives the install folder read from RegistrySettings, falling back to a fixed folder under
 * Program Files when reading it throws.
 */
using System;
using Microsoft.Win32;
using System.IO;

namespace WebLinkCommon
{
    class InstallDir
    {
        private const string PROGRAM_KEY = @"SOFTWARE\" +
            "Obnevio\\" +
            "Obnevio WebLink";

        public static string Path
        {
            get
            {
                // Any exception from reading the setting is ignored and the fallback is used.
                try
                {
                    using (RegistrySettings settings = new RegistrySettings())
                    {
                        return settings.InstallPath;
                    }
                }
                catch (Exception )
                {
                }
                // default to something
                return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\Obnevio\WebLink\";
            }
        }
    }
}
