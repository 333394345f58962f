/*
 * Checks WebStorageUtil's per-session storage. Cells are kept per session and cleared with it.
 * Sets and dictionaries are found by name whatever storage hints a lookup passes. WLDataStore
 * finds a job's file through a fresh store of the same kind, but not through one of another name.
 */
using System;
using System.IO;
using System.Linq;
using Obnevio.WebAccess.WebStorage;
using Xunit;

namespace WebLinkCommon.Tests
{
    public class WebStorageTests
    {
        [Fact]
        public void ACellWrittenIsReadBackInItsSessionOnly()
        {
            string session = Guid.NewGuid().ToString("N");
            // Each lookup is a new GetWebStorage call, so the value must outlive the object that
            // wrote it.
            WebStorageUtil.GetWebStorage(session).GetStorage<int>("OpenFolderId/repo").Write(42);

            // Read through a new lookup, with other storage hints, as another request would.
            IStorageCell<int> cell = WebStorageUtil.GetWebStorage(session).GetStorage<int>("OpenFolderId/repo", WebStorageTech.ASPSession, WebStorageType.Memory);
            Assert.Equal(42, cell.Read());
            // An unknown session reads the type's default, 0, rather than throwing.
            Assert.Equal(0, WebStorageUtil.GetWebStorage(Guid.NewGuid().ToString("N")).GetStorage<int>("OpenFolderId/repo").Read());

            // After the clear, the same session also reads the default again.
            WebStorageUtil.ClearSessionInProcStorage(session);
            Assert.Equal(0, WebStorageUtil.GetWebStorage(session).GetStorage<int>("OpenFolderId/repo").Read());
        }

        [Fact]
        public void SetsAndDictionariesAreSharedAndASetMayChangeWhileEnumerated()
        {
            IStateServer storage = WebStorageUtil.GetWebStorage(Guid.NewGuid().ToString("N"));
            // Non-generic and generic lookups with different tech and type hints both add to one
            // set. Enumerating that set returns "a" and "b".
            storage.GetSet("SessionIdsByRepository", WebStorageTech.Volatile, WebStorageType.Server).Add("a");
            storage.GetSet<string>("SessionIdsByRepository", WebStorageTech.Persistent, WebStorageType.Application).Add("b");

            var ids = storage.GetSet("SessionIdsByRepository");
            // Removing while enumerating must not throw, and it leaves the set empty.
            foreach (string id in ids)
            {
                ids.Remove(id);
            }
            Assert.Empty(storage.GetSet("SessionIdsByRepository"));

            // With false, an absent dictionary gives null; with true, it is created and kept.
            Assert.Null(storage.GetDictionary<DateTime>("PageCacheUpdated/repo", false));
            storage.GetDictionary<DateTime>("PageCacheUpdated/repo", true)["7"] = DateTime.MinValue;
            Assert.Equal(new[] { "7" }, storage.GetDictionary<DateTime>("PageCacheUpdated/repo", false).Keys.ToArray());
        }
    
        /// <summary>
        /// The smallest IStoredContent that carries the job's token, MIME type and alternate key.
        /// </summary>
        private class Job : IStoredContent
        {
            public Guid Token { get; set; }
            public string MimeType { get; set; }
            public string AlternateKey { get; set; }
        }

        [Fact]
        public void AJobsFileIsFoundThroughAnotherDataStoreOfItsKind()
        {
            var job = new Job { Token = Guid.NewGuid(), MimeType = "application/pdf", AlternateKey = "" };
            string exported = Path.GetTempFileName();
            File.WriteAllText(exported, "%PDF-1.4");
            try
            {
                // With false, the source file stays where it is, as the next assertion shows.
                WLDataStore.GetDataStore("pdf", "GeneratedPdf").SetFileContents(job, exported, false);
                Assert.True(File.Exists(exported));

                string stored = WLDataStore.GetDataStore("pdf", "GeneratedPdf").GetLocalFile(job);
                Assert.Equal("%PDF-1.4", File.ReadAllText(stored));
                // A store named "ExportJob" does not see the "GeneratedPdf" file and throws
                // FileNotFoundException.
                Assert.Throws<FileNotFoundException>(() => WLDataStore.GetDataStore("pdf", "ExportJob").GetLocalFile(job));
                File.Delete(stored);
            }
            finally
            {
                File.Delete(exported);
            }
        }
    }
}
