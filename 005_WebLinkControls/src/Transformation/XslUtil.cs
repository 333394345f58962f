/*
 * Runs XSLT stylesheets over XML input and returns the output as text. XML2HTML compiles the
 * stylesheet on every call and writes into a StringBuilder using the stylesheet's own output
 * settings. XML2XML compiles each stylesheet path once into a static cache shared by all threads
 * under a reader-writer lock, and a file watcher per cached path clears its entry when the file is
 * written, so the next call recompiles it. When a transform fails, xml2xml falls back to a second
 * stylesheet if one is given, else to the input document's XML.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Text;
using System.Threading;
using Web.Util;
using WLConfigUtility;

namespace Transformation
{
    public class XML2HTML
    {
        public static StringBuilder xml2html(XPathDocument doc, string xsl)
        {
            StringBuilder sb = new StringBuilder();
            try
            {
                XslCompiledTransform xt = new XslCompiledTransform();
                // Loading without settings uses the default XsltSettings. Only a missing file is
                // caught below, so other load or transform errors reach the caller.
                xt.Load(xsl);
                using (XmlWriter writer = XmlWriter.Create(sb, xt.OutputSettings))
                {
                    xt.Transform(doc, writer);
                }
            }
            catch (System.IO.FileNotFoundException exc)
            {
                // The error text is appended after whatever the transform had already written.
                sb.Append("XSL/XML file is missing. Error: " + exc.Message);
                Logger.WriteLogEntry(exc, WLLogLevel.Error);
            }
            return sb;
        }

        public static StringBuilder xml2html(XmlDocument xml, string xsl)
        {
            MemoryStream st = new MemoryStream();
            xml.Save(st);
            // Save leaves the stream at its end, and XPathDocument reads from the current
            // position, so without the reset it would find no content.
            st.Position = 0; //Reset position in order to read from it in readXML!
            XPathDocument doc = new XPathDocument(st);
            return xml2html(doc, xsl);
        }

        public static StringBuilder xml2html(string xml, string xsl)
        {
            // XPathDocument(string) treats the argument as a file path or URI to load, not as XML
            // text.
            XPathDocument doc = new XPathDocument(xml);
            return xml2html(doc, xsl);
        }
    }

    public class XML2XML
    {
        /// <summary>
        /// Guards s_transforms; the watcher callbacks also take the writer lock.
        /// </summary>
        static private ReaderWriterLockSlim s_rwLock = new ReaderWriterLockSlim();
        /// <summary>
        /// Compiled stylesheets by path. A null value means the file changed and must be
        /// recompiled; its watcher is still in place.
        /// </summary>
        static private Dictionary<string, XslCompiledTransform> s_transforms = new Dictionary<string, XslCompiledTransform>();

        public static string xml2xml(IXPathNavigable doc, string xsl, string embeddedXSL)
        {
            string output = "";

            //only use memory stream to avoid additional disk read/write
            //in addition, adding new line characters to the inner content provides no benefit, since file content will be transformed into one long string at the end anyway
            MemoryStream stream = new MemoryStream();
            XslCompiledTransform xt;
            // Fragment conformance lets the output lack a single root element or have several
            // top-level nodes.
            XmlWriterSettings writerSettings = new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment };
            using (XmlWriter writer = XmlWriter.Create(stream, writerSettings))
            {
                try
                {
                    xt = GetTransform(xsl);
                    xt.Transform(doc, writer);
                    // Substring(1) drops the first decoded character, the byte-order mark written
                    // by the UTF-8 writer.
                    output += System.Text.Encoding.UTF8.GetString(stream.ToArray()).Substring(1);
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.Warning);
                    XPathNavigator nav = doc.CreateNavigator();
                    try
                    {
                        if (embeddedXSL != null)
                        {
                            xt = GetTransform(embeddedXSL);
                            // A separate stream and writer keep the fallback output apart from
                            // anything the failed first transform wrote.
                            using (MemoryStream fallbackStream = new MemoryStream())
                            using (XmlWriter fallbackWriter = XmlWriter.Create(fallbackStream, writerSettings))
                            {
                                xt.Transform(doc, fallbackWriter);
                                fallbackWriter.Flush();
                                output = System.Text.Encoding.UTF8.GetString(fallbackStream.ToArray()).Substring(1);
                            }
                        }
                        else
                        {
                            // With no fallback stylesheet, the input document's own XML is
                            // returned untransformed, and the same happens if the fallback fails.
                            output = nav.OuterXml;
                        }
                    }
                    catch (Exception ex2)
                    {
                        Logger.WriteLogEntry(ex2, WLLogLevel.Warning);
                        output = nav.OuterXml;
                    }
                }
                return output;
            }
        }

        private static XslCompiledTransform GetTransform(string xslPath)
        {            
            // Set to true only for a cached null entry, which means a watcher already exists, so
            // no second watcher is created for that path.
            bool shouldWatch = false;
            XslCompiledTransform result;            
            using (Lock.GetReaderLock(s_rwLock))
            {
                if (s_transforms.TryGetValue(xslPath, out result))
                {
                    if (result != null)
                        return result;
                    shouldWatch = true;
                }
            }

            // Compiled outside any lock, so readers aren't blocked; two callers missing at once
            // may both compile, and the last one stored wins. These settings turn off the XSLT
            // document() function and allow embedded script.
            XsltSettings xsltSettings = new XsltSettings(false, true);
            result = new XslCompiledTransform();
            result.Load(xslPath, xsltSettings, new XmlUrlResolver());
            using (Lock.GetWriterLock(s_rwLock))
            {
                s_transforms[xslPath] = result;

                if(!shouldWatch)
                    SetFileWatcher(xslPath);
            }
            return result;
        }

        private static void SetFileWatcher(string path)
        {
            FileSystemWatcher watcher = new FileSystemWatcher();
            // Watches only this file's last-write time. The Changed handler runs on a background
            // thread and sets the cache entry to null instead of removing it, which is how
            // GetTransform knows not to add another watcher.
            watcher.Path = Path.GetDirectoryName(path);
            watcher.Filter = Path.GetFileName(path);
            watcher.NotifyFilter = NotifyFilters.LastWrite;
            watcher.Changed += (source, args) => {
                using (Lock.GetWriterLock(s_rwLock))
                {
                    s_transforms[path] = null;
                }
            };
            watcher.EnableRaisingEvents = true;
        }

        public static string xml2xml(IXPathNavigable doc, string xslPath)
        {
            return xml2xml(doc, xslPath, null);
        }

        public static string xml2xml(string xml, string xslPath, string embeddedStylesheetPath)
        {
            XPathDocument doc = new XPathDocument(xml);
            return xml2xml(doc, xslPath, embeddedStylesheetPath);
        }

        public static string xml2xml(string xml, string xslPath)
        {
            return xml2xml(xml, xslPath, null);
        }
    }
}
