/*
 * Holds one XML configuration file in memory as global settings, default settings and a list of
 * virtual directories. Refresh reads these objects, and Save writes them back. The constructor
 * calls Refresh at once, so a new instance is always populated. Every virtual directory is built
 * on top of the default settings and gets Owner set to this configuration. Refresh, Save and the
 * name lookup run under m_lock; the property getters and the VirtualDirectories setter do not.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;

namespace WLConfigUtility
{
    /// <summary>
    /// A configuration kept in an XML file:
    /// &lt;WebLinkConfiguration&gt; &lt;GlobalSettings .../&gt; &lt;DefaultSettings .../&gt;
    /// &lt;VirtualDirectory Name SiteID&gt;...&lt;/VirtualDirectory&gt;* &lt;/WebLinkConfiguration&gt;.
    /// </summary>
    public class WLConfig : WLConfigHelper
    {
        public const string ROOT_ELEMENT = "WebLinkConfiguration";
        public const string VDIR_ELEMENT = "VirtualDirectory";
        public const string DEFAULTS_ELEMENT = "DefaultSettings";
        public const string GLOBAL_ELEMENT = "GlobalSettings";

        private readonly object m_lock = new object();
        private readonly string m_filePath;
        /// <summary>
        /// Refresh replaces this list with a new one instead of changing it. A list a caller
        /// fetched before a Refresh keeps the old directories.
        /// </summary>
        private List<WLVirtualDirectory> m_virtualDirectories = new List<WLVirtualDirectory>();
        private WLVirtualDirectory m_defaultSettings;
        private GlobalSettings m_globalSettings;

        public WLConfig(string filePath)
        {
            m_filePath = filePath;
            Refresh();
        }

        /// <summary>The file this configuration is read from and saved to.</summary>
        public string FilePath
        {
            get { return m_filePath; }
        }

        public override List<WLVirtualDirectory> VirtualDirectories
        {
            get { return m_virtualDirectories; }
            set
            {
                // A null value becomes an empty list, so Save and the lookup can always iterate
                // it.
                m_virtualDirectories = value ?? new List<WLVirtualDirectory>();
                foreach (WLVirtualDirectory vdir in m_virtualDirectories)
                {
                    vdir.Owner = this;
                }
            }
        }

        public override WLVirtualDirectory DefaultSettings
        {
            get { return m_defaultSettings; }
        }

        public override GlobalSettings GlobalSettings
        {
            get { return m_globalSettings; }
        }

        public override bool TryGetWLVirtualDirectory(string name, out WLVirtualDirectory virtualDirectory)
        {
            lock (m_lock)
            {
                // Names match case-insensitively. With duplicate names the first in list order
                // wins; with no match the out value is null and the method returns false.
                virtualDirectory = m_virtualDirectories.Find(
                    delegate(WLVirtualDirectory vdir) { return string.Equals(vdir.Name, name, StringComparison.OrdinalIgnoreCase); });
            }
            return virtualDirectory != null;
        }

        public override void Refresh()
        {
            lock (m_lock)
            {
                XElement root;
                try
                {
                    // A missing file is not an error: it yields an empty root, so the defaults
                    // come from an empty element and the list of directories is empty.
                    root = File.Exists(m_filePath) ? XDocument.Load(m_filePath).Root : new XElement(ROOT_ELEMENT);
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry("Error reading configuration " + m_filePath, WLLogLevel.Error);
                    Logger.WriteLogEntry(ex, WLLogLevel.Error);
                    // A non-null m_defaultSettings means an earlier read succeeded, so a failed
                    // re-read keeps the old state. On the first read (from the constructor) it
                    // falls back to an empty root instead, so the properties are set after
                    // construction.
                    if (m_defaultSettings != null)
                    {
                        // keep what was read before
                        return;
                    }
                    root = new XElement(ROOT_ELEMENT);
                }

                m_globalSettings = new GlobalSettings(root.Element(GLOBAL_ELEMENT));
                // The defaults get null as their first argument, while each directory below gets
                // m_defaultSettings; a missing DefaultSettings element is replaced by an empty
                // one.
                m_defaultSettings = new WLVirtualDirectory(null, root.Element(DEFAULTS_ELEMENT) ?? new XElement(DEFAULTS_ELEMENT));
                m_defaultSettings.Owner = this;
                List<WLVirtualDirectory> vdirs = new List<WLVirtualDirectory>();
                foreach (XElement element in root.Elements(VDIR_ELEMENT))
                {
                    WLVirtualDirectory vdir = new WLVirtualDirectory(m_defaultSettings, element);
                    vdir.Owner = this;
                    vdirs.Add(vdir);
                }
                // The list is filled completely before it is assigned, so no reader sees a
                // half-built list.
                m_virtualDirectories = vdirs;
            }
        }

        public override void Save()
        {
            lock (m_lock)
            {
                // Writes the elements in a fixed order: global settings, default settings, then
                // the directories in list order.
                XElement root = new XElement(ROOT_ELEMENT,
                    m_globalSettings.ToXml(GLOBAL_ELEMENT),
                    m_defaultSettings.ToXml(DEFAULTS_ELEMENT));
                foreach (WLVirtualDirectory vdir in m_virtualDirectories)
                {
                    // Owner is set again, so directories that were added to the list directly
                    // still point at this configuration.
                    vdir.Owner = this;
                    root.Add(vdir.ToXml(VDIR_ELEMENT));
                }
                // GetFullPath makes a bare file name resolve against the current directory, so the
                // folder is never empty; CreateDirectory does nothing when the folder already
                // exists.
                string folder = Path.GetDirectoryName(Path.GetFullPath(m_filePath));
                Directory.CreateDirectory(folder);
                // written beside it and swapped in, so a reader never finds the file missing or half written
                string tempFile = m_filePath + ".tmp";
                new XDocument(root).Save(tempFile);
                if (File.Exists(m_filePath))
                {
                    // File.Replace swaps the new content in with no backup file. On the very first
                    // save there is nothing to replace, so the temporary file is moved instead.
                    File.Replace(tempFile, m_filePath, null);
                }
                else
                {
                    File.Move(tempFile, m_filePath);
                }
            }
        }
    }
}
