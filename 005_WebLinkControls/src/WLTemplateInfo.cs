/*
 * Lightweight template description. The color becomes the decimal string of its BGR value, or an
 * empty string when the template has no color.
 */
using System.Web.UI;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;


namespace WebLinkControls
{
	public class WLTemplateInfo
	{
		public int id;
		public string name;
		public string color;
		protected internal WLTemplateInfo()
		{
		}
		public WLTemplateInfo(TemplateInfo template)
		{
			id = template.Id;
			name = template.Name;
			color = template.Color != null ? template.Color.Value.ToBgr().ToString() : "";
		}
		public WLTemplateInfo(int myId, string myName, string color)
		{
			id = myId;
			name = myName;
			this.color = color;
		}
	}
}
