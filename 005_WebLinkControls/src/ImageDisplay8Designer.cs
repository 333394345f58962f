/*
 * Supplies design-time HTML for the image display: a fixed sample image with a grey border,
 * wrapped in the designer's open and close tags.
 */
namespace WebLinkControls
{
    public sealed class ImageDisplay8Designer : ScrollDesigner
    {
        private string RenderBody()
        {
            string html = "<img src=\"";
            html += "images/Sample1_HighQuality.png";            
            html += "\" style='border:solid 2px #BDBDBD;'>";
            return html;
        }

        public override string GetDesignTimeHtml()
        {
            return RenderOpenTag() + RenderBody() + RenderCloseTag();
        }
    }
}
