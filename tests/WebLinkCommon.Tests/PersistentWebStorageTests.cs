/*
 * Runs WebStorageUtil inside throwaway app domains that load a given configuration file. Each
 * domain is unloaded after one call, so a value read in a later domain can only come from the
 * configured folder. A final domain with no configuration shows that nothing carries over without
 * the setting.
 */
using System;
using System.IO;
using Obnevio.WebAccess.WebStorage;
using Xunit;

namespace WebLinkCommon.Tests
{
    /// <summary>
    /// Persistent mode, configured in an app domain of its own (the setting is read from the
    /// configuration file): what one domain writes, a later one (a restarted or another server)
    /// reads back.
    /// </summary>
    public class PersistentWebStorageTests
    {
        /// <summary>
        /// Derives from MarshalByRefObject, so the test holds a proxy and each call runs inside the
        /// new domain, under that domain's configuration.
        /// </summary>
        public class StorageProbe : MarshalByRefObject
        {
            public bool PersistentMode()
            {
                return WebStorageUtil.PersistentStorageMode();
            }

            /// <summary>
            /// Stores a cell value and a set member in one domain, so a later domain can check both
            /// kinds of storage.
            /// </summary>
            public void Write(string session, string key, string value, string member)
            {
                IStateServer storage = WebStorageUtil.GetWebStorage(session);
                storage.GetStorage<string>(key).Write(value);
                storage.GetSet("KnownRepositories").Add(member);
            }

            public string Read(string session, string key)
            {
                return WebStorageUtil.GetWebStorage(session).GetStorage<string>(key).Read();
            }

            public string[] Members(string session)
            {
                // The set is copied into a string array, which crosses the domain boundary by
                // value.
                return new System.Collections.Generic.List<string>(WebStorageUtil.GetWebStorage(session).GetSet("KnownRepositories")).ToArray();
            }
        }

        /// <summary>
        /// The application base is kept so the new domain can load this assembly. Unloading in
        /// finally drops all in-memory state, even when the action throws.
        /// </summary>
        private static T InDomain<T>(string configFile, Func<StorageProbe, T> action)
        {
            var setup = new AppDomainSetup
            {
                ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                ConfigurationFile = configFile
            };
            AppDomain domain = AppDomain.CreateDomain("storage-" + Guid.NewGuid().ToString("N"), null, setup);
            try
            {
                var probe = (StorageProbe)domain.CreateInstanceAndUnwrap(typeof(StorageProbe).Assembly.FullName, typeof(StorageProbe).FullName);
                return action(probe);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        [Fact]
        public void WhatOneProcessWroteAnotherReadsBack()
        {
            string folder = Path.Combine(Path.GetTempPath(), "webstorage-" + Guid.NewGuid().ToString("N"));
            string config = folder + ".config";
            File.WriteAllText(config,
                "<?xml version=\"1.0\"?><configuration><appSettings>" +
                "<add key=\"PersistentWebStorageFolder\" value=\"" + folder + "\" />" +
                "</appSettings></configuration>");
            try
            {
                string session = Guid.NewGuid().ToString("N");
                // The write and the mode check run in the same domain, under the config naming the
                // folder.
                Assert.True(InDomain(config, p => { p.Write(session, "PdfJob/1", "done", "weblink-repo"); return p.PersistentMode(); }));

                Assert.Equal("done", InDomain(config, p => p.Read(session, "PdfJob/1")));
                Assert.Equal(new[] { "weblink-repo" }, InDomain(config, p => p.Members(session)));

                // Without the setting nothing is shared between processes.
                Assert.Null(InDomain(null, p => p.Read(session, "PdfJob/1")));
            }
            finally
            {
                File.Delete(config);
                // Only present if something was written, so the test checks for it first.
                if (Directory.Exists(folder))
                {
                    Directory.Delete(folder, true);
                }
            }
        }
    }
}
