using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace WebLinkCommon
{
    /// <summary>
    /// Builds the XML fragments that the display controls append to the documents their XSL
    /// stylesheets transform. Text and attribute values are escaped.
    /// </summary>
    public static class XmlNodeHelper
    {
        /// <summary>
        /// An element with the given attributes and content: null gives an empty element, a
        /// string its text, a dictionary one child element per entry (name = key, text = value),
        /// any other list of strings one FieldValue child per value, e.g.
        /// &lt;Field FieldName="Name"&gt;&lt;FieldValue&gt;Value&lt;/FieldValue&gt;&lt;/Field&gt;.
        /// </summary>
        public static string CreateXmlNode(string name, IDictionary<string, string> attributes, object content)
        {
            return Write(writer =>
            {
                writer.WriteStartElement(name);
                if (attributes != null)
                {
                    foreach (KeyValuePair<string, string> attribute in attributes)
                    {
                        writer.WriteAttributeString(attribute.Key, attribute.Value ?? "");
                    }
                }

                if (content is string)
                {
                    writer.WriteString((string)content);
                }
                else if (content is IDictionary<string, string>)
                {
                    foreach (KeyValuePair<string, string> child in (IDictionary<string, string>)content)
                    {
                        writer.WriteElementString(child.Key, child.Value ?? "");
                    }
                }
                else if (content is IEnumerable<string>)
                {
                    foreach (string value in (IEnumerable<string>)content)
                    {
                        writer.WriteElementString("FieldValue", value ?? "");
                    }
                }
                else if (content != null)
                {
                    writer.WriteString(content.ToString());
                }
                writer.WriteEndElement();
            });
        }

        /// <summary>
        /// The localized strings a stylesheet shows, as
        /// &lt;TranslatedStrings&gt;&lt;Entry Key="..." Value="..."/&gt;...&lt;/TranslatedStrings&gt;.
        /// </summary>
        public static string CreateTranslationsNode(Dictionary<string, string> translations)
        {
            return Write(writer =>
            {
                writer.WriteStartElement("TranslatedStrings");
                if (translations != null)
                {
                    foreach (KeyValuePair<string, string> translation in translations)
                    {
                        writer.WriteStartElement("Entry");
                        writer.WriteAttributeString("Key", translation.Key);
                        writer.WriteAttributeString("Value", translation.Value ?? "");
                        writer.WriteEndElement();
                    }
                }
                writer.WriteEndElement();
            });
        }

        private static string Write(System.Action<XmlWriter> write)
        {
            XmlWriterSettings settings = new XmlWriterSettings
            {
                OmitXmlDeclaration = true,
                ConformanceLevel = ConformanceLevel.Fragment
            };
            using (StringWriter text = new StringWriter())
            {
                using (XmlWriter writer = XmlWriter.Create(text, settings))
                {
                    write(writer);
                }
                return text.ToString();
            }
        }
    }
}
