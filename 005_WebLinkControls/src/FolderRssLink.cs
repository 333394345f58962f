/*
 * Adds an RSS alternate link for one folder's feed to the page header. After the base RssLink
 * builds its children, it acts only when the control is visible and FolderId is set. It then
 * builds the feed URL from the directory part of the request URL, dbid and FolderId, and adds a
 * repo query in cloud mode.
 */
using Obnevio.RepositoryAccess;
using System.Web;
using System.Web.UI;

using WLConfigUtility;

using System.Text.RegularExpressions;

namespace WebLinkControls
{
    public class FolderRssLink : RssLink
    {
        public string FolderId
        {
            get;
            set;
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            if (Visible && null != FolderId)
            {
                Regex re = new Regex("(https?://([^/]*/)+).*\\.aspx");
                Match match = re.Match(Context.Request.Url.ToString());

                if (match.Success && match.Groups.Count > 1)
                {
                    string url = match.Groups[1].Value + "rss/dbid/" + dbid + "/folder/" + FolderId + "/feed.rss" +
                        (WLConnectionManager.CloudMode ? "?repo=" + Connection.DBID : "");
                    string title = Localize("FOLDER_FEED");
                    // Both the title and the URL are HTML-encoded before going into the attributes.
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
