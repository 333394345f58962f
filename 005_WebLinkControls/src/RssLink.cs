using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using WLConfigUtility;
using Repository = Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Creates a web link to access RSS feed for pre-auth search.  If an authentication token is not received in the request, hides the control.
    /// </summary>
    public abstract class RssLink : WebControl
    {
        /// <summary>
        /// internationalization class for getting text values of keys
        /// </summary>
        private Internationalizer m_strings = new Internationalizer();

        /// <summary>
        /// Web Link connection to search
        /// </summary>
        public WLConnection Connection { get; set; }

        /// <summary>
        /// Strings load on first use, so the localizer is not filled until it is needed.
        /// </summary>
        protected string Localize(string key)
        {
            if (! m_strings.LoadedStrings())
                m_strings.LoadStrings();
            return m_strings.GetString(key);
        }

        /// <summary>
        /// Called when a page is about to be loaded.  
        /// Examines the existing session state for user information.
        /// If the session state is empty, hides the contorl.
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // The connection is fetched on every load, which also makes dbid reflect the current
            // session.
            Connection = WLConnectionManager.GetConnectionHelper(
                   HttpContext.Current.Session,
                   HttpContext.Current.Request,
                   true);


            // A control already hidden skips the configuration lookup.
            if (this.Visible)
            {
                WLVirtualDirectory vd;
                if (!WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(Connection.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vd) || vd == null)
                {
                    this.Visible = false;
                    return;
                }
                // The control stays visible only when the login entry for this database has
                // AutoLogin set; no matching entry hides it too.
                foreach (LoginEntry entry in vd.LoginEntries)
                {
                    if (entry.DBID.ToString() == dbid)
                    {
                        if (entry.AutoLogin)
                            return;

                        this.Visible = false;
                        return;
                    }
                }
                this.Visible = false;

            }
        }

        /// <summary>
        /// Returns "0" when there is no connection or it has no database ID.
        /// </summary>
        protected string dbid
        {
            get
            {
                if (Connection == null)
                    return "0";
                else
                {
                    if (!string.IsNullOrEmpty(Connection.DBID))
                        return Connection.DBID;
                }
                return "0";
            }
        }

        /// <summary>
        /// Executed to write the control html to the page.  Does nothing as a message is not supposed to be rendered to the web page.
        /// </summary>
        /// <param name="writer">HTML Writer</param>
        protected override void Render(HtmlTextWriter writer)
        {
            // Do nothing
        }
    }
}
