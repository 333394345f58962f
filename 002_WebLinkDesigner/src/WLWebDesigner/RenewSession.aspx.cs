using System;
using System.Web.UI;

namespace WLWebDesigner
{
    /// <summary>
    /// Page to use to refresh the user's session
    /// </summary>
    public class RenewSession : Page
    {
        /// <summary>
        /// Empty on purpose: requesting this page is enough to keep the session alive.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
        }
    }
}
