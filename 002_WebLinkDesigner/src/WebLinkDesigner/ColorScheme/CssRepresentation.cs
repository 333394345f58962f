using System.Collections.Generic;
using System.Text;


namespace WebLinkDesigner.ColorScheme
{
    // Tree representation of an html css file.
    abstract class CssNode
    {
        protected const string CRLF = "\r\n";
    }
    /// <summary>
    /// Class which represents the root of the CSS data model.
    /// </summary>
    class RootNode : CssNode
    {
        public List<CssNode> Children = new List<CssNode>();

        /// <summary>
        /// Every node is followed by a blank CRLF, so rules come out separated by an empty line.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            foreach (var node in Children)
            {
                sb.Append(node.ToString());
                sb.Append(CRLF);
            }
            return sb.ToString();
        }
    }
    /// <summary>
    /// Class which represents a Css comment.
    /// </summary>
    class CssComment : CssNode
    {
        public string CommentString;
        public CssComment(string comment)
        {
            CommentString = comment;
        }
        public override string ToString()
        {
            // Comments print as nothing, so all stylesheet comments are lost on write.
            return "";
        }
    }
    /// <summary>
    /// Class which represents a CSS attribute and its value.
    /// </summary>
    class CssAttribute : CssNode
    {
        public string Name;
        public string Value;
        public CssAttribute(string name, string value)
        {
            Name = name;
            Value = value;
        }
        public override string ToString()
        {
            // Always tab-indented with a trailing semicolon, whatever the input layout.
            return string.Format("\t{0}: {1};\r\n", Name, Value);
        }
    }
    /// <summary>
    /// Class which represents a CSS style, consisting of a list of selectors
    /// and a list of attributes describing their value.
    /// </summary>
    class CssStyle : CssNode
    {
        public List<string> Selectors = new List<string>();
        public List<CssAttribute> Attributes = new List<CssAttribute>();

        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.Append(string.Join(", ", Selectors.ToArray()));
            sb.Append("\r\n{\r\n");
            foreach (var attr in Attributes)
            {
                sb.Append(attr.ToString());
            }
            sb.Append("}\r\n");
            return sb.ToString();
        }
    }   
}
