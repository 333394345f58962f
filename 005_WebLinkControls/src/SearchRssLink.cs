/*
 * Adds an RSS alternate link for a search feed to the page header. The link is added only when
 * Command is non-empty and the control is visible. The feed URL is built from the directory part
 * of the request URL, dbid and the escaped Command, and a repo parameter follows in cloud mode.
 * Title and URL are HTML-encoded before they go into the tag's attributes.
 */
using System;
using System.Web;
using System.Web.UI;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using System.Text.RegularExpressions;

namespace WebLinkControls
{
    /// <summary>
    /// Provides the <link> tag for the search feed.
    /// </summary>
    public class SearchRssLink : RssLink
    {
        /// <summary>
        /// Gets or sets the command used for search feeds
        /// </summary>
        public string Command
        {
            get;
            set;
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            if (!string.IsNullOrEmpty(Command))
            {
                Regex re = new Regex("(https?://([^/]*/)+).*\\.aspx");
                Match match = re.Match(Context.Request.Url.ToString());

                if (Visible && match.Success && match.Groups.Count > 1)
                {
                    // Uri.EscapeDataString keeps characters such as & and = inside the command
                    // parameter; for example, a&b becomes a%26b.
                    string url = match.Groups[1].Value + "rss/dbid/" + dbid + "/search/feed.rss?command=" + Uri.EscapeDataString(Command) +
                        (WLConnectionManager.CloudMode ? @"&repo=" + Connection.DBID : "");
                    string title = Localize("SEARCH_FEED");
                    string link = string.Format("<link rel=\"alternate\" title=\"{0}\" href=\"{1}\" type=\"application/rss+xml\">",
                                Page.Server.HtmlEncode(title),
                                Page.Server.HtmlEncode(url)
                        );
                    Page.Header.Controls.Add(new LiteralControl(link));
                }
            }
        }
    }
}
