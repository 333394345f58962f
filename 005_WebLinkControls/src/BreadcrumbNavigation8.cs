using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// Contains the data for the ClickedBreadcrumb event.
    /// </summary>
    public sealed class ClickedBreadcrumbEventArgs : EventArgs
    {
        public int SelectedFolderID;

        public ClickedBreadcrumbEventArgs(int FolderID)
        {
            SelectedFolderID = FolderID;
        }
    }

    /// <summary>
    /// Shows the path of an entry as a row of folder links, from the user's root folder down to the
    /// entry. A folder link posts back and raises ClickedBreadcrumb with that folder's id; the entry
    /// itself is shown last and is not clickable.
    /// </summary>
    [ToolboxData("<{0}:BreadcrumbNavigation8 runat=server></{0}:BreadcrumbNavigation8>")]
    public sealed class BreadcrumbNavigation8 : WebControl, IPostBackEventHandler
    {
        private WLConnection m_Connection;

        public BreadcrumbNavigation8()
            : base(HtmlTextWriterTag.Div)
        {
            CssClass = "BreadcrumbNavigation";
        }

        #region Event Handling

        public delegate void ClickedBreadcrumbEventHandler(object sender, ClickedBreadcrumbEventArgs args);

        /// <summary>
        /// Raised when a folder of the path is clicked.
        /// </summary>
        public event ClickedBreadcrumbEventHandler ClickedBreadcrumb;

        void OnClickedBreadcrumb(ClickedBreadcrumbEventArgs args)
        {
            if (ClickedBreadcrumb != null)
                ClickedBreadcrumb(this, args);
        }

        /// <summary>
        /// The argument is the id of the clicked folder; anything else is ignored.
        /// </summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            int folderId;
            if (int.TryParse(eventArgument, out folderId))
            {
                OnClickedBreadcrumb(new ClickedBreadcrumbEventArgs(folderId));
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the connection. Without one, the connection of the current session is used.
        /// </summary>
        [Browsable(false)]
        public WLConnection Connection
        {
            get
            {
                if (m_Connection == null)
                {
                    try
                    {
                        m_Connection = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
                    }
                    catch (Exception)
                    {
                    }
                }
                return m_Connection;
            }
            set
            {
                m_Connection = value;
            }
        }

        /// <summary>
        /// The entry (folder or document) whose path is shown. Kept in view state, so the pages set
        /// it on the first request only.
        /// </summary>
        [Browsable(false)]
        public int EntryID
        {
            get
            {
                return ViewState["EntryID"] == null ? 0 : (int)ViewState["EntryID"];
            }
            set
            {
                ViewState["EntryID"] = value;
            }
        }

        /// <summary>
        /// When set, the control stays on the page (hidden) but shows no path.
        /// </summary>
        [Category("Appearance"), DefaultValue(false)]
        public bool HideBreadcrumb
        {
            get
            {
                return ViewState["HideBreadcrumb"] == null ? false : (bool)ViewState["HideBreadcrumb"];
            }
            set
            {
                ViewState["HideBreadcrumb"] = value;
            }
        }

        #endregion

        /// <summary>
        /// The path is built here, after the postback events, so a click handler that moves
        /// EntryID to another folder shows that folder's path.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            Controls.Clear();
            if (HideBreadcrumb)
            {
                Style[HtmlTextWriterStyle.Display] = "none";
                return;
            }
            if (EntryID == 0)
            {
                return;
            }

            try
            {
                List<BreadcrumbEntry> breadcrumbs = GetBreadcrumbs();
                for (int i = 0; i < breadcrumbs.Count; i++)
                {
                    if (i > 0)
                    {
                        HtmlGenericControl separator = new HtmlGenericControl("span");
                        separator.Attributes["class"] = "BreadcrumbSeparator";
                        separator.InnerHtml = "&gt;";
                        Controls.Add(separator);
                    }

                    HtmlAnchor crumb = new HtmlAnchor();
                    crumb.InnerText = StringExtensions.FixNeutralChars(breadcrumbs[i].name);
                    // The last entry is the one shown on the page, so only its ancestors link.
                    if (i == breadcrumbs.Count - 1)
                    {
                        crumb.Attributes["class"] = "NonClickableBreadcrumb";
                        crumb.Attributes["tabindex"] = "-1";
                    }
                    else
                    {
                        crumb.Attributes["class"] = "ClickableBreadcrumb";
                        crumb.HRef = Page.ClientScript.GetPostBackClientHyperlink(this, breadcrumbs[i].id.ToString());
                    }
                    Controls.Add(crumb);
                }
            }
            catch (ObnevioRepositoryException err)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
            catch (Exception err)
            {
                Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
        }

        /// <summary>
        /// The entry and its parents, root first. The walk stops at the connection's root folder,
        /// at the repository root, or at a parent the user may not read. The repository root is
        /// named by the connection's display name.
        /// </summary>
        private List<BreadcrumbEntry> GetBreadcrumbs()
        {
            List<BreadcrumbEntry> breadcrumbs = new List<BreadcrumbEntry>();
            int rootFolderId = Connection.RootFolderId;

            EntryInfo entry = Connection.OpenEntries.GetEntry(EntryID, OpenOption.UseCached, ShortcutOption.ReturnShortcut);
            while (entry != null)
            {
                BreadcrumbEntry be = new BreadcrumbEntry();
                be.id = entry.Id;
                be.name = entry.Id == 1 ? Connection.DisplayName : entry.Name;
                breadcrumbs.Insert(0, be);

                if (entry.Id == rootFolderId || entry.Id == 1)
                {
                    break;
                }
                try
                {
                    entry = Connection.OpenEntries.GetEntry(entry.ParentId, OpenOption.UseCached, ShortcutOption.ReturnShortcut);
                }
                catch (ObnevioRepositoryException)
                {
                    break;
                }
            }
            return breadcrumbs;
        }
    }
}
