using System;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace WebLinkControls
{
    /// <summary>
    /// Adds a Warning Message That Cookies Are Required If Document Preview Does Not Load
    /// </summary>
    public class CookieWarning : Control
    {
        #region Setup

        /// <summary>
        /// Strings are loaded in OnLoad, and CreateChildControls relies on that having happened
        /// before it reads them.
        /// </summary>
        private Internationalizer m_strings = new Internationalizer();

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Load Strings
            m_strings.LoadStrings();
        }

        #endregion

        /// <summary>
        /// Builds The Cookie Warning Control
        /// </summary>        
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // Add Main Container
            HtmlGenericControl wrapper = new HtmlGenericControl("div");
            // The close link's onclick uses this ID literally, while the script below uses
            // ClientID. Inside a naming container these differ and the close link would not find
            // the div.
            wrapper.ID = "CookieWarningDiv";
            wrapper.Attributes["class"] = "BrowserWarning"; // Add Warning Class
            // The banner stays hidden unless the script finds that cookies are blocked.
            wrapper.Style.Add("display", "none"); // Hiden By Default
            // Add Close Button
            HtmlAnchor bannerCloseHandler = new HtmlAnchor();
            bannerCloseHandler.HRef = "javascript:void(0);";
            bannerCloseHandler.Attributes["onclick"] = "document.getElementById('CookieWarningDiv').style.display = 'none';";
            wrapper.Controls.Add(bannerCloseHandler);
            HtmlGenericControl closeIcon = new HtmlGenericControl("div");
            closeIcon.Attributes["class"] = "WLIcon16 CloseIcon";
            closeIcon.Attributes["title"] = m_strings.GetString("STR_CLOSE");            
            bannerCloseHandler.Controls.Add(closeIcon);
            // Add Warning Text
            wrapper.Controls.Add(new LiteralControl(m_strings.GetString("INDEX_COOKIE_WARNING")));
            // Add To Controls
            Controls.Add(wrapper);

            // Check For Cookie And Enable Banner
            Controls.Add(new LiteralControl(@"
<script type='text/javascript'>
(function() {
    if (document.cookie.indexOf('AllowCookie=1') == -1) {
        var expDate = new Date();
        expDate.setDate(expDate.getDate() + 5);
        var newCookie = 'AllowCookie=1;expires=' + expDate.toUTCString();
        document.cookie = newCookie;
        if (document.cookie.indexOf('AllowCookie=1') == -1) {
            var el = document.getElementById('" + wrapper.ClientID + @"');
            el.style.display = '';
        }
    }
})();
</script>
"));
        }
    }
}
