/*
 * Applies an XSLT stylesheet to an XML document and returns the output text in a StringBuilder;
 * the stream overload wraps its inputs in readers and delegates.
 */
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using System.IO;
using System.Xml.XPath;

namespace WebLinkDesigner
{
    class Transform
    {
        public static StringBuilder xml2html(XPathDocument doc, XmlReader xslReader)
        {
            StringBuilder sb = new StringBuilder();

            try
            {
                XslCompiledTransform xsl = new XslCompiledTransform();
                xsl.Load(xslReader);
                // The writer uses the stylesheet's own output settings, such as its output method
                // and indentation.
                XmlWriter xw = XmlWriter.Create(sb, xsl.OutputSettings);
                xsl.Transform(doc, xw);
                xw.Close();
            }
            catch (FileNotFoundException fnf_e)
            {
                // Only a missing file is caught, and its message becomes the output text; any
                // other error propagates to the caller.
                sb.Append("XSL/XML file is missing. Error: " + fnf_e.Message);
            }
            return sb;
        }

        public static StringBuilder xmlStream2html(Stream xmlStream, TextReader xslTextReader)
        {
            XPathDocument xpathDoc = new XPathDocument(xmlStream);
            XmlReader xslReader = new XmlTextReader(xslTextReader);
            return xml2html(xpathDoc, xslReader);
        }
    }
}
