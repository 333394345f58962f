/*
 * Reads the installation-wide settings from the attributes of one XML element into a name-to-value
 * map and answers typed lookups from it, with a fixed default for each setting that is absent or
 * unreadable. The public constructor takes a copy of the local configuration's settings by writing
 * them to XML with ToXml and reading that element back, and ToXml writes the map out the same way.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace WLConfigUtility
{
    /// <summary>Settings that hold for the whole installation (the GlobalSettings element).</summary>
    public class GlobalSettings
    {
        /// <summary>
        /// Keys compare ignoring case, so attributes named usesecurityheaders and
        /// UseSecurityHeaders are one setting; when an element has both, the later attribute wins.
        /// </summary>
        private readonly Dictionary<string, string> m_values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The global settings of the local configuration.</summary>
        public GlobalSettings()
            : this(ToElement(ConfigurationData.LocalConfiguration.GlobalSettings))
        {
        }

        internal GlobalSettings(XElement element)
        {
            // A null element, as ToElement gives for null settings, leaves the map empty, so every
            // property returns its default.
            if (element != null)
            {
                foreach (XAttribute attribute in element.Attributes())
                {
                    m_values[attribute.Name.LocalName] = attribute.Value;
                }
            }
        }

        public bool DisableGzipOnEdocDownload
        {
            get { return GetBool("DisableGzipOnEdocDownload", false); }
        }

        public bool UseSecurityHeaders
        {
            // Unlike the other flags, this one is on when the attribute is absent.
            get { return GetBool("UseSecurityHeaders", true); }
        }

        /// <summary>The style of search-hit highlighting in documents (the designer's highlightStyle).</summary>
        public int MonochromeDocumentSearchHighlighting
        {
            get { return GetInt("MonochromeDocumentSearchHighlighting", 0); }
        }

        /// <summary>Page text is shown as it is, in a pre block, instead of as spans.</summary>
        public bool FixedSpaceText
        {
            get { return GetBool("FixedSpaceText", false); }
        }

        internal XElement ToXml(string elementName)
        {
            XElement element = new XElement(elementName);
            foreach (KeyValuePair<string, string> pair in m_values)
            {
                element.SetAttributeValue(pair.Key, pair.Value);
            }
            return element;
        }

        private static XElement ToElement(GlobalSettings settings)
        {
            return settings == null ? null : settings.ToXml(WLConfig.GLOBAL_ELEMENT);
        }

        private bool GetBool(string name, bool defaultValue)
        {
            string value;
            return m_values.TryGetValue(name, out value) ? WLConfigHelper.GetBooleanValue(value, defaultValue) : defaultValue;
        }

        private int GetInt(string name, int defaultValue)
        {
            string value;
            int result;
            // An absent value or one that is not an integer gives the default: "2" gives 2, "abc"
            // gives 0.
            return m_values.TryGetValue(name, out value) && int.TryParse(value, out result) ? result : defaultValue;
        }
    }
}
