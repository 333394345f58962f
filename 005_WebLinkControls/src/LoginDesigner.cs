using System.Web.UI.Design;

namespace WebLinkControls
{
    /// <summary>
    /// Design-time view of LoginCtrl: fixed sample markup that needs no connection.
    /// </summary>
    public sealed class LoginDesigner : ControlDesigner
    {
        public override string GetDesignTimeHtml()
        {
            return "<div class=\"LoginBox\"><span>Repository</span> <select><option>Repository</option></select><br />" +
                "<span>User name</span> <input type=\"text\" /><br /><span>Password</span> <input type=\"password\" /><br />" +
                "<input type=\"button\" value=\"Log In\" /></div>";
        }
    }
}
