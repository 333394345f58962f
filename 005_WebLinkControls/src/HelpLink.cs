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

            // Help opens in a new window; strings are loaded in OnLoad so OnPreRender can look up the
            // topic.
            Target = "_blank";
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);

            // The link opens the topic of HelpId, e.g. HELP_TARGET_SEARCH for HelpLinkEnum.Search.
            HRef = m_strings.GetString("HELP_TARGET_" + HelpId.ToString().ToUpperInvariant());
        }

        #endregion
    }
}
