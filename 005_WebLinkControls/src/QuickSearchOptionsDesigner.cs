/*
 * Design-time renderer for the quick search options control; it draws only its open and close
 * tags, with nothing between them, and cannot be resized.
 */
using System;
using System.Web.UI;

namespace WebLinkControls
{
    public sealed class QuickSearchOptionsDesigner : ScrollDesigner
    {
        public override bool AllowResize
        {
            get { return false; }
        }

        public override string GetDesignTimeHtml()
        {
            String ResultHTML = String.Empty;
            return RenderOpenTag() + ResultHTML + RenderCloseTag();
        }
    }
}
