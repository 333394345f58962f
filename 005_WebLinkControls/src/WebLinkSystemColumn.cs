using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Listing columns the controls ask for under their own names.
    /// </summary>
    public static class WebLinkSystemColumn
    {
        /// <summary>
        /// The colour of the entry's template.
        /// </summary>
        public static readonly SystemColumn EntryTemplateCustomColor = SystemColumn.TemplateColor;
    }
}
