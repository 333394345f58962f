using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
    /// <summary>Represents a help icon image that opens the help reference topic when clicked</summary>
    public class HelpLink : HtmlAnchor
    {
        #region Fields

        private Internationalizer m_strings;

        #endregion

        #region Properties

        /// <summary>The help topic to show</summary>
        public HelpLinkEnum HelpId { get; set; }

        /// <summary>Internal helper to return the url to help topics</summary>
        private string HelpRoot { get { return m_strings.GetString("REMOTE_HELP_PATH"); } }

        #endregion

        #region Event Handlers

        protected override void OnLoad(System.EventArgs e)
        {
            base.OnLoad(e);

            // Help opens in a new window; strings are loaded in OnLoad so HelpRoot can use them in
            // OnPreRender.
            Target = "_blank";
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);

            // Every help link points to the help root path; HelpId does not change the URL.
            HRef = this.HelpRoot;
        }

        #endregion
    }
}
