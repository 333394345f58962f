/*
 * Converts arrays of DisplayEntry to and from the Weblink.SearchResultsConfig XML layout. Writing
 * concatenates each entry's own XML inside the root element. Reading selects each DisplayEntry
 * element, parses its ModuleType and DisplayMode attributes as enum names, builds the entry
 * through DisplayEntryFactory, and then lets the entry read its Options child.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;

namespace WebLinkDesigner
{
    public class DisplayEntryHelper
    {
        public static string GenerateXml(DisplayEntry[] entries)
        {
            string xml = "<Weblink.SearchResultsConfig>";
            foreach (var e in entries)
            {
                xml += e.ToXml();
            }
            xml += "</Weblink.SearchResultsConfig>";
            return xml;             
        }

        public static DisplayEntry[] ReadEntriesFromFile(string filePath)
        {
            List<DisplayEntry> results = new List<DisplayEntry>();
            using (XmlReader reader = XmlReader.Create(filePath))
            {               
                XPathDocument entry = new XPathDocument(reader);
                XPathNavigator nav = entry.CreateNavigator();

                XPathNodeIterator iterator = nav.Select("/Weblink.SearchResultsConfig/DisplayEntry");
                while(iterator.MoveNext())
                {
                    //Read Attributes
                    string typeString = ReadAttribute(iterator.Current, "ModuleType");
                    // Enum.Parse is case-sensitive here, and it throws when the attribute is
                    // missing (null) or names no enum member, which aborts the whole read.
                    ModuleTypeEnum type = (ModuleTypeEnum)Enum.Parse(typeof(ModuleTypeEnum), typeString);
                    string name = ReadAttribute(iterator.Current, "Name");
                    string modeString = ReadAttribute(iterator.Current, "DisplayMode");
                    DisplayTypeEnum mode = (DisplayTypeEnum)Enum.Parse(typeof(DisplayTypeEnum), modeString);
                    
                    //Create entry
                    DisplayEntry entryObject = DisplayEntryFactory.GetDisplayEntry(type, name, mode);
                    entryObject.PopulateOptionsFromXml(iterator.Current);
                    results.Add(entryObject);
                }
            }
            return results.ToArray();            
        }

        private static string ReadAttribute(XPathNavigator node, string attributeName)
        {
            string result;
            // MoveToAttribute moves the shared navigator, so the finally block returns it to the
            // element; without that, later attribute reads and PopulateOptionsFromXml would start
            // from the attribute node. A missing attribute leaves the navigator in place and
            // returns null.
            if (node.MoveToAttribute(attributeName, ""))
            {
                try
                {
                    result = node.Value;
                }
                finally
                {
                    node.MoveToParent();
                }
            }
            else
                return null;
            return result;
        }
    }
}
