using System;
using System.IO;
using WebLinkDesigner.ColorScheme;

namespace WebLinkDesigner.ColorScheme
{
    /// <summary>
    /// The colors used in the themes of the Web Client.
    /// </summary>
    class ColorScheme
    {
        /// <summary>
        /// Parsed stylesheet kept from the last read; GetCssString edits and reprints it, so
        /// ReadFromCssFile must run first.
        /// </summary>
        private RootNode m_cssRoot;

        /// <summary>
        /// Page background color. 
        /// </summary>
        public System.Drawing.Color BackgroundColor { get; set; }

        /// <summary>
        /// Metadata header color.
        /// </summary>
        public System.Drawing.Color MetadataColor { get; set; }

        /// <summary>
        /// Background color of search forms.
        /// </summary>
        public System.Drawing.Color SearchBackgroundColor { get; set; }

        /// <summary>
        /// Document viewer instructions background color.
        /// </summary>
        public System.Drawing.Color DocViewColor { get; set; }

        /// <summary>
        /// Sorter cell background color.
        /// </summary>
        public System.Drawing.Color SorterColor { get; set; }

        /// <summary>
        /// Set the colors from the colors given in a CSS file.
        /// </summary>
        /// <param name="filename">The name of the file which contains a CSS definition of the theme colors given this class .</param>
        public void ReadFromCssFile(string filename)
        {
            // Get the CSS text and parse it into a data model.
            var cssParser = new CssParser();
            // Parse errors propagate as exceptions and leave the previous model untouched.
            cssParser.Parse(File.ReadAllText(filename));
            m_cssRoot = cssParser.RootNode;

            // CssEditor makes it easier to update the model .
            var editor = new CssEditor(m_cssRoot);

            // Set the colors as defined in the CSS document. 
            BackgroundColor = ColorParser.ParseColor(editor.GetAttributeValue(".PageBackground", "background-color"));
            MetadataColor = ColorParser.ParseColor(editor.GetAttributeValue(".FieldsSectionTitle", "background-color"));
            SearchBackgroundColor = ColorParser.ParseColor(editor.GetAttributeValue(".DocumentRightToolbar","background-color"));
            DocViewColor = ColorParser.ParseColor(editor.GetAttributeValue(".ViewportFooterClass", "background-color"));
            SorterColor = ColorParser.ParseColor(editor.GetAttributeValue(".EntrySorterCell", "background-color"));
        }

        /// <summary>
        /// Save the colors defined by this class to a CSS file.
        /// </summary>
        /// <param name="filename">The name of the file to write</param>
        public void WriteToCssFile(string filename)
        {
            File.WriteAllText(filename, GetCssString());
        }

        /// <summary>
        /// Get the CSS formatted string for the colors defined by this class.
        /// </summary>
        /// <returns></returns>
        public string GetCssString()
        {
            // Edits go into the stored model in place, so repeated calls keep the latest values.
            var editor = new CssEditor(m_cssRoot);

            SetBackgroundColor(editor);
            SetMetadataColor(editor);
            SetSearchBackground(editor);
            SetDocViewColor(editor);
            SetSorterColor(editor);

            // The header is prepended on every write; stylesheet comments are dropped by
            // CssComment printing, so an old header never doubles.
            return CssHeader + m_cssRoot.ToString();
        }

        private void SetBackgroundColor(CssEditor editor)
        {
            // Only selectors that already declare background-color are changed; SetAttributeValue
            // adds nothing when absent.
            string[] classNames = new string[]{
                ".PageBackground",
                };
            foreach (var className in classNames)
            {
                editor.SetAttributeValue(className, "background-color", this.BackgroundColor);

            }
        }
        private void SetSorterColor(CssEditor editor)
        {
            string[] classNames = new string[]{
                ".EntrySorterCell",
                ".EntrySorterNameCell",
                };
            foreach (var className in classNames)
            {
                editor.SetAttributeValue(className, "background-color", this.SorterColor);

            }
        }
        private void SetDocViewColor(CssEditor editor)
        {
            string[] classNames = new string[]{
                ".ViewportFooterClass",
                ".DVBreadCrumb",
                };
            foreach (var className in classNames)
            {
                editor.SetAttributeValue(className, "background-color", this.DocViewColor);

            }
        }
        private void SetMetadataColor(CssEditor editor)
        {
            string[] classNames = new string[]{
                ".EmailDocumentHeader",
                ".LinksSectionTitle",
                ".VersionsSectionTitle",
                ".FieldsSectionTitle",
                ".TagsSectionTitle"
            };
            foreach (var className in classNames)
            {
                editor.SetAttributeValue(className, "background-color", this.MetadataColor);

            }
        }
        private void SetSearchBackground(CssEditor editor)
        {
            string[] classNames = new string[]{
                ".DocumentRightToolbar",
                ".DocumentRightToolbar8",
                ".SearchSubmitDiv",
                ".SearchFormCustomizeDiv",
            };
            foreach (var className in classNames)
            {
                editor.SetAttributeValue(className, "background-color", this.SearchBackgroundColor);

            }
        }
        private static string CssHeader
        {
            get
            {
                return string.Format(@"/*
 * Obnevio - Copyright (C) {0} Example Vendor Inc.
 */
", DateTime.Today.Year);
            }
        }

    }
}
