using System.Security.Principal;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.SessionState;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Constants;
using System.IdentityModel.Services;
using Obnevio.IdentityModel;
using static Obnevio.RepositoryAccess.PublicRepository;
using TimeZoneConverter;

namespace WebLinkControls
{
    using Util;

    /// <summary>
    /// Designer for the web login control.
    /// </summary>
    public sealed class Login8Designer : System.Web.UI.Design.ControlDesigner
    {
        /// <summary>
        /// Gets the design-time HTML for the login control.
        /// </summary>
        /// <returns>The design-time HTML</returns>
        public override string GetDesignTimeHtml()
        {
            // Component is the control instance the designer is attached to; the cast assumes this
            // designer is only applied to LoginInterface8 controls and throws otherwise.
            LoginInterface8 _control = (LoginInterface8)Component;

            string beginHtml = "";

            // bootstrap alert div for login errors
            beginHtml += "<div class=LoginError alert alert-danger>Error Message</div>";

            // show the username box?
            if (_control.ShowUsernameBox)
            {
                // The user name is inserted into the attribute without encoding, so a value
                // containing a double quote ends the attribute early in the preview.
                beginHtml += "<div class=LoginInputLine>User Name:<br/><input class=LoginInputBox value=\"" + _control.UserName + "\" /></div>";
            }


            // show the password box?
            if (_control.ShowPasswordBox)
            {
                // The password appears in the designer preview as the input's value, masked only
                // by the password input type.
                beginHtml += "<div class=LoginInputLine>Password:<br/><input type=password class=LoginInputBox value=\"" + _control.Password + "\" /></div>";
            }

            return beginHtml;
        }

        /// <summary>
        /// Gets flag indicating whether control can be resized in the Visual Studio
        /// designer.  This should be false for controls that have an automatically
        /// determined size.
        /// </summary>
        public override bool AllowResize
        {
            get
            {
                // False keeps Visual Studio from offering resize handles, so the preview size
                // follows its content.
                return false;
            }
        }
    }
}
