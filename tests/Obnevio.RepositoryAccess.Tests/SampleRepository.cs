using System;
using System.IO;
using Obnevio.RepositoryAccess;

namespace Obnevio.RepositoryAccess.Tests
{
    /// <summary>
    /// A private copy of the shipped sample repository (the tests write attributes and audit lines),
    /// found through the ObnevioRepositoryData setting the way a site finds it.
    /// </summary>
    internal static class SampleRepository
    {
        internal static readonly string Folder;

        static SampleRepository()
        {
            string shipped = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RepositoryData");
            Folder = Path.Combine(Path.GetTempPath(), "ra-tests-" + Guid.NewGuid().ToString("N"));
            foreach (string file in Directory.GetFiles(shipped, "*", SearchOption.AllDirectories))
            {
                string target = Path.Combine(Folder, file.Substring(shipped.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }
            Environment.SetEnvironmentVariable("ObnevioRepositoryData", Folder);
            AppDomain.CurrentDomain.DomainUnload += (s, e) => Directory.Delete(Folder, true);
        }

        internal static Session Connect(string user, string password)
        {
            var session = new Session();
            session.LogIn(user, password, new RepositoryRegistration(new Server("localhost"), "Sample"));
            return session;
        }
    }
}
