/*
 * Supplies fixed design-time markup with two sample notes, using the same CSS class names as the
 * running table and rows so the preview is styled alike, wrapped in the control's own open and
 * close tags.
 */
using System.Web.UI;
using System.ComponentModel.Design;

namespace WebLinkControls
{
    public sealed class StickyNoteDisplayDesigner : ScrollDesigner
    {
        public override string GetDesignTimeHtml()
        {
            string html = "<table cellpadding=0 cellspacing=0 class=StickyNoteDisplayTable>"
                + "<tr><td><div class=StickyNoteDisplayHeader>Sticky Note 1</div>"
                + "<div class=StickyNoteDisplayText>Text of first sticky note</div>"
                + "</td></tr>"
                + "<tr><td><div class=StickyNoteDisplayHeader>Sticky Note 2</div>"
                + "<div class=StickyNoteDisplayText>Text of second sticky note</div>"
                + "</td></tr></table>";

            return RenderOpenTag() + html + RenderCloseTag();
        }
    }
}
