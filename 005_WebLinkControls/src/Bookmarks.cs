using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebLinkCommon;
using WLConfigUtility;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// The welcome page's list of the bookmarks that the virtual directory configures for the
    /// connected repository: documents open in the viewer, folders in the browser, search forms on
    /// the custom search page, and web links go to their address as stored.
    /// </summary>
    [ToolboxData("<{0}:Bookmarks runat=server></{0}:Bookmarks>")]
    public sealed class Bookmarks : WebControl
    {
        private Internationalizer m_strings;

        public Bookmarks()
            : base(HtmlTextWriterTag.Div)
        {
            CssClass = "Bookmarks";
        }

        /// <summary>
        /// The connection whose repository's bookmarks are listed.
        /// </summary>
        [Browsable(false)]
        public WLConnection Connection { get; set; }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            Controls.Clear();
            try
            {
                if (Connection == null)
                {
                    return;
                }

                // As SharedService.GetWelcomePageInfo: the virtual directory is tagged with the
                // repository's account before its bookmark settings are read.
                WLVirtualDirectory vdir;
                string accountId = WLConnectionManager.GetAccountId(Connection.Name);
                IConfigurationData config = WLConfigHelper.GetConfiguration(accountId);
                config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);
                RepositoryBookmarks bms = null;
                if (vdir != null)
                {
                    vdir.AccountId = accountId;
                    bms = vdir.BookmarkConfiguration.GetRepositoryBookmarks(Connection.Name);
                }

                if (bms == null || bms.Count == 0)
                {
                    HtmlGenericControl none = new HtmlGenericControl("div");
                    none.Attributes["class"] = "BookmarksNotConfigured";
                    none.InnerText = m_strings.GetString("STR_BOOKMARKS_NOT_CONFIGURED");
                    Controls.Add(none);
                    return;
                }

                HtmlGenericControl list = new HtmlGenericControl("ul");
                list.Attributes["class"] = "BookmarksList";
                for (int i = 0; i < bms.Count; i++)
                {
                    WLBookmark bm = bms[i];
                    string href = GetBookmarkUrl(bm);
                    // A bookmark of an unknown type has nowhere to go and is left out.
                    if (href == null)
                    {
                        continue;
                    }

                    HtmlGenericControl item = new HtmlGenericControl("li");
                    item.Attributes["class"] = "Bookmark" + bm.BookmarkType.ToString();
                    HtmlAnchor link = new HtmlAnchor();
                    link.HRef = href;
                    link.InnerText = bm.DisplayText;
                    if (bm.BookmarkType == WLBookmark.BOOKMARK_TYPE.WEB_LINK)
                    {
                        link.Target = "_blank";
                    }
                    item.Controls.Add(link);
                    list.Controls.Add(item);
                }
                Controls.Add(list);
            }
            catch (Exception err)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
        }

        /// <summary>
        /// The address of a bookmark, e.g. "~/DocView.aspx?id=42&amp;dbid=1&amp;repo=Docs" for a
        /// document; null for an unknown type.
        /// </summary>
        private string GetBookmarkUrl(WLBookmark bm)
        {
            switch (bm.BookmarkType)
            {
                case WLBookmark.BOOKMARK_TYPE.DOCUMENT:
                    return string.Format("~/DocView.aspx?id={0}&{1}", HttpUtility.UrlEncode(bm.Link), Connection.DbOrRepoParam);
                case WLBookmark.BOOKMARK_TYPE.FOLDER:
                    return string.Format("~/Browse.aspx?id={0}&{1}", HttpUtility.UrlEncode(bm.Link), Connection.DbOrRepoParam);
                case WLBookmark.BOOKMARK_TYPE.SEARCH_FORM:
                    return string.Format("~/CustomSearch9.aspx?SearchName={0}&{1}", HttpUtility.UrlEncode(bm.Link), Connection.DbOrRepoParam);
                case WLBookmark.BOOKMARK_TYPE.WEB_LINK:
                    return bm.Link;
                default:
                    return null;
            }
        }
    }
}
