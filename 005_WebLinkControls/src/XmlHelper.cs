using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;

// The tests read search forms through the internal parser and service.

namespace WebLinkControls
{
    /// <summary>
    /// XML helpers of the search forms and the search-results layout: writing nested elements, reading
    /// attributes of a navigator, localizing template text and applying a stylesheet.
    /// </summary>
    internal static class XmlHelper
    {
        /// <summary>
        /// A localizable string in template text (a compiled search form's text, a search-results
        /// stylesheet) is written [[KEY]], KEY being a key of the Strings resources. Square brackets
        /// twice, so the token clashes neither with the {@attr} templates of XSLT nor with the
        /// %(token) references of a search summary.
        /// </summary>
        private static readonly Regex s_localizeToken = new Regex(@"\[\[([A-Za-z0-9_]+)\]\]", RegexOptions.Compiled);

        /// <summary>
        /// Writes the start tag of an element; disposing the result writes its end tag, so a using
        /// block encloses what the element holds.
        /// </summary>
        public static IDisposable AddElement(XmlWriter writer, string name)
        {
            writer.WriteStartElement(name);
            return new ElementCloser(writer);
        }

        /// <summary>
        /// The value of the node's attribute of that name (no namespace), or null when it has none.
        /// The navigator stays where it was.
        /// </summary>
        public static string ReadAttribute(XPathNavigator node, string name)
        {
            if (node.MoveToAttribute(name, string.Empty))
            {
                string value = node.Value;
                node.MoveToParent();
                return value;
            }
            return null;
        }

        /// <summary>
        /// Replaces each [[KEY]] of the text by the localized string of that key, passed through
        /// htmlEncode; the rest of the text, already XML, stays as it is. A token whose key has no
        /// string is left in place.
        /// </summary>
        public static string LocalizeXml(string text, Internationalizer strings, Func<string, string> htmlEncode)
        {
            if (string.IsNullOrEmpty(text) || text.IndexOf("[[", StringComparison.Ordinal) < 0)
            {
                return text;
            }
            return s_localizeToken.Replace(text, delegate(Match m)
            {
                string key = m.Groups[1].Value;
                string localized = strings.GetString(key);
                // GetString gives the key back when the resources lack it.
                if (localized == key)
                {
                    return m.Value;
                }
                return htmlEncode(localized);
            });
        }

        /// <summary>
        /// Drops the characters XML 1.0 cannot hold (control characters, lone surrogates), which
        /// page text captured by OCR may contain and XmlWriter refuses.
        /// </summary>
        public static string CleanText(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            StringBuilder sb = null;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (char.IsHighSurrogate(c) && i + 1 < text.Length && char.IsLowSurrogate(text[i + 1]))
                {
                    if (sb != null)
                    {
                        sb.Append(c).Append(text[i + 1]);
                    }
                    i++;
                    continue;
                }
                bool valid = XmlConvert.IsXmlChar(c);
                if (!valid && sb == null)
                {
                    sb = new StringBuilder(text.Length);
                    sb.Append(text, 0, i);
                }
                else if (valid && sb != null)
                {
                    sb.Append(c);
                }
            }
            return sb == null ? text : sb.ToString();
        }

        /// <summary>
        /// Transforms the XML by the stylesheet text and returns the output.
        /// </summary>
        public static string ApplyStylesheet(string xml, string xslText)
        {
            XslCompiledTransform transform = new XslCompiledTransform();
            using (XmlReader xslReader = XmlReader.Create(new StringReader(xslText)))
            {
                transform.Load(xslReader);
            }
            StringBuilder output = new StringBuilder();
            XmlWriterSettings settings = transform.OutputSettings.Clone();
            settings.ConformanceLevel = ConformanceLevel.Auto;
            using (XmlReader input = XmlReader.Create(new StringReader(xml)))
            using (XmlWriter writer = XmlWriter.Create(new StringWriter(output), settings))
            {
                transform.Transform(input, writer);
            }
            return output.ToString();
        }

        private sealed class ElementCloser : IDisposable
        {
            private readonly XmlWriter m_writer;

            public ElementCloser(XmlWriter writer)
            {
                m_writer = writer;
            }

            public void Dispose()
            {
                m_writer.WriteEndElement();
            }
        }
    }
}
