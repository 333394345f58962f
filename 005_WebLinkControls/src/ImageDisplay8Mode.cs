using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Util;
using static WebLinkControls.ScrollingControl;

namespace WebLinkControls
{
    /// <summary>
    /// This class defines the variable states that the image display can be in.
    /// </summary>
    public enum ImageDisplay8Mode
    {
        /// <summary>
        /// This value is the default state, where the mouse is in Pan mode.
        /// </summary>
        PAN = 0,

        /// <summary>
        /// This value indicates that the mouse is in zoom image capture mode.
        /// </summary>
        ZOOM = 1,
    }
}
