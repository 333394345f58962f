/*
 * Shows a repository's folder hierarchy as an expandable tree of nested table rows and tracks
 * which folder is selected. FolderTree owns a root node with entry ID 1, placed in an HTML table.
 * Each FolderTreeNode can open a FolderTreeBranch in its child cell, and that branch lists the
 * node's subfolders as further FolderTreeNode rows. Nodes and branches share the tree's connection
 * and branch length, and report selection back through Node_Selected, which stores the ID in view
 * state and moves the open-folder icon. On postbacks LoadViewState rebuilds the root and tunnel
 * nodes so their saved state can be restored into them.
 */
using System;
using System.Collections;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml.Serialization;
using System.Drawing.Design;

using System.Security.Cryptography;

using WLConfigUtility;
using WebLinkCommon;
using Obnevio.IdentityModel;
using Obnevio.RepositoryAccess;
using Obnevio.UesApplicationClient;

namespace WebLinkControls
{
    [
    ToolboxData("<{0}:FolderTree runat=server></{0}:FolderTree>"),
    Designer(typeof(FolderTreeDesigner))
    ]
    public sealed class FolderTree: ScrollingControl
    {
        /// <summary>
        /// Built in CreateChildControls inside DisplayDiv; the root and tunnel nodes are added to
        /// it as rows.
        /// </summary>
        private HtmlGenericControl DisplayTable;
        
        // data for root node
        private FolderTreeNode m_Root;

        /// <summary>
        /// Filled only in LoadViewState, with one empty node per entry of TunnelRootIDs; otherwise
        /// it stays null.
        /// </summary>
        private ArrayList m_TunnelRoots;

        /// <summary>
        /// The node currently drawn with the open icon; AddNode moves it when a node whose EntryID
        /// equals SelectedFolderID is shown or selected.
        /// </summary>
        private FolderTreeNode m_SelectedNode;

        private Internationalizer m_strings;

        #region ctors...
        public FolderTree()
        {
            m_strings = new Internationalizer();
            // Default for MaxBranchLength; each branch copies this value into its MaxLength.
            m_MaxBranchLength = 100;
        }

        /// <summary></summary>
        /// <param name="e"></param>
        protected override void OnLoad(System.EventArgs e)
        {
            base.OnLoad(e);

            // Strings are loaded before the root node is built.
            m_strings.LoadStrings();

            this.InitializeRootNode();
        }

        /// <summary></summary>
        private void InitializeRootNode()
        {
            // Runs only on the first request: on postbacks LoadViewState has already recreated the
            // root. The null check on m_Root stops a later call from OpenFolder from adding a
            // second root.
            if(!Page.IsPostBack && this.m_Root == null)
            {
                EnsureConnection();
                // DisplayTable must exist before the root can be added to it.
                EnsureChildControls();

                // create root node
                this.m_Root = new FolderTreeNode();
                m_Root.Connection = this.Connection;
                m_Root.Tree = this;
                this.DisplayTable.Controls.Add(this.m_Root);

                // root node gets special flags
                m_Root.EntryFlags = (uint)EntryFlag.IsFolder;
                // Entry ID 1 is the root that OpenFolder skips when it builds a path. ShowRow also
                // calls AddNode, so the root shows as selected when SelectedFolderID is 1.
                m_Root.EntryID = 1;
                m_Root.ShowRow();

                // Selecting the root reaches Node_Selected only through this handler.
                m_Root.Selected+=new EventHandler(Node_Selected);
            }
        }

        /// <summary></summary>
        /// <param name="savedState"></param>
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);

            this.EnsureConnection();
            EnsureChildControls();

            // always recreate root/tunnel nodes
            this.m_Root = new FolderTreeNode();
            m_Root.Connection = this.Connection;
            m_Root.Tree = this;
            m_Root.Selected+=new EventHandler(Node_Selected);
            this.DisplayTable.Controls.Add(m_Root);
            // Only the number of saved tunnel IDs is used here; each one becomes a node with no ID
            // set and no row shown.
            if(TunnelRootIDs != null)
            {
                // Every element must be a boxed int, or the foreach cast throws.
                foreach(int TunnelID in TunnelRootIDs)
                {
                    FolderTreeNode TunnelNode = new FolderTreeNode();
                    TunnelNode.Connection = this.Connection;
                    TunnelNode.Tree = this;
                    TunnelNode.Selected+=new EventHandler(Node_Selected);
                    this.DisplayTable.Controls.Add(TunnelNode);

                    if(this.m_TunnelRoots==null)
                        this.m_TunnelRoots = new ArrayList();
                    this.m_TunnelRoots.Add(TunnelNode);                    
                }
            }
        }

        /// <summary></summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // create table
            this.DisplayTable = new HtmlGenericControl("table");
            // The table has no padding or spacing, so nested branch rows line up with their
            // parents.
            this.DisplayTable.Attributes["cellpadding"]="0";
            this.DisplayTable.Attributes["cellspacing"]="0";
            this.DisplayDiv.Controls.Add(this.DisplayTable);

            this.EnsureConnection();
        }

        /// <summary>
        /// Called from every node's ShowRow and from Node_Selected; only the node that matches
        /// SelectedFolderID changes anything. With nothing selected, SelectedFolderID is 0, so no
        /// node with a non-zero ID is marked.
        /// </summary>
        internal void AddNode(FolderTreeNode Node)
        {
            this.EnsureConnection();
            // select node
            if(Node.EntryID == this.SelectedFolderID)
            {
                //unghost prev node
                if(this.m_SelectedNode != null)
                    this.m_SelectedNode.ShowUnselectedIcon();

                m_SelectedNode = Node;
                m_SelectedNode.ShowSelectedIcon();
            }
        }
        #endregion

        #region create child of selected folder
        /// <summary>
        /// Returns the node for FolderID under ParentNode and creates its row only when the
        /// parent's branch lacks it. The parent is expanded first, which creates or refreshes its
        /// branch, and then its child rows are searched by EntryID. RetrieveSiblingsFromServer
        /// decides whether a newly created branch loads its listing; OpenFolder passes false so
        /// that only the path is built.
        /// </summary>
        FolderTreeNode AddChildOfNode(FolderTreeNode ParentNode, int FolderID, string FolderName, uint FolderFlags, bool RetrieveSiblingsFromServer)
        {
            this.EnsureConnection();
            // expand parent so child becomes visible
            ParentNode.ShowChildren(RetrieveSiblingsFromServer);

            // search child branch since it might
            // have already existed
            FolderTreeBranch Branch = ParentNode.ChildBranch;
            FolderTreeNode Node = null;
            // The scan covers every child control, including the final row, so an existing row
            // for the folder is reused.
            for(int i=0;i<Branch.ChildContainer.Controls.Count;i++)
            {
                // Every control in ChildContainer is assumed to be a FolderTreeNode; any other
                // control makes this cast throw.
                FolderTreeNode aNode = ((FolderTreeNode)(Branch.ChildContainer.Controls[i]));
                if(aNode.EntryID == FolderID)
                {
                    Node = aNode;
                    break;
                }
            }
            if(Node==null)
            {
                // get the selected node
                // already exists in table, add another row at the bottom
                Node = (FolderTreeNode)Branch.AddMissingChild();
                // A new row gets the given name, ID and flags. ShowRow then draws it and, through
                // AddNode, marks it if it is the selected folder.
                Node.Name = FolderName;
                Node.EntryID = FolderID;
                Node.EntryFlags = FolderFlags;
                Node.ShowRow();
            }
            // Makes sure a reused or new node has a connection, falling back to the tree's.
            Node.EnsureConnection();
            return Node;
        }
        /// <summary>Clears the existing tree and creates a new node as the child of the currently selected node.
        /// The new node is selected automatically</summary>
        /// <param name="FolderID"></param>
        /// <param name="FolderName"></param>
        /// <param name="FolderFlags"></param>
        /// <param name="RetrieveSiblingsFromServer"></param>
        public void OpenChildOfCurrentFolder(int FolderID, string FolderName, uint FolderFlags, bool RetrieveSiblingsFromServer)
        {
            this.EnsureConnection();
            // create child below selected folder
            if(m_SelectedNode!=null)
            {
                // With a selected node, the child is attached beneath it and then selected.
                FolderTreeNode ThisNode = AddChildOfNode(m_SelectedNode, FolderID, FolderName, FolderFlags, RetrieveSiblingsFromServer);
                ThisNode.Select();
            }
            else
            {
                // Without a selection, OpenFolder builds the whole path from the root instead.
                this.OpenFolder(FolderID);
            }
        }
        #endregion

        #region navigation methods
        /// <summary>Opens the folder with the specified FolderID</summary>
        /// <param name="FolderID"></param>
        public void OpenFolder(int FolderID)
        {
            // Ancestors are collected upward from the folder and then added top-down with
            // AddChildOfNode, so each level reuses a row that is already shown. Example: folder 42
            // in folder 7 in root 1 gives ParentFolders [42, 7, 1]. Folder 1 is skipped, 7 is
            // added under the root, 42 under 7, and 42 is selected.
            try
            {
                EnsureConnection();
                EnsureChildControls();
                this.InitializeRootNode();

                // get info about the folder
                Obnevio.RepositoryAccess.FolderInfo CurrentFolder = (Obnevio.RepositoryAccess.FolderInfo)Connection.OpenEntries.GetEntry(FolderID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                // Build branch containing all parent folders
                FolderTreeNode CurrentNode = m_Root;
                FolderInfo Parent = CurrentFolder;
                ArrayList ParentFolders = new ArrayList();
                bool RetrievedRoot = false;
                while(!RetrievedRoot)
                {
                    ParentFolders.Add(Parent);

                    // A ParentId of 0 marks the top of the hierarchy; that folder is already in
                    // the list when the walk stops.
                    if(Parent.ParentId==0)
                        break;

                    try
                    {
                        Parent = (FolderInfo)Connection.OpenEntries.GetEntry(Parent.ParentId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                    }
                    catch(ObnevioRepositoryException ex)
                    {
                        // Error code 9013 ends the walk with the parents gathered so far. Any
                        // other repository error goes to the outer handler.
                        if(ex.ErrorCode==9013)
                            RetrievedRoot = true;
                        else
                            throw;
                    }
                }

                // go backwards down list and make branch
                if(FolderID!=1)
                {
                    // The walk runs from the topmost folder down to the requested one, so each
                    // node is added under its parent.
                    for(int i=ParentFolders.Count-1;i>=0;i--)
                    {
                        FolderInfo F = (FolderInfo)ParentFolders[i];
                        // don't recreate the root, since it was already made the current node
                        if(F.Id!=1)
                        {
                            // The flags are rebuilt from the folder info: IsFolder always, plus
                            // record folder and indexed when set, and UsesOwnFilter when the
                            // filter expression is non-empty.
                            EntryFlag EntryFlags = EntryFlag.IsFolder;
                            if (F.IsRecordFolder) 
                                EntryFlags |= EntryFlag.IsRecordFolder;
                            if (F.IsIndexed)
                                EntryFlags |= EntryFlag.IsIndexed;
                            if (F.FilterExpression != null && F.FilterExpression != "") 
                                EntryFlags |= EntryFlag.UsesOwnFilter;
                            // Passing false builds only the path; siblings along the way are not
                            // listed from the server.
                            CurrentNode = AddChildOfNode(CurrentNode, F.Id, F.Name, (uint)EntryFlags, false);
                        }
                    }
                }

                // CurrentNode is the requested folder, or the root when FolderID is 1.
                CurrentNode.Select();
            }
            // this properly deals with invalid folder id(s)
            catch (ObnevioRepositoryException ex)
            {
                // check to see if the error is a server disconnection
                if (LFError.IsDisconnected(ex))
                {
                    // Disconnection is reported through OnDisconnected. The error is then handled
                    // like any other repository error.
                    this.OnDisconnected(new System.EventArgs());
                }

                // Errors with code 9013 end here with nothing shown or logged. Others are shown to
                // the user as a script alert and logged as warnings.
                if (ex.ErrorCode != 9013)
                {
                    // The message is escaped for a JavaScript string literal before it is put into
                    // the alert.
                    this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(ex.Message) + "\");</script>"));
                    WLConfigUtility.Logger.WriteLogEntry(ex, WLLogLevel.WARN);
                }
            }
            // this properly deals with invalid folder id(s)
            catch (Exception ex)
            {
                // Any other failure is shown and logged the same way.
                this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(ex.Message) + "\");</script>"));
                WLConfigUtility.Logger.WriteLogEntry(ex, WLLogLevel.WARN);
            }
        }
        #endregion

        /// <summary>Attempts to access the connection without throwing an exception</summary>
        private void EnsureConnection()
        {
            // Failures are swallowed and Connection stays null, so callers and nodes must tolerate
            // a null connection afterwards.
            if(this.Connection==null)
            {
                try
                {
                    this.Connection = WLConnectionManager.GetConnectionHelper(
                        System.Web.HttpContext.Current.Session,
                        System.Web.HttpContext.Current.Request,
                        true);
                }
                catch(Exception)
                {
                    this.Connection = null;
                }
            }

        }

        #region Properties
        /// <summary>A public accessor for the WebLink2 connection. Allows WebLink2
        /// users to utilize the FolderTree control if they don't want to use the WebLink2
        /// connection manager.</summary>
        public WLConnection Connection;

        /// <summary>
        /// Backing field for MaxBranchLength.
        /// </summary>
        public int m_MaxBranchLength;

        [Category("List"),
        DefaultValue(100)]
        public int MaxBranchLength
        {
            set{m_MaxBranchLength=value;}
            get{return this.m_MaxBranchLength;}
        }

        [Browsable(false)]
        public int SelectedFolderID
        {
            get
            {
                // Returns 0 when nothing has been selected; view state keeps the value across
                // postbacks.
                if(this.ViewState["SelectedFolderID"]!=null)
                    return((int)ViewState["SelectedFolderID"]);
                else
                    return 0;
            }
            set{ViewState["SelectedFolderID"]=value;}
        }

        [Browsable(false)]
        public ArrayList TunnelRootIDs
        {
            get
            {
                // Null when unset, in which case LoadViewState creates no tunnel nodes.
                if(ViewState["TunnelRootIDs"]!=null)
                    return((ArrayList)ViewState["TunnelRootIDs"]);
                else
                    return null;
            }
            set{ViewState["TunnelRootIDs"]=value;}
        }
        #endregion

        internal void Node_Selected(object sender, EventArgs e)
        {
            // The sender must be a FolderTreeNode.
            FolderTreeNode Node = (FolderTreeNode)sender;

            // The ID is stored before AddNode, so the node matches SelectedFolderID and gets the
            // open icon.
            this.SelectedFolderID = Node.EntryID;
            this.AddNode(Node);

            // Raised after the icon update, with the original event args.
            this.OnSelectedEntry(e);
        }

        #region event invokers...
        /// <summary></summary>
        public event EventHandler SelectedEntry;

        /// <summary></summary>
        /// <param name="e"></param>
        private void OnSelectedEntry(System.EventArgs e)
        {
            if(this.SelectedEntry!=null)
            {
                this.SelectedEntry(this,e);
            }
        }
        #endregion
    }

    //--------------------------------------------------------------
    // FolderTreeBranch
    //
    //--------------------------------------------------------------
    internal class FolderTreeBranch: FolderContentsList
    {
        /// <summary>
        /// The tree that receives selection and disconnection from this branch; when it is null,
        /// neither is forwarded.
        /// </summary>
        internal FolderTree Tree;

        internal FolderTreeBranch(){}

        protected override void Child_Selected(object sender, System.EventArgs e)
        {
            FolderTreeNode Node = (FolderTreeNode)sender;

            // The tree is notified before the base handler runs.
            if(this.Tree != null)
                this.Tree.Node_Selected(sender,e);

            base.Child_Selected(sender, e);
        }
        
        /// <summary></summary>
        /// <returns></returns>
        internal override PageableRow InstantiateChild()
        {
            // ...just return FolderTreeNode
            FolderTreeNode node = new FolderTreeNode();
            // Rows built for this branch's listing are FolderTreeNodes linked to the same tree.
            node.Tree = this.Tree;
            return node;
        }

        /// <summary></summary>
        /// <param name="ChildRow"></param>
        /// <param name="Listing"></param>
        /// <param name="ListingIndex"></param>
        internal override void SetInitialRowValues(PageableRow ChildRow, object Listing, int ListingIndex)
        {
            FolderTreeNode ChildNode = (FolderTreeNode)ChildRow;
            // Rows may be reused for different listing entries. When a row's EntryID changes, its
            // children are collapsed so the old folder's subtree does not appear under the new
            // entry.
            int PrevID = ChildNode.EntryID;
            base.SetInitialRowValues(ChildRow, Listing, ListingIndex);
            // if ChildNode's ID changed, then hide its children
            if(ChildNode.EntryID!= PrevID)
                ChildNode.HideChildren();
        }

        protected override void EnsureConnection()
        {
            base.EnsureConnection();
            // Falls back to the tree's connection when the base sets none.
            if(this.Connection==null && this.Tree!=null)
                this.Connection = this.Tree.Connection;
        }

        protected override void SetListingParams(EntryListingBaseSettings Params)
        {
            base.SetListingParams(Params);
            // Params must be EntryListingSettings, or this cast throws.
            EntryListingSettings eParams = (EntryListingSettings)Params;
            // only retrieve folders
            eParams.EntryFilter = EntryTypeFilter.Folders;
            // ignore shortcuts
            eParams.IncludeShortcuts = false;
            // The listing holds folders only, without shortcuts, sorted by name in ascending
            // order.
            eParams.SetSortColumn(SystemColumn.EntryName, Obnevio.RepositoryAccess.SortDirection.Ascending);
            UserSettings settings = this.m_Connection.SettingsCache.GetUserSettings(this.m_Connection);
            // Grouping follows the user's setting, with false passed as the default.
            eParams.GroupByEntryType = UserSettings.GetBooleanValue(settings["[SETTINGS]ColumnGroupedByFoldersAndDocuments"], false);
        }

        /// <summary></summary>
        /// <param name="e"></param>
        protected override void OnLoad(System.EventArgs e) {
            base.OnLoad(e);

            // Picks up the tree's branch length on each load.
            if(Tree!=null)
                MaxLength = Tree.MaxBranchLength;
        }

        /// <summary></summary>
        /// <param name="DisplayTable"></param>
        protected override void StyleDisplayTable(HtmlGenericControl DisplayTable)
        {
            base.StyleDisplayTable (DisplayTable);
        }

        /// <summary></summary>
        internal void RefreshChildren()
        {
            // Reloads the listing; ShowChildren uses it when the node is already expanded.
            LoadAndDisplayChildren();
        }

        internal override void OnDisconnected(EventArgs args)
        {
            // Disconnection is forwarded with a fresh EventArgs; without a tree it is dropped.
            if(this.Tree!=null)
                this.Tree.OnDisconnected(new EventArgs());
        }
    }

    //--------------------------------------------------------------
    // FolderTreeNode
    //
    //--------------------------------------------------------------
    [
    ToolboxData("<{0}:FolderTreeNode runat=server></{0}:FolderTreeNode>")
    ]
    internal class FolderTreeNode: EntryRow
    {
        /// <summary>
        /// The owning tree; when it is null, AddNode and the MaxBranchLength copy are skipped.
        /// </summary>
        internal FolderTree Tree;
        
        /// <summary>
        /// Non-null while expanded; HideChildren sets it back to null.
        /// </summary>
        internal FolderTreeBranch ChildBranch;

        /// <summary>
        /// A second row under the node's own row, holding an indent cell and the cell that contains
        /// the child branch.
        /// </summary>
        private HtmlTableRow ChildRow;
        private HtmlTableCell PlusBoxCell;
        private HtmlTableCell ChildCell;
        private HtmlAnchor PlusBoxLink;
        private HtmlGenericControl PlusBoxLinkText;

        internal FolderTreeNode(){}

        /// <summary></summary>
        internal override bool ShowRow()
        {
            // Nothing is added when the base row is not shown.
            if(!base.ShowRow())
                return false;

            // initialize plus box cells
            if(this.PlusBoxCell==null)
            {
                this.PlusBoxLink = new HtmlAnchor();
                this.PlusBoxLinkText = new HtmlGenericControl("span");
                this.PlusBoxLinkText.Attributes["class"]="FolderTreePlusBoxText";
                this.PlusBoxCell = new HtmlTableCell();
                this.ChildRow = new HtmlTableRow();
                this.ChildCell = new HtmlTableCell();
                HtmlTableCell TabCell = new HtmlTableCell();
                TabCell.EnableViewState=false;

                // Inserted at index 0 so the box sits left of the icon and name.
                this.DisplayRow.Cells.Insert(0,PlusBoxCell);
                // The empty first cell indents the child branch by one column.
                ChildRow.Cells.Add(TabCell);
                ChildRow.Cells.Add(ChildCell);

                this.PlusBoxCell.Controls.Add(this.PlusBoxLink);
                this.PlusBoxLink.Controls.Add(this.PlusBoxLinkText);
                this.SetPlusBoxImage();
                this.PlusBoxLink.ServerClick+=new EventHandler(PlusBoxLink_ServerClick);
                // ChildRow is added after the display row, so children render under their parent.
                this.Controls.Add(ChildRow);

                this.PlusBoxCell.Attributes["class"]="FolderTreePlusBoxCell";
            }

            // After a postback, Expanded can be true from view state while ChildBranch is null.
            // The branch is rebuilt here so the children reappear.
            if(Expanded)
            {
                if(ChildBranch==null)
                {
                    // initialize child branch if expanded
                    ChildBranch = new FolderTreeBranch();
                    ChildBranch.Tree = Tree;
                    ChildBranch.Connection = this.Connection;
                    if(Tree != null)
                        ChildBranch.MaxLength = Tree.MaxBranchLength;
                    ChildCell.Controls.Add(ChildBranch);
                }
            }
            // Marks this node as selected if its ID equals SelectedFolderID.
            if(Tree!=null)
                Tree.AddNode(this);

            return true;
        }

        internal void ShowSelectedIcon()
        {
            // make sure it looks like hyperlink
            this.NameText.Attributes["class"]="FolderTreeNameText";
            this.NameIcon.Attributes["class"]="FolderTreeNameImage";
            this.NameLink.Attributes["class"]="FolderTreeNameLink";

            // Record series takes precedence over record folder; any other folder gets the plain
            // open icon.
            if((EntryFlags & (uint)EntryFlag.IsRecordSeries)!=0)
                NameIcon.Src="~/images/RecordSeriesOpen.gif";
            else if((EntryFlags & (uint)EntryFlag.IsRecordFolder)!=0)
                NameIcon.Src="~/images/recordFolderOpen.gif";
            else
                NameIcon.Src="~/images/iFolderOpen.gif";
        }

        /// <summary>
        /// Draws the closed icons, in the same order of precedence as ShowSelectedIcon.
        /// </summary>
        internal override void ShowIcon()
        {
            // make sure it looks like hyperlink
            this.NameText.Attributes["class"]="FolderTreeNameText";
            this.NameIcon.Attributes["class"]="FolderTreeNameImage";
            this.NameLink.Attributes["class"]="FolderTreeNameLink";

            if((EntryFlags & (uint)EntryFlag.IsRecordSeries)!=0)
                NameIcon.Src="~/images/RecordSeries.gif";
            else if((EntryFlags & (uint)EntryFlag.IsRecordFolder)!=0)
                NameIcon.Src="~/images/recordFolder.gif";
            else
                NameIcon.Src="~/images/iFolderClosed.gif";
        }

        internal void ShowUnselectedIcon()
        {
            ShowIcon();
        }

        protected override void NameLink_ServerClick(object sender, EventArgs e)
        {
            // Clicking the name expands the folder, or reloads its listing if it is already open,
            // before the base click handler runs.
            this.ShowChildren(true);
            base.NameLink_ServerClick (sender, e);
        }

        private void PlusBoxLink_ServerClick(object sender, EventArgs e)
        {
            // Toggles the branch: an open branch is removed, and a closed one is created and
            // loaded from the server.
            if(Expanded)
                HideChildren();
            else
                ShowChildren(true);
        }

        /// <summary>
        /// ShowRow must have run first, because ChildCell and the plus box are created there.
        /// Expanding creates a branch that lists folder EntryID, and RetrieveFromServer sets
        /// whether it loads its children from the server. When the node is already expanded, the
        /// listing is reloaded instead.
        /// </summary>
        internal void ShowChildren(bool RetrieveFromServer)
        {
            if(!Expanded)
            {
                // expand children
                ChildBranch = new FolderTreeBranch();
                this.ChildCell.Controls.Add(ChildBranch);
                ChildBranch.Connection = this.Connection;
                ChildBranch.Tree = Tree;
                ChildBranch.RetrieveChildren = RetrieveFromServer;
                if(Tree != null)
                    ChildBranch.MaxLength = Tree.MaxBranchLength;
                ChildBranch.FolderID = EntryID;
                this.Expanded = true;
                SetPlusBoxImage();
            }
            else
                ChildBranch.RefreshChildren();
        }

        /// <summary>
        /// Has no effect when collapsed. Otherwise the branch is closed for its folder and removed
        /// from the page, and the plus box goes back to "+".
        /// </summary>
        internal void HideChildren()
        {
            if(Expanded)
            {
                // hide children, remove child branch
                ChildBranch.Close(ChildBranch.FolderID);
                this.ChildCell.Controls.Remove(ChildBranch);
                ChildBranch = null;
                this.Expanded=false;
                SetPlusBoxImage();
            }
        }

        /// <summary>
        /// Needs PlusBoxLink and PlusBoxLinkText, which ShowRow creates.
        /// </summary>
        private void SetPlusBoxImage()
        {
            if(Expanded)
            {
                this.PlusBoxLink.Attributes["class"]="FolderTreeContractBox";
                PlusBoxLinkText.InnerText = "-" ;
            }
            else
            {
                this.PlusBoxLink.Attributes["class"]="FolderTreeExpandBox";
                PlusBoxLinkText.InnerText = "+";
	        }
        }

        internal override void EnsureConnection()
        {
            base.EnsureConnection();
            // The same fallback as the branch uses: the tree's connection when the base sets none.
            if(this.Connection==null && this.Tree!=null)
            {
                this.Connection = this.Tree.Connection;
            }
        }

        internal bool Expanded
        {
            set{ViewState["Expanded"]=value;}
            // Kept in view state so expansion survives postbacks; an unset value reads as false.
            get{return(ViewState["Expanded"]!=null && (bool)ViewState["Expanded"]);}
        }
    }
}
