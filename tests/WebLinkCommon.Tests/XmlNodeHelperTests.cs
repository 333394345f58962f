/*
 * Builds XML fragments with XmlNodeHelper from attributes, child lists, child dictionaries and
 * text. It loads them under one root and reads the values back with XPath, so any escaping mistake
 * shows up as a load failure or a wrong value.
 */
using System.Collections.Generic;
using System.Xml;
using Xunit;

namespace WebLinkCommon.Tests
{
    public class XmlNodeHelperTests
    {
        [Fact]
        public void NodesCarryEscapedAttributesTextValuesAndChildren()
        {
            var attributes = new Dictionary<string, string> { { "FieldName", "A & \"B\"" } };
            // Each list item becomes its own FieldValue child; "<1>" must be escaped as text.
            string field = XmlNodeHelper.CreateXmlNode("Field", attributes, new List<string> { "<1>", "2" });
            // Each dictionary entry becomes a child element named by its key, holding its value as
            // text.
            string tag = XmlNodeHelper.CreateXmlNode("Tag", null, new Dictionary<string, string> { { "TagName", "x<y" } });
            // With both arguments null, the element is written with no children.
            string empty = XmlNodeHelper.CreateXmlNode("Fields", null, null);
            string text = XmlNodeHelper.CreateXmlNode("TagCount", null, "3");
            // Each entry becomes an Entry element under TranslatedStrings, with Key and Value
            // attributes.
            string translations = XmlNodeHelper.CreateTranslationsNode(new Dictionary<string, string> { { "FIELDS", "Champs & co" } });

            var doc = new XmlDocument();
            doc.LoadXml("<Root>" + field + tag + empty + text + translations + "</Root>");

            Assert.Equal("A & \"B\"", doc.SelectSingleNode("/Root/Field/@FieldName").Value);
            XmlNodeList values = doc.SelectNodes("/Root/Field/FieldValue");
            Assert.Equal(2, values.Count);
            Assert.Equal("<1>", values[0].InnerText);
            Assert.Equal("x<y", doc.SelectSingleNode("/Root/Tag/TagName").InnerText);
            Assert.False(doc.SelectSingleNode("/Root/Fields").HasChildNodes);
            Assert.Equal("3", doc.SelectSingleNode("/Root/TagCount").InnerText);
            Assert.Equal("Champs & co", doc.SelectSingleNode("/Root/TranslatedStrings/Entry[@Key='FIELDS']/@Value").Value);
        }
    }
}
