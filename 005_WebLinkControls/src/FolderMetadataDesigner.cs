/*
 * Produces the design-time preview of the metadata control from fixed HTML strings, without any
 * repository access. The markup shows a collapsible section with a header, a Fields group with a
 * template name, a Supplemental Fields group and a Tags group. Unlike the tree designer, it does
 * not call RenderOpenTag, so the control's Height and Width do not affect the preview.
 */
using System.Web.UI.Design;
using System.Text;

namespace WebLinkControls
{
	/// <summary>
	/// Summary description for FolderMetadataDesigner.
	/// </summary>
	public sealed class FolderMetadataDesigner : ScrollDesigner
	{
		/// <summary>
		/// Returns the same fixed markup on every call. Each line ends with a line break from
		/// AppendLine.
		/// </summary>
		public override string GetDesignTimeHtml()
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendLine("<div class=\"FolderOuterSection\">");
			sb.AppendLine("    <div class=\"FolderSectionHeader\">");
			sb.AppendLine("        <span class=\"FolderSectionTitleText\">Metadata</span>");
			sb.AppendLine("        <div style=\"position: absolute; top: 0px; right: 5px;\">");
			// The expander link calls ToggleSectionVis with the body's id and its own id. That
			// function is not defined here, so in the designer the link only shows the layout.
			sb.AppendLine("            <a id=\"__MetadataExpando\" href=\"javascript:void(0);\" onclick=\"ToggleSectionVis('__MetadataDataSection','__MetadataExpando');\" title=\"Hide\" >");
			sb.AppendLine("                <img src=\"new_sprite/upArrowCollapse.png\" alt=\"Hide\" class=\"FolderSectionExpando\" />");
			sb.AppendLine("            </a>");
			sb.AppendLine("        </div>");
			sb.AppendLine("    </div>");
			// This id must match the first argument of the ToggleSectionVis call in the header,
			// which is what ties the body to the expander.
			sb.AppendLine("    <div id=\"__MetadataDataSection\" class=\"FolderSectionBody\">");
			sb.AppendLine("        <div class=\"FolderSectionGroup\">");
			sb.AppendLine("            <div class=\"SectionGroupTitle\">Fields</div>");
			sb.AppendLine("            <span class=\"TemplateTitleSpan\">Template: D1</span>");
			sb.AppendLine("            <div class=\"DataSection\">");
			sb.AppendLine("                <div class=\"FolderDataHeader\">Approval Date:</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">2/5/2009</div>");
			sb.AppendLine("                <div class=\"FolderDataHeader\">Addressee:</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">1/28/2009 5:35:05 PM</div>");
			sb.AppendLine("                <div class=\"FolderDataHeader\">Abstract:</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">Default Value</div>");
			sb.AppendLine("                <div class=\"FolderDataHeader\">Date:</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">2/3/2009</div>");
			sb.AppendLine("            </div>");
			sb.AppendLine("        </div>");
			// Supplemental fields are shown with one FolderDataHeader followed by one
			// FolderDataValue per value, as in the two-valued multiTime entry.
			sb.AppendLine("        <div class=\"FolderSectionGroup\">");
			sb.AppendLine("            <div class=\"SectionGroupTitle\" >Supplemental Fields</div>");
			sb.AppendLine("            <div class=\"DataSection\">");
			sb.AppendLine("                <div class=\"FolderDataHeader\">multiTime:</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">10:27:12 AM</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">10:27:13 AM</div>");
			sb.AppendLine("                <div class=\"FolderDataHeader\">Time1:</div>");
			sb.AppendLine("                <div class=\"FolderDataValue\">10:33:18 AM</div>");
			sb.AppendLine("            </div>");
			sb.AppendLine("        </div>");
			sb.AppendLine("        ");
			// Each tag is a FolderTagRow1 line with an icon. A tag with notes is followed by a
			// block holding the Notes header and the comment text.
			sb.AppendLine("        <div class=\"FolderSectionGroup\">");
			sb.AppendLine("            <div class=\"SectionGroupTitle\" >Tags</div>");
			sb.AppendLine("            <div class=\"FolderTagDisplay\">");
			sb.AppendLine("                <div class=\"FolderTagRow1\">");
			sb.AppendLine("                    <img class=\"FolderTagImage\" src=\"iTagInfo.png\"/>");
			sb.AppendLine("                    tag1 (very informational)");
			sb.AppendLine("                </div>");
			sb.AppendLine("                <div class=\"FolderTagRow1\">");
			sb.AppendLine("                    <img class=\"FolderTagImage\" src=\"iTagInfo.png\"/>");
			sb.AppendLine("                    TestTag1 (Testing)");
			sb.AppendLine("                </div>");
			sb.AppendLine("                <div style=\"display: block;\">");
			sb.AppendLine("                    <div class=\"FolderTagRow2Header\">Notes</div>");
			sb.AppendLine("                    <div class=\"FolderTagRow2\"> : This is a comment for TestTag1</div>");
			sb.AppendLine("                </div>");
			sb.AppendLine("");
			sb.AppendLine("                <div class=\"FolderTagRow1\">");
			// A security tag uses a different icon than the informational tags above it.
			sb.AppendLine("                    <img class=\"FolderTagImage\" src=\"iTagSecurity.png\"/>");
			sb.AppendLine("                    TestTag2 (Testing 2)");
			sb.AppendLine("                </div>");
			sb.AppendLine("            </div>");
			sb.AppendLine("         </div>");
			sb.AppendLine("    </div>");
			sb.AppendLine("</div>");
			return sb.ToString();
		}
	}
}
