/*
 * Round-trips the web configuration through the temporary install folder. Each test builds a
 * WLVirtualDirectory against ConfigurationData.LocalConfiguration, saves or changes it, then
 * checks what comes back, either after Refresh or from a second ConfigurationData read from the
 * same file. LocalConfiguration is one shared object over one shared file, so each test first
 * replaces VirtualDirectories with its own list. The collection attribute keeps these tests from
 * running in parallel with the search form tests.
 */
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace WLConfigUtility.Tests
{
    [Collection("install folder")]
    public class ConfigurationTests
    {
        public ConfigurationTests()
        {
            // Each test first asserts that InstallDir.Path resolves to the temporary folder, so it
            // fails before writing anything if the registry setup did not take.
            InstallFolder.EnsureSet();
        }

        /// <summary>
        /// The password argument is stored as given, so the first test passes the output of
        /// IConfigurationData.Encrypt, and the file check expects only that form on disk.
        /// </summary>
        private static RepositoryInfo SampleRepository(int dbid, string password)
        {
            return new RepositoryInfo(dbid, "Sample", "localhost", "Sample repository", "admin", password,
                false, "DOMAIN", true, true, false, false);
        }

        // The designer saves a virtual directory with its repositories; the site reads it back
        // from the configuration file in the install folder.
        [Fact]
        public void SavedConfigurationIsReadBackWithLoginEntriesAndEncryptedPassword()
        {
            WLConfig config = WLConfigHelper.GetConfiguration("any-account");
            // The account name plays no part here: the test expects the very same shared
            // LocalConfiguration instance back.
            Assert.Same(ConfigurationData.LocalConfiguration, config);
            WLVirtualDirectory vdir = new WLVirtualDirectory(config.DefaultSettings, "WebLink", 1);
            vdir.AddRepository(SampleRepository(0, IConfigurationData.Encrypt("s3cret")));
            // This repository has no user name or password, and the last assertion of the
            // read-back expects it to report anonymous authentication.
            vdir.AddRepository(new RepositoryInfo(1, "Other", "localhost", "Other", null, null, true, null, true, false, true, false));
            // Making DBID 1 the default means GetDefaultLoginEntry must resolve to the Other
            // repository.
            vdir.AssignedDefaultDBID = 1;
            config.VirtualDirectories = new List<WLVirtualDirectory> { vdir };
            config.Save();

            string file = Path.Combine(InstallFolder.InstallPath, ConfigurationData.CONFIG_FILE_NAME);
            // The plain password must not appear in the saved file; Decrypt turns the stored value
            // back into s3cret further down.
            Assert.DoesNotContain("s3cret", File.ReadAllText(file));

            // A second, independent reader of the same file, which later acts as the other writer.
            ConfigurationData reread = new ConfigurationData(file);
            WLVirtualDirectory found;
            // Lookups are expected to ignore case: weblink finds WebLink and sample finds Sample.
            Assert.True(reread.TryGetWLVirtualDirectory("weblink", out found));
            Assert.Equal(2, found.LoginEntries.Count);
            LoginEntry entry = found.GetLoginEntryByRepoName("sample");
            Assert.Equal(0, entry.DBID);
            Assert.Equal("localhost", entry.Server);
            Assert.Equal("Sample repository", entry.DisplayName);
            Assert.Equal("admin", entry.Username);
            Assert.Equal("DOMAIN", entry.DefaultDomain);
            Assert.True(entry.AutoLogin);
            Assert.True(entry.ShowLatestVersionOnly);
            Assert.False(entry.UseAnonymousAuthentication());
            Assert.Equal("s3cret", IConfigurationData.Decrypt(entry.Password));
            Assert.Equal("Other", found.GetDefaultLoginEntry().Database);
            Assert.True(found.GetLoginEntryByDBID(1).UseAnonymousAuthentication());

            // another writer changes the file; Refresh brings the change in
            found.ClearRepositories();
            // found belongs to reread, not config, so config still holds both entries until
            // Refresh reloads the file.
            reread.Save();
            config.Refresh();
            WLVirtualDirectory refreshed;
            Assert.True(config.TryGetWLVirtualDirectory("WebLink", out refreshed));
            Assert.Empty(refreshed.LoginEntries);
            // An unknown directory name returns false rather than throwing.
            Assert.False(config.TryGetWLVirtualDirectory("Missing", out refreshed));
        }

        [Fact]
        public void UnsetSettingsTakeTheDefaultSettingsThenTheBuiltInDefault()
        {
            WLConfig config = ConfigurationData.LocalConfiguration;
            // Set on the shared defaults that the directory below is built from; the directory
            // itself leaves ShowHomeLink unassigned.
            config.DefaultSettings.ShowHomeLink = false;
            config.DefaultSettings.AssignedSMTPServer = "mail.example";
            WLVirtualDirectory vdir = new WLVirtualDirectory(config.DefaultSettings, "WebLink", 1);
            vdir.AssignedSMTPServer = "smtp.local";
            vdir.AssignedMinFieldsInTemplateSearch = 3;
            config.VirtualDirectories = new List<WLVirtualDirectory> { vdir };
            config.Save();
            // Save then Refresh, so the assertions run against the directory read back from the
            // file, not the object built above.
            config.Refresh();

            WLVirtualDirectory found;
            Assert.True(config.TryGetWLVirtualDirectory("WebLink", out found));
            // unset here: the configuration's default settings
            Assert.False(found.ShowHomeLink);
            // unset here and there: the built-in default
            Assert.Null(found.AssignedShowDocViewBreadcrumb);
            Assert.True(found.ShowDocViewBreadcrumb);
            Assert.Null(found.AssignedEnableWatermark);
            Assert.False(found.EnableWM);
            // Null Assigned values with resolved values show the built-in defaults: breadcrumb on,
            // watermark off, fuzzy search OFF, DBID 0 and the Error log level.
            Assert.Equal("OFF", found.SearchFuzzyType);
            Assert.Null(found.AssignedDefaultDBID);
            Assert.Equal(0, found.DefaultDBID);
            Assert.Equal((int)WLLogLevel.Error, found.LogLevel);
            // assigned here: the directory's own value
            Assert.Equal("smtp.local", found.SMTPServer);
            Assert.Equal(3, found.MinFieldsInTemplateSearch);

            // clearing an assignment brings the default back
            found.AssignedSMTPServer = null;
            // Example: once smtp.local is cleared, mail.example from the defaults comes through
            // without Save or Refresh, so the fallback is expected to be resolved when the
            // property is read.
            Assert.Equal("mail.example", found.SMTPServer);
        }

        // The designer renames a search form and points its bookmark at the new id.
        [Fact]
        public void SavedBookmarksComeBackWithTheirType()
        {
            WLConfig config = ConfigurationData.LocalConfiguration;
            WLVirtualDirectory vdir = new WLVirtualDirectory(config.DefaultSettings, "WebLink", 1);
            config.VirtualDirectories = new List<WLVirtualDirectory> { vdir };
            BookmarkConfiguration bookmarks = vdir.BookmarkConfiguration;
            WLBookmark.BOOKMARK_TYPE type;
            // The assertions below expect the read-back type to equal Searchform yet print as
            // SEARCH_FORM, so both names stand for the same value.
            Assert.True(System.Enum.TryParse("SEARCH_FORM", out type));
            WLBookmark bookmark = new WLBookmark(type, "Invoices", "Invoices");
            bookmark.DisplayText = "Find invoices";
            // GetRepositoryBookmarks is called twice for Sample; the count of 2 expects both calls
            // to reach the same collection.
            bookmarks.GetRepositoryBookmarks("Sample").AddBookmark(bookmark);
            bookmarks.GetRepositoryBookmarks("Sample").AddBookmark(new WLBookmark(WLBookmark.BOOKMARK_TYPE.FOLDER, "1", "Root"));
            vdir.SaveBookmarkConfiguration(bookmarks);
            config.Refresh();

            WLVirtualDirectory found;
            Assert.True(config.TryGetWLVirtualDirectory("WebLink", out found));
            RepositoryBookmarks saved = found.BookmarkConfiguration.GetRepositoryBookmarks("Sample");
            // Insertion order is kept: the search form bookmark added first comes back first.
            Assert.Equal(2, saved.Count);
            Assert.Equal(WLBookmark.BOOKMARK_TYPE.Searchform, saved[0].BookmarkType);
            Assert.Equal("SEARCH_FORM", saved[0].BookmarkType.ToString());
            Assert.Equal("Find invoices", saved[0].DisplayText);
            Assert.Equal("Root", saved[1].DisplayText);
            // A repository with no bookmarks yields an empty collection rather than null.
            Assert.Equal(0, found.BookmarkConfiguration.GetRepositoryBookmarks("Other").Count);
        }

        // Entries go to the log file in the install folder when they are at least as severe as
        // the LogLevel of the site's virtual directory (the rule WLConnection.LogError applies).
        [Fact]
        public void LoggerWritesEntriesAtLeastAsSevereAsTheDirectorysLogLevel()
        {
            WLConfig config = ConfigurationData.LocalConfiguration;
            WLVirtualDirectory vdir = new WLVirtualDirectory(config.DefaultSettings, WLConfigHelper.DefaultVirtualDirectoryName, 1);
            // With WARNING as the threshold, Verbose and Normal fall below it, while ERRORS,
            // Critical and Warn are expected to reach it.
            vdir.AssignedLogLevel = (int)WLLogLevel.WARNING;
            config.VirtualDirectories = new List<WLVirtualDirectory> { vdir };

            // No Save or Refresh comes first: the test expects the logger to see the level
            // assigned on the live directory.
            Logger.WriteLogEntry("dropped-debug", WLLogLevel.Verbose);
            Logger.WriteLogEntry("dropped-info", WLLogLevel.Normal);
            Logger.WriteLogEntry("kept-errors", WLLogLevel.ERRORS);
            Logger.WriteLogEntry(new System.InvalidOperationException("kept-exception"), WLLogLevel.Critical);
            Logger.WriteLogEntry("kept-warn", WLLogLevel.Warn);
            // With the assignment cleared, the built-in Error level applies, as the previous test
            // shows, so a Warning entry is dropped.
            vdir.AssignedLogLevel = null;
            Logger.WriteLogEntry("dropped-warning-at-default-level", WLLogLevel.Warning);

            Assert.StartsWith(InstallFolder.InstallPath, Logger.LogFilePath);
            string log = File.ReadAllText(Logger.LogFilePath);
            Assert.Contains("kept-errors", log);
            Assert.Contains("kept-exception", log);
            Assert.Contains("kept-warn", log);
            // Every dropped message contains the word dropped, so this one check covers all three.
            Assert.DoesNotContain("dropped", log);
        }
    }
}
