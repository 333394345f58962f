/*
 * Renders a navigation bar of Home, Browse and Search links that carry the request's dbid, repo
 * and preview query values forward. Each link's visibility comes from view state when set,
 * otherwise from the account's virtual directory configuration, falling back to true in design
 * mode or when that lookup throws. CreateChildControls builds the container div first, and only in
 * "Links" mode does it add links through CreateLink, which shows the link for the current page as
 * plain text. The font size drops slightly when the visible labels are long.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Util;
using WLConfigUtility;

namespace WebLinkControls
{
    [
    DefaultProperty("Text"),
    ToolboxData("<{0}:NavigationControl runat=server></{0}:NavigationControl>")
    ]
    public class NavigationControl : WebControl, INamingContainer
    {
        /// <summary>
        /// Kept in a field rather than view state, so the constructor's "Links" value applies
        /// unless the page sets it again on every request.
        /// </summary>
        private string m_displayMode;
        /// <summary>
        /// Created in CreateChildControls; CreateLink and CreateSpacer write into it, so they must
        /// run after it exists.
        /// </summary>
        private HtmlGenericControl DisplayDiv;

        public NavigationControl()
        {
            this.DisplayMode = "Links";
        }

        [
        Bindable(true),
        Category("Appearance"),
        DefaultValue("true")
        ]
        public bool ShowHome
        {
            get
            {
                // Null means no value was assigned or restored, so the configuration is read again
                // on each access of the getter.
                if (this.ViewState["ShowHome"] == null)
                {
                    if (this.DesignMode)
                        return true;
                    try
                    {
                        WLVirtualDirectory directory;
                        WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).
                            TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out directory);
                        return directory.ShowHomeLink;
                    }
                    catch (Exception)
                    {
                        // Any exception from the configuration lookup or from reading the
                        // directory setting shows the link rather than hiding it.
                        return true;
                    }
                }
                else
                    return (bool)this.ViewState["ShowHome"];
            }
            set
            {
                this.ViewState["ShowHome"] = value;
            }
        }

        [
        Bindable(true),
        Category("Appearance"),
        DefaultValue("true")
        ]
        public bool ShowSearch
        {
            get
            {
                if (this.ViewState["ShowSearch"] == null)
                {
                    if (this.DesignMode)
                        return true;
                    try
                    {
                        WLVirtualDirectory directory;
                        WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).
                            TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out directory);
                        return directory.ShowSearchLink;
                    }
                    catch (Exception)
                    {
                        return true;
                    }
                }
                else
                    return (bool)this.ViewState["ShowSearch"];
            }
            set
            {
                this.ViewState["ShowSearch"] = value;
            }
        }

        [
        Bindable(true),
        Category("Appearance"),
        DefaultValue("true")
        ]
        public bool ShowBrowse
        {
            get
            {
                if (this.ViewState["ShowBrowse"] == null)
                {
                    if (this.DesignMode)
                        return true;
                    try
                    {
                        WLVirtualDirectory directory;
                        WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).
                            TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out directory);
                        return directory.ShowBrowseLink;
                    }
                    catch (Exception)
                    {
                        return true;
                    }
                }
                else
                    return (bool)this.ViewState["ShowBrowse"];
            }
            set
            {
                this.ViewState["ShowBrowse"] = value;
            }
        }

        [
        Bindable(true),
        Category("Appearance"),
        DefaultValue("Links")
        ]
        public string DisplayMode
        {
            get
            {
                return m_displayMode;
            }
            set
            {
                m_displayMode = value;
            }
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            DisplayDiv = new HtmlGenericControl("div");
            DisplayDiv.ID = "DisplayDiv";
            DisplayDiv.Attributes["class"] = "NavigationControl";
            Controls.Add(DisplayDiv);
            // The comparison is ordinal and case-sensitive, so any other value, including "links",
            // leaves the div empty.
            if (string.Equals(DisplayMode, "Links"))
            {
                Internationalizer localizer = new Internationalizer();
                localizer.LoadStrings();
                int useLen = 0;
                string p = "";

                string dbid = this.Page.Request.QueryString["dbid"];
                string repo = this.Page.Request.QueryString["repo"];

                if (!string.IsNullOrEmpty(dbid))
                {
                    // The dbid is passed through GetValidDbid before it is put into the query
                    // string, while repo below is percent-escaped.
                    dbid = dbid.GetValidDbid();
                    p += "dbid=" + dbid;
                }
                if (!string.IsNullOrEmpty(repo))
                {
                    if (!string.IsNullOrEmpty(dbid))
                        p += "&";
                    // The "&" is added only when a dbid came first; with repo "a b" alone, p is
                    // "repo=a%20b".
                    p += "repo=" + Uri.EscapeDataString(repo);
                }
                string p2 = "";
                string preview = this.Page.Request.QueryString["preview"];
                if (!string.IsNullOrEmpty(preview))
                    p2 = "&preview=" + preview;
                if (this.ShowHome)
                {
                    this.CreateLink("Welcome.aspx?" + p + p2, localizer.GetString("STR_HOME"));
                    useLen += localizer.GetString("STR_HOME").Length;
                }
                if (this.ShowBrowse)
                {
                    this.CreateLink("Browse.aspx?" + p + p2, localizer.GetString("STR_BROWSE"));
                    useLen += localizer.GetString("STR_BROWSE").Length;
                }
                if (this.ShowSearch)
                {
                    this.CreateLink("Search.aspx?" + p + p2, localizer.GetString("STR_SEARCH"));
                    useLen += localizer.GetString("STR_SEARCH").Length;
                }
                // useLen is the total character count of the visible labels; for example, labels
                // of 4, 6 and 11 characters give 21, which is over 20, so the size is 1.0em
                // instead of 1.1em.
                double siz = 1.1;
                if (useLen > 20)
                    siz = 1.0;
                DisplayDiv.Attributes["style"] = string.Format("font-size: {0:0.0}em", siz);
            }
        }

        private void CreateSpacer()
        {
            DisplayDiv.Controls.Add(new LiteralControl("<span class=\"LinkSpacer\">-</span>"));
        }

        private void CreateLink(string page, string text)
        {
            string link;
            string url = this.Page.Request.Url.ToString();
            // The match includes the query string and ignores case; a request for
            // ".../welcome.aspx?dbid=1" matches "Welcome.aspx?dbid=1" and renders an unclickable
            // span, but any extra or reordered parameter makes it a normal link.
            if (url.ToLower().Contains("/" + page.ToLower()))
                link = "<span class=\"NavLink\">" + HttpUtility.HtmlEncode(text) + "</span>";
            else
                link = "<a href=\"" + HttpUtility.HtmlEncode(this.Page.ResolveUrl(page)) + "\" class=\"NavLink\">" + HttpUtility.HtmlEncode(text) + "</a>";
            // Link text is HTML-encoded, and the resolved href is encoded for use in the
            // attribute, before both are emitted as literal markup.
            DisplayDiv.Controls.Add(new LiteralControl(link));
        }
    }
}
