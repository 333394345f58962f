/*
 * Form element kinds and an interface producing each element's XML node.
 */
using System.Xml;

namespace WLWebDesigner
{
    public enum FormElementType
    {
        FormElementText = 1,
        FormElementInput = 2
    }

    public interface i_FormElement
    {
        System.Xml.XmlNode GenerateXml(XmlDocument xmldoc);
    }
}
