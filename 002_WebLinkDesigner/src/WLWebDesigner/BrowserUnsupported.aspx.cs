using System;
using System.Web.Services;
using WebLinkControls;

namespace WLWebDesigner
{
    /// <summary>
    /// Page shown when the user's browser does not match our list of supported
    /// browsers.
    /// </summary>
    public class BrowserUnsupported : System.Web.UI.Page
    {
        /// <summary>
        /// Localized strings for the page markup, loaded on every request.
        /// </summary>
        public Internationalizer m_strings;
        protected void Page_Load(object sender, EventArgs e)
        {
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }
    }
}
