namespace WebLinkDesigner.ColorScheme
{
    /// <summary>
    /// Edits CSS data model to make it easier to change relevant attributes.
    /// </summary>
    class CssEditor
    {
        /// <summary>
        /// Shares the caller's tree; edits are visible to every holder of the same RootNode.
        /// </summary>
        RootNode m_root;
        public CssEditor(RootNode rootNode)
        {
            m_root = rootNode;
        }

        /// <summary>
        /// Set the value for the given attribute name.
        /// </summary>
        /// <param name="className">CSS class name.</param>
        /// <param name="attributeName">CSS attribute name (i.e. color)</param>
        /// <param name="value">System.Drawing.Color</param>
        /// <returns>True if the value was found and updated.</returns>
        public bool SetAttributeValue(string className, string attributeName, System.Drawing.Color value)
        {
            return SetAttributeValue(className, attributeName, ColorParser.ToString(value));
        }
        /// <summary>
        /// Set the value for the given attribute name.
        /// </summary>
        /// <param name="className">CSS class name.</param>
        /// <param name="attributeName">CSS attribute name (i.e. color)</param>
        /// <param name="value">value of the css attribute</param>
        /// <returns>True if the value was found and updated.</returns>
        public bool SetAttributeValue(string className, string attributeName, string value)
        {
            // Only the first matching rule and attribute is changed; later duplicates of the same
            // selector keep their old value.
            foreach (CssStyle child in m_root.Children)
            {
                // Selectors are compared as whole strings, so ".A" does not match a rule written
                // as "div .A".
                if (child.Selectors.Contains(className))
                {
                    foreach (CssAttribute attrib in child.Attributes)
                    {
                        if (attrib.Name == attributeName)
                        {
                            attrib.Value = value;
                            return true;
                        }
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Get the value for the given attribute name.
        /// </summary>
        /// <param name="className">CSS class name.</param>
        /// <param name="attributeName">CSS attribute name (i.e. color)</param>
        /// <returns>The value specified by the given css document, or an empty string
        /// if the attribute or class name could not be found.
        /// </returns>
        public string GetAttributeValue(string className, string attributeName)
        {
            // Same first-match lookup as SetAttributeValue, so reads and writes hit the same
            // declaration.
            foreach (CssStyle child in m_root.Children)
            {
                if (child.Selectors.Contains(className))
                {
                    foreach (CssAttribute attrib in child.Attributes)
                    {
                        if (attrib.Name == attributeName)
                        {
                            return attrib.Value;
                        }
                    }
                }
            }
            // Empty string for not found; ColorParser turns it into white.
            return "";
        }

    }
}
