using System.Web.UI.Design;
using System.Web.UI.WebControls;

namespace WebLinkControls
{
	/// <summary>
	/// Summary description for ScrollDesigner.
	/// </summary>
	public abstract class ScrollDesigner : System.Web.UI.Design.ControlDesigner
	{
		protected string RenderOpenTag()
		{
			WebControl control = (WebControl)this.Component;
			string html = "<div style=\"";

			// Only add the style if the height if the width is set, too.
			if(!control.Height.IsEmpty && !control.Width.IsEmpty)
			{
				html += "overflow:auto;" +
						"height:" + control.Height.ToString() + ";" +
						"width:" + control.Width.ToString() + ";";
			}
			html += "\">";

			return html;
		}

		protected string RenderCloseTag()
		{
			return "</div>";
		}
	}
}
