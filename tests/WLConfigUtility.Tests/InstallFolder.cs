using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace WLConfigUtility.Tests
{
    /// <summary>
    /// A temporary install folder, named the way a run names it: Mono's registry store is pointed
    /// at a temporary folder (MONO_REGISTRY_PATH, read at the first registry access) and the
    /// product key's InstallPath names the folder. The tests that use it run one at a time.
    /// </summary>
    internal static class InstallFolder
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "wlconfig-tests-" + Guid.NewGuid().ToString("N"));
        public static readonly string InstallPath = Path.Combine(Root, "install") + Path.DirectorySeparatorChar;

        static InstallFolder()
        {
            Directory.CreateDirectory(InstallPath);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(InstallDir.PROGRAM_KEY))
            {
                key.SetValue(InstallDir.INSTALL_PATH_VALUE, InstallPath);
            }
            AppDomain.CurrentDomain.DomainUnload += delegate { Remove(); };
            AppDomain.CurrentDomain.ProcessExit += delegate { Remove(); };
        }

        private static void Remove()
        {
            try
            {
                Directory.Delete(Root, true);
            }
            catch (IOException)
            {
            }
        }

        public static void EnsureSet()
        {
            Assert.Equal(InstallPath, InstallDir.Path);
        }
    }

    [CollectionDefinition("install folder", DisableParallelization = true)]
    public class InstallFolderCollection
    {
    }
}
