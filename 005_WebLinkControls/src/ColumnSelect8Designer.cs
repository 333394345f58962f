/*
 * Supplies the design-time preview for a column-selection control. The preview is a fixed HTML
 * mock-up with a column-type dropdown, an available-columns list, add and move links, a
 * selected-columns list and a Remove button. The table is literal text, and only the wrapping tags
 * come from the ScrollDesigner base.
 */
using System;
using System.Web.UI;

namespace WebLinkControls
{
    public sealed class ColumnSelect8Designer : ScrollDesigner 
    {
        /// <summary>
        /// Returning false means the control is not offered for resizing on the design surface.
        /// </summary>
        public override bool AllowResize { get { return false; } }
        
        /// <summary>
        /// The table uses four-column rows. A prompt row comes first, then the type dropdown with
        /// Basic preselected. Next come the two lists, with the add link between them and the up
        /// and down links beside the selected list, and Remove sits under the selected list. The
        /// CSS class names give the preview its look.
        /// </summary>
        public override string GetDesignTimeHtml()
        {
            // build a table
            string designTimeHtml = "<table cellpadding=0 cellspacing=0>" +
                "<tr>" +
                "<td colspan=2>" +
                "<div class=ColumnSelectText>Choose Displayed Columns:</div>" +
                "</td>" +
                "<td colspan=2>" +
                "</td>" +
                "</tr>" +
                "<tr>" +
                "<td colspan=2 class=ColumnSelectTypeCell>" +
                "<select>" +
                "<option selected=selected value=B>Basic</option>" +
                "<option>Template</option>" +
                "<option>Record</option>" +
                "</select>" +
                "</td>" +
                "<td colspan=2>" +
                "<div class=ColumnSelectText>Columns Selected:</div>" +
                "</td>" +
                "</tr>" +
                "<tr>" +
                "<td>" +
                "<select class=ColumnSelectChoiceList size=6>" +
                "<option>Date Created</option>" +
                "<option>Entry Type</option>" +
                "<option>ID</option>" +
                "<option>Is Indexed</option>" +
                "<option>Is Latest Version</option>" +
                "<option>Date Modified</option>" +
                "<option>Shortcut Target</option>" +
                "<option>Mime Type</option>" +
                "<option>Page Count</option>" +
                "<option>OCRd</option>" +
                "<option>Permissions</option>" +
                "<option>Template ID</option>" +
                "<option>Version</option>" +
                "<option>Volume Name</option>" +
                "</select>" +
                "</td>" +
                "<td class=ColumnSelectAddCell>" +
                "<a class=ColumnSelectAddLink></a>" +
                "</td>" +
                "<td>" +
                "<select class=ColumnSelectSelectedList size=6>" +
                "<option>Template Name</option>" +
                "<option>Volume ID</option>" +
                "</select>" +
                "</td>" +
                "<td class=ColumnSelectUpDownCell>" +
                "<a class=ColumnSelectMoveUpLink></a>" +
                "<br>" +
                "<a class=ColumnSelectMoveDownLink></a>" +
                "</td>" +
                "</tr>" +
                "<tr>" +
                "<td></td>" +
                "<td></td>" +
                "<td class=ColumnSelectRemoveCell>" +
                "<input type=button value=Remove />" +
                "</td>" +
                "<td></td>" +
                "</tr>" +
                "</table>"; // end outer table
            // RenderOpenTag and RenderCloseTag from ScrollDesigner place the table inside the
            // control's outer tags.
            return RenderOpenTag() + designTimeHtml + RenderCloseTag();
        }
    }
}
