using System.Xml;

namespace WLWebDesigner
{
    /// <summary>
    /// Interface for form elements.
    /// </summary>
    internal interface i_FormElement
    {
        /// <summary>
        /// Generates XML for this element. (for use by SearchForms).
        /// </summary>
        /// <param name="xmldoc">The XML document the XML will be added to.</param>
        /// <returns>The XML node for this element.</returns>
        XmlNode GenerateXml(XmlDocument xmldoc);
    }
}
