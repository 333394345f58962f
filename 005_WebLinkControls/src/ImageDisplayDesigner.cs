/*
 * Supplies design-time HTML for ImageDisplay: a sample image chosen by its quality setting,
 * wrapped in the designer's open and close tags.
 */
using System.Web.UI.Design;

namespace WebLinkControls
{
	public sealed class ImageDisplayDesigner : ScrollDesigner
	{
        private string RenderBody()
        {
            string result = "<img src=\"";
            ImageDisplay display = ((ImageDisplay)Component);
            // The sample file follows HighImageQuality, so the designer previews the chosen
            // quality.
            if (display.HighImageQuality)
            {
                result += "images/Sample1_HighQuality.png";

            }
            else
            {
                result += "images/Sample1_LowQuality.png";
            }
            result += "\" style='border:solid 2px #BDBDBD;'>";

            return result;
        }

		public override string GetDesignTimeHtml()
		{
            return RenderOpenTag() + RenderBody() + RenderCloseTag();
		}
	}
}
