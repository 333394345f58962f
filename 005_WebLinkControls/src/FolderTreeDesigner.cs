/*
 * Builds a design-time preview of the folder tree: an open root folder row with a nested table of
 * subfolder rows, wrapped in the sized div from RenderOpenTag.
 */
using System.Web.UI.Design;

namespace WebLinkControls
{
	/// <summary>
	/// Summary description for FolderTreeDesigner.
	/// </summary>
	public sealed class FolderTreeDesigner : ScrollDesigner
	{
		/// <summary>
		/// Repeats one subfolder row Size times, so Size 3 gives three rows and Size 0 gives an
		/// empty table.
		/// </summary>
		private string RenderBranch(int Size)
		{
			string temp = "<table>";
			for (int i = 0; i < Size; i++)
			{
				temp += "<tr><td><img src=\"images/TreeOpen.gif\" border=0></td><td><a href=set class=FolderTreeNameLink style=\"padding-left:0px\"><nobr><img src=\"images/iFolderClosed.gif\" border=0  style=\"margin-right:4px\">Subfolder</nobr></a></td></tr>";	
			}
			temp += "</table>";
			return temp;
		}
		public override string GetDesignTimeHtml()
		{
			// The closing "</div>" pairs with the div opened by RenderOpenTag.
			string html = this.RenderOpenTag() + "<table><tr><td><img src=\"images/TreeClose.gif\" border=0></td><td><a href=set class=\"FolderTreeNameText OpenFolderIcon\" style=\"padding-left:0px\"><nobr><img src=\"images/iFolderOpen.gif\" border=0 style=\"margin-right:4px\">My Database</nobr></a></td></tr><tr><td></td><td>" + RenderBranch(3) + "</td></tr></table></div>";

			return html;
		}		
	}
}
