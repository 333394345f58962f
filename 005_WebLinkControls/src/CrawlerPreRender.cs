/*
 * Builds a plain, link-and-text version of a repository page for search-engine crawlers, and adds
 * nothing for other requests. CreateChildControls reads CurrentPage from view state, opens a
 * repository connection, and always adds the navigation links first. It then adds either the entry
 * links of a folder listing or the title and text of a document. Labels come from m_strings, which
 * OnLoad must fill before child controls are created. Failures are logged rather than thrown, and
 * a repository error also sets the HTTP status code.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Text;
using System.Web.UI.WebControls;
using WLConfigUtility;
using System.Web.UI.HtmlControls;
using System.IO;
using System.Web;
using Obnevio.RepositoryAccess;
using WebLinkCommon;

namespace WebLinkControls
{
    public class CrawlerPreRender : WebControl
    {
        /// <summary>
        /// Anchors are collected here and also added to Controls, so a caller can read the same
        /// links that get rendered.
        /// </summary>
        internal List<HtmlAnchor> NavigationLinks = new List<HtmlAnchor>();
        internal List<HtmlAnchor> EntryLinks = new List<HtmlAnchor>();

        // Store document title.
        internal HtmlGenericControl DocumentTitle = new HtmlGenericControl();

        // Store document text.
        internal HtmlGenericControl DocumentText = new HtmlGenericControl();

        /// <summary>
        /// Stored in view state; "DocView" selects the document branch, "Search" adds only
        /// navigation links, and any other value, including "", renders a folder listing.
        /// </summary>
        public string CurrentPage
        {
            get { return Util.ViewState.GetValue(ViewState, "CurrentPage", ""); }
            set { Util.ViewState.SetValue(ViewState, "CurrentPage", value); }
        }

        private Internationalizer m_strings;

        /// <summary>
        /// PreRenderNavLinks reads m_strings, so this load must run before child controls are
        /// created.
        /// </summary>
        protected override void OnLoad(System.EventArgs e)
        {
            base.OnLoad(e);
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        protected override void CreateChildControls()
        {
            // Ordinary browsers get no child controls at all, because the method returns before
            // base.CreateChildControls.
            if (!HttpContext.Current.Request.Browser.Crawler)
            {
                return;
            }

            base.CreateChildControls();

            try
            {
                // An empty string replaces null so the CurrentPage.Equals call in
                // PreRenderNavLinks cannot throw.
                if (CurrentPage == null)
                {
                    CurrentPage = "";
                }

                WLConnection conn = WLConnectionManager.GetConnectionHelper(Page.Session, Page.Request, true);
                PreRenderNavLinks(conn);
                // The default label shares the Browse branch, so an empty or unknown page name
                // still renders the folder listing.
                switch (CurrentPage)
                {
                    case "DocView":
                        PreRenderDocViewPage(conn);
                        break;
                    // PreRender browse page by default.
                    case "Browse":
                    default:
                        PreRenderBrowsePage(conn);
                        break;
                    case "Search":
                        break;
                }
            }
            catch (ObnevioRepositoryException lfre)
            {
                Logger.WriteLogEntry(lfre, WLLogLevel.ERROR);
                // The repository exception's ErrorCode becomes the HTTP status of the crawler's
                // response; other exceptions leave the status unchanged.
                HttpContext.Current.Response.StatusCode = lfre.ErrorCode;
            }
            catch (System.Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
        }

        /// <summary>
        /// Appends Home, then Search on the Browse page only, then My WebLink and About, each
        /// carrying the connection's repository query parameter.
        /// </summary>
        private void PreRenderNavLinks(WLConnection conn)
        {
            string dbOrRepoParam = conn.DbOrRepoParam;

            HtmlAnchor homeLink = new HtmlAnchor();
            homeLink.HRef = Page.ResolveUrl(string.Format("~/Welcome.aspx?{0}", dbOrRepoParam));
            homeLink.InnerText = m_strings.GetString("STR_HOME");
            NavigationLinks.Add(homeLink);

            if (CurrentPage.Equals("Browse"))
            {
                HtmlAnchor searchLink = new HtmlAnchor();
                searchLink.HRef = Page.ResolveUrl(string.Format("~/Search.aspx?{0}", dbOrRepoParam));
                searchLink.InnerText = m_strings.GetString("STR_SEARCH");
                NavigationLinks.Add(searchLink);
            }

            HtmlAnchor weblinkLink = new HtmlAnchor();
            weblinkLink.HRef = Page.ResolveUrl(string.Format("~/MyWebLink.aspx?{0}", dbOrRepoParam));
            weblinkLink.InnerText = m_strings.GetString("STR_MY_WEBLINK");
            NavigationLinks.Add(weblinkLink);

            HtmlAnchor aboutLink = new HtmlAnchor();
            aboutLink.HRef = Page.ResolveUrl(string.Format("~/About.aspx?{0}", dbOrRepoParam));
            aboutLink.InnerText = m_strings.GetString("STR_ABOUT");
            NavigationLinks.Add(aboutLink);

            foreach (HtmlAnchor anchor in NavigationLinks)
            {
                Controls.Add(anchor);
            }
        }

        /// <summary>
        /// With no id in the query string the root entry 1 is listed; a non-numeric id makes
        /// int.TryParse set entryId to 0.
        /// </summary>
        private void PreRenderBrowsePage(WLConnection conn)
        {
            string dbOrRepoParam = conn.DbOrRepoParam;
            int entryId = 1;
            if (!string.IsNullOrEmpty(HttpContext.Current.Request.QueryString["id"]))
            {
                int.TryParse(HttpContext.Current.Request.QueryString["id"], out entryId);
            }

            FolderInfo folderInfo = Folder.GetFolderInfo(entryId, conn.Session);

            // Grouping by entry type and requesting only id, link id, name and flags keeps the
            // listing to the columns used below.
            EntryListingSettings settings = new EntryListingSettings();
            settings.GroupByEntryType = true;
            settings.AddColumn(SystemColumn.Entryid);
            settings.AddColumn(SystemColumn.Linkentryid);
            settings.AddColumn(SystemColumn.Name);
            settings.AddColumn(SystemColumn.Flags);
            FolderListing listing = folderInfo.OpenFolderListing(settings);

            // Listing rows are numbered from 1 to RowCount inclusive.
            for (int i = 1; i <= listing.RowCount; i++)
            {
                int curEntryId = (int)listing.GetDatum(i, SystemColumn.Entryid);
                object linkEntryId = listing.GetDatum(i, SystemColumn.Linkentryid);
                // A non-null link entry id replaces the row's own id, so the anchor points at the
                // linked entry; for example row id 42 with link id 17 yields id=17.
                if (linkEntryId != null)
                {
                    curEntryId = (int)linkEntryId;
                }
                string name = listing.GetDatumAsString(i, SystemColumn.Name);
                EntryFlag flags = (EntryFlag)listing.GetDatum(i, SystemColumn.Flags);
                string entryLink;
                // Folders, record folders and record series link to Browse.aspx, so a crawler can
                // descend; every other entry links to DocView.aspx.
                if (flags.HasFlag(EntryFlag.IsFolder) || flags.HasFlag(EntryFlag.IsRecordFolder) || flags.HasFlag(EntryFlag.IsRecordSeries))
                {
                    entryLink = Page.ResolveUrl(string.Format("~/Browse.aspx?id={0}&{1}", curEntryId, dbOrRepoParam));
                }
                else
                {
                    entryLink = Page.ResolveUrl(string.Format("~/DocView.aspx?id={0}&{1}", curEntryId, dbOrRepoParam));
                }

                HtmlAnchor anchor = new HtmlAnchor();
                anchor.HRef = entryLink;
                anchor.InnerText = name;
                EntryLinks.Add(anchor);
            }

            foreach (HtmlAnchor anchor in EntryLinks)
            {
                Controls.Add(anchor);
            }
        }

        /// <summary>
        /// Uses the same id rules as the browse page: missing id means 1, an unparsable id means 0.
        /// </summary>
        private void PreRenderDocViewPage(WLConnection conn)
        {
            string dbOrRepoParam = conn.DbOrRepoParam;
            int entryId = 1;
            if (!string.IsNullOrEmpty(HttpContext.Current.Request.QueryString["id"]))
            {
                int.TryParse(HttpContext.Current.Request.QueryString["id"], out entryId);
            }

            DocumentInfo documentInfo = Document.GetDocumentInfo(entryId, conn.Session);
            DocumentTitle.InnerText = documentInfo.Name;
            Controls.Add(DocumentTitle);

            StringBuilder documentText = new StringBuilder();

            // Pages are numbered from 1 to GetPageCount inclusive, and only pages whose HasText is
            // set add text, each followed by a line break.
            DocumentPageCache pageCache = conn.PageCache.GetPages(conn, entryId, OpenOption.UseCached);
            for (int i = 1; i <= pageCache.GetPageCount(); ++i)
            {
                var webLinkPageInfo = pageCache.GetPage(i);
                Obnevio.RepositoryAccess.PageInfo pageInfo = webLinkPageInfo.LFPageInfo;
                if (pageInfo.HasText)
                {
                    using (StreamReader outStream = pageInfo.ReadTextPagePart())
                    {
                        string pageText = outStream.ReadToEnd();
                        documentText.AppendLine(pageText);
                    }
                }
            }

            // InnerText HTML-encodes the gathered text, so markup inside the document text renders
            // as literal characters.
            DocumentText.InnerText = documentText.ToString();
            Controls.Add(DocumentText);
        }

        private void PreRenderSearchPage(WLConnection conn)
        {
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
        }
    }
}
