using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Web.Hosting;
using System.Xml;

namespace WLConfigUtility
{
    /// <summary>Small helpers for the XML files of the designer and the site.</summary>
    public static class XmlConfigHelper
    {
        public static void AddAttribute(XmlDocument doc, XmlNode node, string name, string value)
        {
            XmlAttribute attribute = doc.CreateAttribute(name);
            attribute.Value = value ?? string.Empty;
            node.Attributes.Append(attribute);
        }

        public static XmlNode AddNode(XmlDocument doc, XmlNode parent, string name)
        {
            XmlNode node = doc.CreateElement(name);
            parent.AppendChild(node);
            return node;
        }

        /// <summary>The value of an attribute of the node, or null when it has none.</summary>
        public static string GetAttributeValue(XmlNode node, string name)
        {
            if (node == null || node.Attributes == null)
            {
                return null;
            }
            XmlAttribute attribute = node.Attributes[name];
            return attribute == null ? null : attribute.Value;
        }
    }

    /// <summary>Temporary files of an account (uploads) under the install folder's Temp folder.</summary>
    public class LocalDataStore
    {
        private readonly string m_folder;

        public LocalDataStore(string accountId)
        {
            m_folder = Path.Combine(Path.Combine(InstallDir.Path, "Temp"), string.IsNullOrEmpty(accountId) ? "Local" : accountId);
            Directory.CreateDirectory(m_folder);
        }

        public string GetLocalPath(Guid id)
        {
            return Path.Combine(m_folder, id.ToString("N"));
        }
    }

    /// <summary>
    /// Keeps the application from shutting down while a named long task (an export, a PDF) runs:
    /// each running task is registered with the hosting environment until it ends.
    /// </summary>
    public static class WLTaskManager
    {
        private static readonly Dictionary<string, ProtectedTask> s_tasks = new Dictionary<string, ProtectedTask>();

        public static void StartTaskProtection(string taskName)
        {
            lock (s_tasks)
            {
                if (s_tasks.ContainsKey(taskName))
                {
                    return;
                }
                ProtectedTask task = new ProtectedTask(taskName);
                s_tasks[taskName] = task;
                if (HostingEnvironment.IsHosted)
                {
                    HostingEnvironment.RegisterObject(task);
                }
            }
        }

        public static void EndTaskProtection(string taskName)
        {
            ProtectedTask task;
            lock (s_tasks)
            {
                if (!s_tasks.TryGetValue(taskName, out task))
                {
                    return;
                }
                s_tasks.Remove(taskName);
            }
            task.Finish();
        }

        private class ProtectedTask : IRegisteredObject
        {
            private readonly string m_name;
            private bool m_registered = true;

            public ProtectedTask(string name)
            {
                m_name = name;
            }

            public void Finish()
            {
                lock (this)
                {
                    if (m_registered && HostingEnvironment.IsHosted)
                    {
                        HostingEnvironment.UnregisterObject(this);
                    }
                    m_registered = false;
                }
            }

            public void Stop(bool immediate)
            {
                if (immediate)
                {
                    Logger.WriteLogEntry("Task " + m_name + " still running at shutdown", WLLogLevel.Warning);
                    Finish();
                }
            }
        }
    }

    /// <summary>Stand-in for the IIS configuration calls of the designer: IIS is not on this host, the calls are logged.</summary>
    public static class IISHelperUtility
    {
        public static void AddExtensionMappings(int siteId, string vdirName)
        {
            Logger.WriteLogEntry("IIS extension mappings for site " + siteId + ", " + vdirName + ": no IIS on this host", WLLogLevel.Info);
        }

        public static void DeleteVirtualDirectory(string vdirName, int siteId)
        {
            Logger.WriteLogEntry("IIS virtual directory " + vdirName + " of site " + siteId + ": no IIS on this host", WLLogLevel.Info);
        }
    }

    /// <summary>Secrets of the cloud deployment (appSettings).</summary>
    public static class WebStorageConfigurationData
    {
        public static string CatalystServicePassword
        {
            get { return ConfigurationManager.AppSettings["CatalystServicePassword"]; }
        }

        public static string PrometheusToken
        {
            get { return ConfigurationManager.AppSettings["PrometheusToken"]; }
        }
    }
}
