/*
 * Renders an ASP.NET Web Forms login panel and connects the user to a repository through
 * WLConnectionManager, raising LoggedIn when the connection is ready. CreateChildControls builds
 * the control tree once, and every property that touches a child calls EnsureChildControls first.
 * OnLoad fills in localized labels and may log in at once. OnPreRender rebuilds the repository
 * dropdown from the virtual directory's login entries and sets the user and password boxes for
 * auto-login entries. The repository id is resolved by GetDBID from several sources in a fixed
 * order. A separate panel lets a user whose password must change log in with the old password and
 * set a new one.
 */
using Obnevio.IdentityModel;
using Obnevio.RepositoryAccess;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing.Design;
using System.IdentityModel.Services;
using System.Reflection;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// ParseChildren(true, "Databases") makes inner markup populate the Databases collection rather
	/// than child controls, and PersistChildren(false) keeps the designer from writing child
	/// controls back as markup.
	/// </summary>
	[System.ComponentModel.Designer(typeof(Login8Designer), typeof(IDesigner))]
	[
		ToolboxData("<{0}:LoginInterface runat=server></{0}:LoginInterface>"),

		ParseChildren(true, "Databases"),
		PersistChildren(false)
		
	]
	public sealed class LoginInterface8 : WebControl, INamingContainer
	{
        /// <summary>
        /// Localized string source. LoadStrings is called in CreateChildControls, OnLoad and
        /// SetDatabaseElementVisibilities before any GetString lookup.
        /// </summary>
        Internationalizer m_strings;

		#region Private members

		/// <summary>
		/// 
		///		The server list collection
		/// </summary>
		private DatabasePairCollection	m_DBList;

        /// <summary>
        /// The fields below are created only in CreateChildControls, so code outside it must call
        /// EnsureChildControls before using them.
        /// </summary>
        LiteralControl UserText;
        LiteralControl PasswordText;
        LiteralControl Repository1Text;
        LiteralControl Repository2Text;
        HtmlGenericControl ErrorText;
        /// <summary>
        /// Hidden input that holds the repository name, so DatabaseName travels with the form on
        /// each postback.
        /// </summary>
        HtmlInputHidden DBBox;     
        HtmlGenericControl DisplayNameSpan;
        LiteralControl DisplayNameText;
        
        DropDownList RepositoryDropDownList;
        HtmlInputText UserBox;
        HtmlInputText PasswordBox;

        HtmlButton ChangePasswordBtn;
        HtmlButton ChangeUserBtn;
        
        HtmlGenericControl CurrentPassword;
        HtmlGenericControl ChangeCurrentPassword;
        HtmlInputText CurrentPasswordTextBox;
        HtmlGenericControl EnterNewPassword;
        HtmlInputText EnterNewPasswordTextBox;
        HtmlGenericControl ConfirmPassword;
        HtmlInputText ConfirmPasswordTextBox;
        /// <summary>
        /// Container for the change-password panel. It stays hidden until FlipState(true) shows it.
        /// </summary>
        HtmlGenericControl InputPasswordDiv;
        HtmlButton CancelNewPasswordBtn;
        HtmlButton OKNewPasswordBtn;
        HtmlGenericControl PasswordError;

        LiteralControl ErrorBreak;
        LiteralControl ServerBoxBreak;
        HtmlGenericControl DBBoxLine;
        HtmlGenericControl ServerLine;
        HtmlGenericControl UserLine;
        HtmlGenericControl PasswordLine;

        HtmlGenericControl DBBoxField;

        /// <summary>
        /// Placeholder shown in the disabled password box for auto-login entries. It is display
        /// text only and is not the account's password.
        /// </summary>
        private readonly string DUMMY_PASSWORD = "********";

        #endregion


		#region Construction, initialization and rendering

        /// <summary>
        /// Defaults: the repository dropdown is shown, Windows authentication is on, and the DBID
        /// is -1 with no override, so GetDBID falls through to its other sources.
        /// </summary>
        public LoginInterface8()
            : base()
		{
			// create the server list.
			m_strings = new Internationalizer();
            m_DBList = new DatabasePairCollection();
			m_showFriendlyNameDropDown = true;

            UseWindowsAuthentication = true;
            m_DBID = -1;
            m_overrideDBID = false;

		}

        public bool UseWindowsAuthentication { get; set; }
        public bool HideLogin { get; set; }

        public static WLLogLevel GetLogLevel()
        {
            // Delegates to the log level of the LoginInterface class, so both controls report the
            // same level.
            return LoginInterface.GetLogLevel();
        }
        
		/// <summary>
		/// Backed by the hidden DBBox input rather than view state. Login may overwrite it with the
		/// name from the dest query string or from the DBID lookup.
		/// </summary>
		public string DatabaseName
		{
			get
			{
				EnsureChildControls();

				return DBBox.Value;
			}
			set
			{
				EnsureChildControls();

				DBBox.Value = value;
			}
			
		}

        public bool UseSSL
		{
            get
            {
                // A missing view-state entry reads as false, so SSL is off unless a page sets it.
                if (ViewState["UseSSL"] == null)
                    return false;

                return (bool)ViewState["UseSSL"];
            }
            set
            {
                ViewState["UseSSL"] = value;
            }
		}

        public string DisplayName
        {
            get
            {
                EnsureChildControls();
                // Reads the view-state entry named "DisplayName" through Util.ViewState, passing
                // DatabaseName as its third argument.
                return Util.ViewState.GetValue<string>(ViewState, "DisplayName", DatabaseName);
            }
            set
            {
                EnsureChildControls();
                // The setter updates the literal shown inside DisplayNameSpan as well as the
                // view-state entry the getter reads. OnPreRender later copies that literal into
                // the span's header text.
                DisplayNameText.Text = value;
                Util.ViewState.SetValue(ViewState, "DisplayName", value);
            }

        }

		/// <summary>
		/// Reads and writes the posted value of UserBox. Login copies it into view state so it can
		/// be restored after the box is disabled.
		/// </summary>
		public string UserName
		{
			get
			{
				EnsureChildControls();

				return UserBox.Value;
			}
			set
			{
				EnsureChildControls();

				UserBox.Value = value;
			}
			
		}

		public string Password
		{
			get
			{
				EnsureChildControls();

				return PasswordBox.Value;
			}
			set
			{
				EnsureChildControls();

				PasswordBox.Value = value;
			}
			
        }

        /// <summary>
        /// Explicit repository id. It stays -1 until the setter or Login assigns it.
        /// </summary>
        int m_DBID;
        public int DBID
        {
            get
            {
                return m_DBID;
            }

            // Assigning any value, including -1, sets m_overrideDBID so GetDBID checks this value
            // first.
            set
            {
                m_DBID = value;
                m_overrideDBID = true;

            }
        }

        /// <summary>
        /// When true, GetDBID returns m_DBID ahead of the dropdown, query string and session,
        /// provided m_DBID is not -1.
        /// </summary>
        bool m_overrideDBID;

		protected override void OnLoad(System.EventArgs e)
		{
			base.OnLoad (e);
 
            // Strings must be loaded before DisplayStrings and the aria labels read them.
            m_strings.LoadStrings();

            EnsureChildControls();
            DisplayStrings();

            // Screen-reader labels reuse the localized caption texts, so this must run after
            // DisplayStrings. The dropdown gets its label only when it is visible.
            this.UserBox.Attributes["aria-label"] = this.UserText.Text;
            this.PasswordBox.Attributes["aria-label"] = this.PasswordText.Text;
            if (this.RepositoryDropDownList.Visible)
            {
                this.RepositoryDropDownList.Attributes["aria-label"] = this.Repository2Text.Text;
            }

            this.CurrentPasswordTextBox.Attributes["aria-label"] = this.CurrentPassword.InnerText;
            this.EnterNewPasswordTextBox.Attributes["aria-label"] = this.EnterNewPassword.InnerText;
            this.ConfirmPasswordTextBox.Attributes["aria-label"] = this.ConfirmPassword.InnerText;

            // Logs in without a button click in two cases: AutoLogin is set while the dropdown
            // holds no items, or cloud mode is on and PreventReconnect is false. The return skips
            // the rest of OnLoad after the attempt.
            if ((this.AutoLogin && this.RepositoryDropDownList.Items.Count == 0) || (WLConnectionManager.CloudMode && !this.PreventReconnect))
            {
                Login();
                return;
            }

		}


        private void DisplayStrings()
        {   
            // Each caption gets a trailing colon. Both repository literals get the same text.
            Repository1Text.Text = m_strings.GetString("STR_REPOSITORY") + ":";
            Repository2Text.Text = m_strings.GetString("STR_REPOSITORY") + ":";
            UserText.Text = m_strings.GetString("STR_USERNAME") + ":";
            PasswordText.Text = m_strings.GetString("STR_PASSWORD") + ":";

            ChangePasswordBtn.InnerText = m_strings.GetString("STR_CHANGE_PASSWORD");
            ChangeUserBtn.InnerText = m_strings.GetString("LOGON_AS_DIFFERENT_USER");
            ChangeCurrentPassword.InnerText = m_strings.GetString("STR_CHANGE_CURRENT_PASSWORD");
            CurrentPassword.InnerText = m_strings.GetString("STR_CURRENT_PASSWORD");
            EnterNewPassword.InnerText = m_strings.GetString("STR_ENTER_NEW_PASSWORD");
            ConfirmPassword.InnerText = m_strings.GetString("STR_CONFIRM_PASSWORD");
            OKNewPasswordBtn.InnerText = m_strings.GetString("STR_OK");
            CancelNewPasswordBtn.InnerText = m_strings.GetString("STR_CANCEL");

        }

        private void DropDown_Index_Changed(Object sender, EventArgs e)
        {

            // The dropdown posts back on change, and this stores the chosen id in Session["dbid"].
            // GetDBID reads that session value when the override, the selection and the query
            // string yield nothing.
            Page.Session["dbid"] = GetSelectedDBID();
        }


        /// <summary>
        /// Builds the whole child tree. The order is ErrorText, then a fieldset holding the
        /// repository line (label, dropdown, display-name span and hidden DBBox) and an empty
        /// server line, then the user and password lines, the two action buttons, and the hidden
        /// change-password panel.
        /// </summary>
        protected override void CreateChildControls()
		{
            m_strings.LoadStrings();
            
            //controls
            Repository1Text = new LiteralControl();
            Repository2Text = new LiteralControl();
            UserText = new LiteralControl();
            PasswordText = new LiteralControl();

            // Error banner. It stays hidden until Login or OnPreRender fills it and sets Visible.
            ErrorText = new HtmlGenericControl("div");
            ErrorText.Attributes["class"] = "LoginError alert alert-danger";
            ErrorText.Visible = false;
            
            
            
            DBBox = new HtmlInputHidden();
            DisplayNameSpan = new HtmlGenericControl("span");
            DisplayNameText = new LiteralControl();
            RepositoryDropDownList = new DropDownList();
            UserBox = new HtmlInputText();
            // A password-type input, so the browser masks what is typed. The three change-password
            // boxes use the same type.
            PasswordBox = new HtmlInputText("password");
            ErrorBreak = new LiteralControl("<br>");
            ServerBoxBreak = new LiteralControl("<br>");
            
            DBBoxLine = new HtmlGenericControl("div");
            ServerLine = new HtmlGenericControl("div");            
            UserLine = new HtmlGenericControl("div");
            PasswordLine = new HtmlGenericControl("div");

            // AutoPostBack makes each selection change post back, so DropDown_Index_Changed runs
            // on the server.
            this.RepositoryDropDownList.AutoPostBack = true;
            this.RepositoryDropDownList.SelectedIndexChanged += new EventHandler(DropDown_Index_Changed);
            this.RepositoryDropDownList.Attributes["style"] = "width: 100%;";

            ChangePasswordBtn = new HtmlButton();
            ChangePasswordBtn.Visible = false;
            ChangeUserBtn = new HtmlButton();
            ChangeUserBtn.Attributes["style"] = "margin-left: 5px; margin-right: 5px;";
            ChangeUserBtn.Visible = false;

            ChangeCurrentPassword = new HtmlGenericControl("div");
            ChangeCurrentPassword.Attributes["style"] = "font-weight: 600; margin-bottom: 10px;";
            
            CurrentPassword = new HtmlGenericControl("div");
            CurrentPasswordTextBox = new HtmlInputText("password");
                        
            EnterNewPassword = new HtmlGenericControl("div");
            EnterNewPasswordTextBox = new HtmlInputText("password");
                        
            ConfirmPassword = new HtmlGenericControl("div");
            ConfirmPasswordTextBox = new HtmlInputText("password");

            InputPasswordDiv = new HtmlGenericControl("div");
            CancelNewPasswordBtn = new HtmlButton();
            OKNewPasswordBtn = new HtmlButton();
            // Created without a tag name, and hidden until OKNewPasswordBtn_ServerClick reports an
            // error in it.
            PasswordError = new HtmlGenericControl();
            PasswordError.Visible = false;            
            PasswordError.Attributes["class"] = "LoginError alert alert-danger";

            
            // Setup child control
            RepositoryDropDownList.ID = "RepositoryDD";
            // Fixed IDs give stable client IDs. The client-side check built in OnPreRender uses
            // them, and they keep posted values mapped to the right controls.
            RepositoryDropDownList.Visible = false;
            
            DBBoxField = new HtmlGenericControl( "fieldset" );
            DBBoxField.Attributes["class"] = "LoginTextFieldset";
            
            DBBox.ID = "DBBox";
            DisplayNameText.ID = "DisplayNameBox";
            UserBox.ID = "UserBox";
            PasswordBox.ID = "PasswordBox";
            EnterNewPasswordTextBox.ID = "EnterNewPasswordTextBox";
            ConfirmPasswordTextBox.ID = "ConfirmPasswordTextBox";
            PasswordError.ID = "PasswordError";
            InputPasswordDiv.ID = "InputPasswordDiv";
            ChangePasswordBtn.ID = "ChangePasswordBtn";
            ChangePasswordBtn.Attributes["class"] = "btn";
            ChangeUserBtn.ID = "ChangeUserBtn"; 
            ChangeUserBtn.Attributes["class"] = "btn btn-neutral";
            OKNewPasswordBtn.ID = "OKNewPasswordBtn";
            OKNewPasswordBtn.Attributes["class"] = "btn btn-primary OKNewPasswordBtn";
            CancelNewPasswordBtn.ID = "CancelNewPasswordBtn";
            CancelNewPasswordBtn.Attributes["class"] = "btn btn-neutral";
           
            // Server-side click handlers for the four buttons. They fire only on a postback that
            // recreates the same controls with the same IDs.
            this.ChangePasswordBtn.ServerClick += new EventHandler(ChangePasswordBtn_ServerClick);
            this.ChangeUserBtn.ServerClick += new EventHandler(ChangeUserBtn_ServerClick);
            this.OKNewPasswordBtn.ServerClick += new EventHandler(OKNewPasswordBtn_ServerClick);
            this.CancelNewPasswordBtn.ServerClick += new EventHandler(CancelNewPasswordBtn_ServerClick);

            Controls.Add(ErrorText);
            
            // Set CSS style of the child controls
            DBBox.Attributes["class"] = "LoginFieldsetInputBox";
            DisplayNameSpan.Attributes["class"] = "LoginFieldsetInputBox";
            // The localized STR_DIR_ATTRIBUTE suffix is appended to the base CSS class.
            // SetDatabaseElementVisibilities applies the same pattern again at prerender.
            UserBox.Attributes["class"] = "LoginInputBox" + m_strings.GetString("STR_DIR_ATTRIBUTE");
            PasswordBox.Attributes["class"] = "LoginInputBox" + m_strings.GetString("STR_DIR_ATTRIBUTE");

            DBBoxLine.Attributes["class"] = "LoginInputLine";
            ServerLine.Attributes["class"] = "LoginInputLine";
            UserLine.Attributes["class"] = "LoginInputLine";
            PasswordLine.Attributes["class"] = "LoginInputLine";
            RepositoryDropDownList.Attributes["class"] = "LoginInputBox" + m_strings.GetString("STR_DIR_ATTRIBUTE");

            // The fieldset is added to Controls before its children are attached. DBBoxLine is its
            // first child and ServerLine follows.
            Controls.Add(DBBoxField);
            DBBoxField.Controls.Add(DBBoxLine);

            // Add child controls to the parents
            DisplayNameSpan.Controls.Add(DisplayNameText);            
            DBBoxLine.Controls.Add(Repository2Text);
            DBBoxLine.Controls.Add(RepositoryDropDownList);
            DBBoxLine.Controls.Add(DisplayNameSpan);
            DBBoxLine.Controls.Add(DBBox);           
            DBBoxField.Controls.Add(ServerLine);
            
            Controls.Add(UserLine);            
            UserLine.Controls.Add(UserText);
            UserLine.Controls.Add(UserBox);
            

            Controls.Add(PasswordLine);
            PasswordLine.Controls.Add(PasswordText);
            PasswordLine.Controls.Add(PasswordBox);
            
            Controls.Add(ChangePasswordBtn);
            Controls.Add(ChangeUserBtn);           
            
            // The change-password panel starts hidden. Its contents render in the order added:
            // separators, heading, the current/new/confirm prompts with their boxes, the OK and
            // Cancel buttons, then PasswordError.
            InputPasswordDiv.Visible = false;
            InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
            InputPasswordDiv.Controls.Add(new LiteralControl("<hr>"));
            InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
            InputPasswordDiv.Controls.Add(ChangeCurrentPassword);
            InputPasswordDiv.Controls.Add(CurrentPassword);
            InputPasswordDiv.Controls.Add(CurrentPasswordTextBox);
            InputPasswordDiv.Controls.Add(EnterNewPassword);            
            InputPasswordDiv.Controls.Add(EnterNewPasswordTextBox);
            InputPasswordDiv.Controls.Add(ConfirmPassword);
            InputPasswordDiv.Controls.Add(ConfirmPasswordTextBox);
            InputPasswordDiv.Controls.Add(OKNewPasswordBtn);
            InputPasswordDiv.Controls.Add(CancelNewPasswordBtn);
            InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
            InputPasswordDiv.Controls.Add(PasswordError);            
            InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
            Controls.Add(InputPasswordDiv); 

        }


        /// <summary>
        /// Creates a connection using the selected repository. Calls Connect() if no exceptions
        /// are thrown.
        /// </summary>
        public void Login()
        {
            // Holds the "ref" value from the dest parameter. The error handler compares it with
            // "designer" to choose a more specific message.
            string destinationPage = "";

            try
            {
                // Saves the typed user name so it can be restored once the user box is disabled,
                // because browsers do not post disabled inputs.
                ViewState["UserName"] = this.UserName;

                HideLogin = false;

                // Example: dest=%2Fbrowse.aspx%3Fref%3Ddesigner%26repo%3DDocs unescapes to
                // "/browse.aspx?ref=designer&repo=Docs". That gives destinationPage "designer" and
                // DatabaseName "Docs".
                string destinationUri = Page.Request.QueryString["dest"];
                if (!string.IsNullOrEmpty(destinationUri))
                {
                    string destination = Uri.UnescapeDataString(destinationUri);
                    int start = destination.IndexOf("?");
                    if (start >= 0)             // '?' was found
                    {
                        // get destination page
                        destinationPage = HttpUtility.ParseQueryString(destination.Substring(start)).Get("ref");

                        var repoName = HttpUtility.ParseQueryString(destination.Substring(start)).Get("repo");
                        if (!String.IsNullOrEmpty(repoName))
                        {
                            DatabaseName = repoName;
                        }
                    }
                }

                // Resolves the id once and marks it as overridden, so later GetDBID calls on this
                // request return the same value.
                m_DBID = GetDBID();
                m_overrideDBID = true;

                var vdir = WLConnectionManager.VDirNameFromRequest(Page.Request);
                // With no id found, the virtual directory's default DBID is used, but only when
                // EnableDefaultDBID is set.
                if ( m_DBID == -1 )
                {
                    var config = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId());
                    WLVirtualDirectory vd;
                    if ( config.TryGetWLVirtualDirectory( vdir, out vd ) && vd.EnableDefaultDBID)
                    {
                        m_DBID = vd.DefaultDBID;
                    }
                }

                // Attempt to get the server/database from the virtual directory
                var server = WLConnectionManager.ServerNameFromDbid(vdir, m_DBID.ToString() );
                // A known DBID replaces any repository name taken from the query string with the
                // name configured for that id.
                if ( m_DBID != -1)
                {
                    DatabaseName = WLConnectionManager.RepoNameFromDbid(vdir, m_DBID.ToString());
                }

                // These messages are thrown as plain Exceptions. The generic catch below compares
                // its message with these same localized strings to decide whether to transfer to
                // Error.aspx in cloud mode.
                if (string.IsNullOrEmpty(DatabaseName))
                {
                    throw new Exception(m_strings.GetString("STR_REPOSITORY_NOT_SPECIFIED"));
                }
                if (string.IsNullOrEmpty(server))
                {
                    throw new Exception(m_strings.GetString("STR_SERVER_NOT_SPECIFIED"));
                }

                WLConnectionManager connMgr = WLConnectionManager.GetConnectionManager(Page.Session);
                string installDir = InstallDir.Path;

                // m_overrideDBID was set to true above, so this passes m_DBID as text, e.g. "-1"
                // when nothing was resolved.
                string dbid = (m_overrideDBID || WLConnectionManager.CloudMode ? m_DBID : GetDBID()).ToString();
                connMgr.Connect(vdir, DatabaseName, server, UserName, Password, installDir, Page, UseWindowsAuthentication, UseSSL, dbid);
                // The false argument is passed unchanged to GetConnectionByVdirAndRepoName when
                // the connection that Connect registered for this vdir and repository is fetched
                // back.
                WLConnection conn = connMgr.GetConnectionByVdirAndRepoName(vdir, DatabaseName, false);
                
                // A password login whose user must change the password shows the change and
                // switch-user buttons, hides every input line, and sets HideLogin. That stops the
                // LoggedIn event below.
                if (conn.LoggedInWithPassword)
                {
                    UserInfo userInfo = conn.RepositoryCacheManager.GetLFUserInfo(conn);
                    if (userInfo != null && userInfo.MustChangePassword)
                    {
                        ChangePasswordBtn.Visible = true;
                        ChangeUserBtn.Visible = true;
                        HideLogin = true;
                        ErrorText.InnerText = m_strings.GetString("STR_PASSWORD_EXPIRED");
                        ErrorText.Visible = true;
                        DBBoxField.Visible = false;
                        ServerLine.Visible = false;
                        UserLine.Visible = false;
                        PasswordLine.Visible = false;
                    }
                }
                // LoggedIn is raised only when no branch above asked to keep the user on the login
                // panel.
                if (!HideLogin)
                {
                    OnLoggedIn(new LoggedInEventArgs(conn));
                }

            }
            catch (ThreadAbortException)
            {
            }
            catch (ObnevioRepositoryException lre)
            {
                // Each repository error is logged at Debug and first shown with its generic
                // localized text. The code-specific branches below may replace that text.
                Logger.WriteLogEntry(lre, WLLogLevel.Debug);
                ErrorText.InnerText = Util.ObnevioRepositoryExceptions.GetLocalizedMessage(lre, m_strings);
                ErrorText.Visible = true;

                // For code 9013 the message is stored on the session's connection manager for
                // Error.aspx to read, and the request is transferred there. If the transfer
                // throws, the credential fields are hidden instead.
                if (lre.ErrorCode == 9013) // Security.SecurityException, maybe from Cloud
                {
                    if (WLConfigHelper.CloudMode)
                    {
                        ErrorText.InnerText = m_strings.GetString("STR_ACCESS_IS_DENIED_CLOUD");
                    }

                    if(!String.IsNullOrEmpty(destinationPage) || !String.IsNullOrEmpty(Page.Request.QueryString["ref"]))
                    {
                        if (String.IsNullOrEmpty(destinationPage))
                        {
                            destinationPage = Page.Request.QueryString["ref"];
                        }

                        // An access failure for the "designer" destination gets a dedicated
                        // message, whether the ref came from dest or from the page's own query
                        // string.
                        if (String.Equals(destinationPage, "designer"))
                        {
                            ErrorText.InnerText = m_strings.GetString("ERR_CONFIGURE_PUBLIC_USER");
                        }
                    }

                    WLSession.GetSessionObject(System.Web.HttpContext.Current.Session).ConnectionManager.ErrorMsg = ErrorText.InnerText;
                    try
                    {
                        System.Web.HttpContext.Current.Server.Transfer("Error.aspx");
                    }
                    catch (Exception)
                    {
                        this.UserText.Visible = false;
                        this.UserBox.Visible = false;
                        this.PasswordText.Visible = false;
                        this.PasswordBox.Visible = false;
                        this.HideLogin = true;
                    }

                }
                else if (lre.ErrorCode == 9538) // Unable to add user to session group
                {
                    if (WLConfigHelper.CloudMode)
                    {
                        // In cloud mode a dedicated message is stored for Error.aspx. Outside
                        // cloud mode the transfer still happens with whatever message was already
                        // stored.
                        ErrorText.InnerText = m_strings.GetString("PUBLIC_PORTAL_UNSUPPORTED");
                        WLSession.GetSessionObject(System.Web.HttpContext.Current.Session).ConnectionManager.ErrorMsg = ErrorText.InnerText;
                    }
                    System.Web.HttpContext.Current.Server.Transfer("Error.aspx");
                }
                else if (lre.ErrorCode == 9075) // password_needs_changing: need to present the user with a panel where they can change their password
                {
                    // Code 9075 keeps the user on this panel with the change-password and
                    // switch-user buttons, and the error text already set.
                    ChangePasswordBtn.Visible = true;
                    ChangeUserBtn.Visible = true;
                    HideLogin = true;
                }
                else if (lre.ErrorCode == 9019)  // InvalidObjectNameException
                {
                    ErrorText.InnerText = m_strings.GetString("ERR_LOGIN_INVALID_OBJECT_NAME");
                }
                else
                {
                    // Any other code hides the change buttons. With AutoLogin the boxes are locked
                    // and the placeholder password is shown. Otherwise the exception is rethrown,
                    // and the sibling catch (Exception) below does not catch it.
                    ChangePasswordBtn.Visible = false;
                    ChangeUserBtn.Visible = false;
                    if (AutoLogin)
                    {
                        UserBox.Disabled = true;
                        PasswordBox.Value = DUMMY_PASSWORD;
                        PasswordBox.Disabled = true;
                        HideLogin = true;
                    }
                    else
                    {
                        throw;
                    }
                }
            }
            catch (Exception lre)
            {
                // Non-repository failures show the exception message directly and choose their
                // handling by comparing that message with localized strings.
                ErrorText.InnerText = lre.Message;
                ErrorText.Visible = true;

                if (lre.Message.Equals(m_strings.GetString("STR_PASSWORD_EXPIRED")))
                {
                    ChangePasswordBtn.Visible = true;
                    ChangeUserBtn.Visible = true;

                    HideLogin = true;
                }
                else if (WLConnectionManager.CloudMode
                    && (lre.Message.Equals(m_strings.GetString( "STR_REPOSITORY_NOT_SPECIFIED")) 
                        || lre.Message.Equals(m_strings.GetString( "STR_SERVER_NOT_SPECIFIED"))))
                {
                    WLSession.GetSessionObject( System.Web.HttpContext.Current.Session ).ConnectionManager.ErrorMsg = lre.Message;
                    System.Web.HttpContext.Current.Server.Transfer( "Error.aspx" );
                }
                else
                {
                    ChangePasswordBtn.Visible = false;
                    ChangeUserBtn.Visible = false;

                    if (AutoLogin)
                    {
                        UserBox.Disabled = true;
                        PasswordBox.Disabled = true;
                        HideLogin = true;
                    }
                    else
                    {
                        throw;
                    }
                }
                // Reached only when the branch above did not rethrow or transfer.
                Logger.WriteLogEntry(lre, WLLogLevel.Verbose);
            }

        }


        /// <summary>
        ///		The server list collection - used as the base for login etc.
        /// </summary>
        [
            PersistenceMode(PersistenceMode.InnerDefaultProperty),
            DesignerSerializationVisibility(DesignerSerializationVisibility.Content)
        ]
        public DatabasePairCollection Databases
        {
            get
            {
                // No setter: markup adds items to this same collection instance, which the
                // constructor creates.
                return m_DBList;
            }
        }

        /// <summary>
        /// Determines if the controls are disabled or not
        /// </summary>
        public bool Disabled { get; set; }

        /// <summary>
        /// Dynamic control visibility based on visibility of this control
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            // Runs after postback events, so visibility changes made by Login and the button
            // handlers are in place before the boxes' state is set below.
            base.OnPreRender(e);
            SetDatabaseElementVisibilities();

            // Register client side script
            String Command = "if(document.getElementById('" + EnterNewPasswordTextBox.ClientID + "').value != document.getElementById('" + ConfirmPasswordTextBox.ClientID + "').value)";
            Command += "{document.getElementById('" + PasswordError.ClientID + "').innerHTML='" + m_strings.GetString("STR_PASSWORDS_NOMATCH") + "';return false;}";
            OKNewPasswordBtn.Attributes.Add("onclick", Command);        
            
            // Captured before the user box is overwritten below, so CheckDisableUserAndPasswordBox
            // can restore the typed name while the change-password UI is shown.
            string txtUserNameVal =  UserBox.Value; 
            var config = WLConfigHelper.GetConfiguration( WLConnectionManager.GetAccountId());
            // The virtual directory lookup may leave vd null. The dropdown branch then adds no
            // items.
            config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out WLVirtualDirectory vd);
            if(ShowFriendlyNameDropDown)
            {
                
                
                // On postback SelectedIndex reflects the posted choice, so it is kept and
                // reapplied after the items are rebuilt. An index of -1 becomes the first item.
                int lastSelectedIndex = RepositoryDropDownList.SelectedIndex;
                if (lastSelectedIndex == -1)
                {
                    lastSelectedIndex = 0;
                }
                RepositoryDropDownList.Items.Clear();


                string dbid = null;
                string repository = null;
                try
                {
                    // The whole query string is unescaped and reparsed. Parsing failures are
                    // ignored and leave dbid and repository null.
                    string destination = Uri.UnescapeDataString(this.Page.Request.QueryString.ToString());
                    NameValueCollection nvc = HttpUtility.ParseQueryString(destination);
                    dbid = nvc["dbid"];
                    repository = nvc["repo"];
                }
                catch (Exception)
                { }

                // Items are added in the same order as vd.LoginEntries, which lets the selected
                // index be used later to index that list directly.
                if (vd != null)
                foreach(var loginEntry in vd.LoginEntries)
			    {
                    // Each item value packs five fields joined by "###". For example, Database
                    // "Repo", DisplayName "Main", Windows auth, no auto-login and DBID 3 give
                    // "Repo###Main###D###false###3". GetSelectedDBID splits it back and reads the
                    // fifth part.
                    string[] strParts = new string[5] {loginEntry.Database, 
							  loginEntry.DisplayName, 
							  loginEntry.UseWindowsAuthentication ? "D" : "L",
							  loginEntry.AutoLogin ? "true" : "false",
							  loginEntry.DBID.ToString() };

				    string strDataRow = string.Join( "###", strParts );

				    ListItem li = new ListItem( loginEntry.DisplayName, strDataRow );

                    RepositoryDropDownList.Items.Add(li);

                    // Preselection runs only on the first request. Later requests keep the posted
                    // selection.
                    if ( !Page.IsPostBack)
                    {
				        // An entry is chosen when its DBID matches the query dbid. With no dbid,
				        // it is chosen when its Database equals the repo parameter or its DBID
				        // equals the directory's DefaultDBID. The comparisons ignore case.
				        if (String.IsNullOrEmpty(dbid) || !String.Equals(loginEntry.DBID.ToString(), dbid, StringComparison.InvariantCultureIgnoreCase))
				        {
					        if (String.IsNullOrEmpty(dbid) && !String.IsNullOrEmpty(repository) && String.Equals(loginEntry.Database, repository, StringComparison.InvariantCultureIgnoreCase))
					        {
					        }
					        else if(String.IsNullOrEmpty(dbid) && String.Equals(vd.DefaultDBID.ToString(), loginEntry.DBID.ToString(), StringComparison.InvariantCultureIgnoreCase))
					        {
					        }
					        else
					        {
						        continue;
					        }
				        }
                        // The loop does not stop on a match, so the last matching entry wins.
                        // Example: DBIDs 1, 2, 3 with dbid=2 give index 1.
                        lastSelectedIndex = RepositoryDropDownList.Items.Count - 1;
                    }
			    }
 
                // With no login entries, the form is reduced to the "no repositories" message:
                // captions are cleared, the boxes are hidden with display:none, and HideLogin is
                // set.
                if (RepositoryDropDownList.Items.Count == 0)
                {
                    RepositoryDropDownList.Visible = false;
                    DisplayNameSpan.Visible = false;
                    if (HttpContext.Current.Session["SessionLanguage"] != null)
                    {
                        // Uses the session's language when one is stored. Otherwise the default
                        // lookup is used.
                        SetErrorText(m_strings.GetString("STR_NO_REPOSITORIES_SET_UP", HttpContext.Current.Session["SessionLanguage"].ToString()));
                    }
                    else
                    {
                        SetErrorText(m_strings.GetString("STR_NO_REPOSITORIES_SET_UP"));
                    }
                    ErrorText.Visible = true;

                    Repository1Text.Text = string.Empty;
                    Repository2Text.Text = string.Empty;
                    UserText.Text = string.Empty;
                    PasswordText.Text = string.Empty;

                    this.UserBox.Style[HtmlTextWriterStyle.Display] = "none";
                    this.PasswordBox.Style[HtmlTextWriterStyle.Display] = "none";

                    this.HideLogin = true;
                }
                else
                {

                    RepositoryDropDownList.Visible = true;
                    DisplayNameSpan.Visible = false;

                    // Relies on the item and entry lists being in the same order. The entry at the
                    // selected index decides auto-login.
                    LoginEntry loginEntry = vd.LoginEntries[lastSelectedIndex];

                    bool bAutoLoginSelected = loginEntry.AutoLogin;

                    if (bAutoLoginSelected)
                    {
                        // Auto-login with Windows authentication, and anonymous authentication not
                        // in use, shows the server's AUTH_USER. Other auto-login entries show the
                        // configured user name. Both show the placeholder password and set
                        // Disabled.
                        if (loginEntry.UseWindowsAuthentication && !loginEntry.UseAnonymousAuthentication() )
                        {
                            UserBox.Value = Page.Request.ServerVariables["AUTH_USER"];
                        }
                        else
                        {
                            UserBox.Value = loginEntry.Username;
                        }
                        PasswordBox.Value = DUMMY_PASSWORD;   // dummy value for the password box
                        this.Disabled = true;
                    }
                    else
                    {
                        UserBox.Value = string.Empty;
                        PasswordBox.Value = string.Empty;
                        this.Disabled = false;
                    }

                    CheckDisableUserAndPasswordBox( bAutoLoginSelected, txtUserNameVal );

                    // The dropdown is locked while the change-password button or the
                    // current-password box is visible, so the repository cannot change mid-flow.
                    if (ChangePasswordBtn.Visible || this.CurrentPasswordTextBox.Visible)
                    {
                        RepositoryDropDownList.Enabled = false;
                    }
                    else
                    {
                        RepositoryDropDownList.Enabled = true;
                    }
                    // The saved index is applied only if it still fits the rebuilt list.
                    if (lastSelectedIndex < RepositoryDropDownList.Items.Count)
                    {
                        RepositoryDropDownList.SelectedIndex = lastSelectedIndex;
                    }
                }
            }
            else
            {
                // Without the dropdown, the repository is shown as a header span.
                // LOG_IN_TO_FORMATTER is used as a String.Format pattern around the display name
                // when it is not empty.
                RepositoryDropDownList.Visible = false;

                DisplayNameSpan.Visible = true;
                Repository2Text.Visible = false;                
                DisplayNameSpan.Attributes["class"] = "LoginHeader";
                string logInFormat = m_strings.GetString("LOG_IN_TO_FORMATTER");
                if (string.IsNullOrEmpty(logInFormat))
                {
                    DisplayNameSpan.InnerText = DisplayNameText.Text;
                }
                else
                {
                    DisplayNameSpan.InnerText = String.Format(logInFormat, DisplayNameText.Text);
                }

                int dbid = GetDBID();
                // A non-negative id selects the entry with that DBID. A negative id selects the
                // directory's default entry.
                LoginEntry loginEntry = dbid >= 0 ? vd.GetLoginEntryByDBID(GetDBID()) : vd.GetDefaultLoginEntry();
                if (loginEntry != null && loginEntry.AutoLogin)
                {
                    if ( loginEntry.UseWindowsAuthentication && !loginEntry.UseAnonymousAuthentication())
                    {
                        UserBox.Value = Page.Request.ServerVariables["AUTH_USER"];
                    }
                    else
                    {
                        UserBox.Value = loginEntry.Username;
                    }
                    PasswordBox.Value = DUMMY_PASSWORD;   // dummy value for the password box
                    this.Disabled = true;
                }
                else
                {
                    UserBox.Value = string.Empty;
                    PasswordBox.Value = string.Empty;
                    this.Disabled = false;
                }

                CheckDisableUserAndPasswordBox(loginEntry != null && loginEntry.AutoLogin, txtUserNameVal);
    
                      
            }

            // OR-ing keeps any disabling already applied by CheckDisableUserAndPasswordBox and
            // adds the control-wide Disabled flag. Neither step re-enables a box.
            UserBox.Disabled |= this.Disabled;
            PasswordBox.Disabled |= this.Disabled;
        }

        private void CheckDisableUserAndPasswordBox(bool bAutoLoginSelected, string userNameVal)
        {
            // Both boxes are disabled for auto-login or while the change-password UI is showing.
            // Otherwise they are enabled, which overrides earlier settings.
            UserBox.Disabled = ( bAutoLoginSelected || ChangePasswordBtn.Visible || this.CurrentPasswordTextBox.Visible );
            PasswordBox.Disabled = ( bAutoLoginSelected || ChangePasswordBtn.Visible || this.CurrentPasswordTextBox.Visible );

            //for cases: invalid password, LogInFailedException. keep all text boxes disabled
            if (ChangePasswordBtn.Visible || this.CurrentPasswordTextBox.Visible)
            {
                // Puts back the name the user had before OnPreRender cleared or replaced the box's
                // value.
                UserBox.Value = userNameVal;
            }

        }
        /// <summary>
        /// Assign database css classes here to support localization
        /// </summary>
        private void SetDatabaseElementVisibilities()
        {
            // Reapplies localized CSS classes at prerender, replacing the classes set when the
            // controls were created.
            m_strings.LoadStrings();
            DBBoxField.Attributes["class"] = "LoginFieldset";
            DBBox.Attributes["class"] = "LoginInputBox" + m_strings.GetString("STR_DIR_ATTRIBUTE");
            DisplayNameSpan.Attributes["class"] = "LoginInputBox" + m_strings.GetString("STR_DIR_ATTRIBUTE");

        }
        /// <summary>
        ///		Controls the visibility of the repository dropdown list
        /// </summary>
        public bool ShowRepositoryDropdown
        {
            get
            {
                // Reads the same flag as ShowFriendlyNameDropDown.
                EnsureChildControls();

                return this.ShowFriendlyNameDropDown;
            }
            set
            {
                // Only false is applied. Assigning true leaves the current setting unchanged.
                EnsureChildControls();
                if (value == false)
                {
                    this.ShowFriendlyNameDropDown = value;
                }
            }
        }


        /// <summary>
        ///		Controls the visibility of the repository box
        /// </summary>
        public bool ShowRepositoryBox
        {
            get
            {
                EnsureChildControls();

                // Control.Visible reports false when any parent is hidden, so this reflects the
                // DBBoxLine setting the setter changes.
                return DBBox.Visible;
            }
            set
            {
                EnsureChildControls();

                DBBoxLine.Visible = value;
            }
        }

        /// <summary>
        ///		Controls the visibility of the username box
        /// </summary>
        public bool ShowUsernameBox
        {
            get
            {
                EnsureChildControls();

                return UserBox.Visible;
            }
            set
            {
                EnsureChildControls();

                // Hides the whole user line, both label and box. The getter reads the box, which
                // inherits the line's visibility.
                UserLine.Visible = value;
            }
        }


        /// <summary>
        ///		Controls whether or not the user is conncted to the latest version of Doc Folder
        /// </summary>
        public bool ShowLatestVersionOnly
        {
            get
            {
                // A missing view-state entry reads as false.
                return (ViewState["ShowLatestVersionOnly"] != null) && (bool)ViewState["ShowLatestVersionOnly"];
            }
            set
            {
                ViewState["ShowLatestVersionOnly"] = value;
            }
        }


        public bool AllowChangePassword
        {
            get
            {
                EnsureChildControls();

                // Maps directly to the change-password button's visibility. Login and FlipState
                // also change that visibility.
                return ChangePasswordBtn.Visible;
            }
            set
            {
                EnsureChildControls();

                ChangePasswordBtn.Visible = value;
            }
        }


        /// <summary>
        ///		Controls the visibility of the password box
        /// </summary>
        public bool ShowPasswordBox
        {
            get
            {
                EnsureChildControls();

                return PasswordBox.Visible;
            }
            set
            {
                EnsureChildControls();

                // Hides the label and box together by toggling the enclosing line.
                PasswordLine.Visible = value;
            }
        }

        [
            Category("Behavior"),
            DefaultValue(false)
        ]
        public bool AutoLogin
        {
            get
            {
                // Backed by view state with false as the default. OnLoad and Login's error
                // handlers consult it.
                return (ViewState["AutoLogin"] != null) && (bool)ViewState["AutoLogin"];
            }
            set
            {
                ViewState["AutoLogin"] = value;
            }
        }
                
        [
            Category("Behavior"),
            DefaultValue(false)
        ]
        public bool PreventReconnect
        {
            get
            {
                // When true in cloud mode, OnLoad does not log in automatically.
                return (ViewState["PreventReconnect"] != null) && (bool)ViewState["PreventReconnect"];
            }
            set
            {
                ViewState["PreventReconnect"] = value;
            }
        }

        public bool ServerBoxDisabled 
        {
            // The getter always returns true and the setter ignores its value. Both only force
            // child control creation.
            get
            {
                EnsureChildControls();
                return true;
            }
            set
            {
                EnsureChildControls();
            }
        }
        

        /// <summary>
        /// Backing field for ShowFriendlyNameDropDown. The constructor sets it to true.
        /// </summary>
        [
            Category("Behavior"),
            DefaultValue(false)
        ]
        private bool m_showFriendlyNameDropDown;

        /// <summary>
        /// Choose whether to show the repository dropdown list.
        /// </summary>
        public bool ShowFriendlyNameDropDown
        {
            get
            {
                return m_showFriendlyNameDropDown;
            }
            set
            {
                m_showFriendlyNameDropDown = value;

            }
        }

        public bool RepositoryBoxDisabled
        {
            // The getter always returns true and the setter ignores its value. Both only force
            // child control creation.
            get
            {
                EnsureChildControls();
                return true;
            }
            set
            {
                EnsureChildControls();
            }
        }


        /// <summary>
        /// 		Set the nice error message that we would like to display on the webpage
        ///		</summary>
        ///		<param name="errText">The error message as it should be displayed</param>
        public void SetErrorText(string errText)
        {
            // Changes only the text. Callers set ErrorText.Visible separately.
            ErrorText.InnerText = errText;
        }


        /// <summary>
        ///		Show change password setting
        /// </summary>
        public void ChangePasswordOption(bool bChangePassword)
        {
            // Entering change-password mode locks the user box and clears the error banner.
            // Leaving it re-enables the user box.
            if (bChangePassword)
            {
                UserBox.Disabled = true;

                ErrorText.Visible = false;
                ErrorText.InnerText = "";
            }
            else
            {
                UserBox.Disabled = false;
            }
        }

        private int GetSelectedDBID()
        {
            var config = WLConfigHelper.GetConfiguration( WLConnectionManager.GetAccountId());
            config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out WLVirtualDirectory vd);            
                        
            // Splits the selected item's value built in OnPreRender. The id is used only if there
            // are exactly five parts and the directory has a login entry with that DBID; otherwise
            // the result is -1.
            string[] strSeparators = new string[] { "###" };

            string[] strConnectionStringParts = this.RepositoryDropDownList.SelectedValue.Split( strSeparators, StringSplitOptions.None );
            int selectedIndex = this.RepositoryDropDownList.SelectedIndex;
            if (selectedIndex != -1 && strConnectionStringParts.Length == 5)
            {
                int dbid = -1;
                // A non-numeric part leaves dbid at 0 after TryParse, and 0 is then checked
                // against the directory like any other id.
                int.TryParse(strConnectionStringParts[4], out dbid);

                if ( vd.GetLoginEntryByDBID(dbid) != null )
                    return dbid;
            }

            return -1;
        }

        /// <summary>
        /// Returns the first id found in this order: the override, the dropdown selection, the dbid
        /// query parameter, Session["dbid"], then a dbid inside the unescaped dest parameter. The
        /// result is -1 when all fail.
        /// </summary>
        public int GetDBID()
        {
            int dbid = -1;

            // Check the overridden value
            bool complete = false;
            // An override of -1 does not count as found, so the lookup continues to the next
            // source.
            if (!complete && m_overrideDBID == true)
            {
                dbid = m_DBID;
                complete |= dbid != -1;
            }


            // Check the selected dbid
            if (!complete && ShowFriendlyNameDropDown)
            {
                dbid = GetSelectedDBID();
                complete |= (dbid != -1);
            }

            // Check the query string parameter 
            if (!complete && !String.IsNullOrEmpty(Page.Request.QueryString["dbid"]))
            {
                // A non-numeric value makes TryParse store 0, which counts as found. For example,
                // dbid=abc yields 0.
                int.TryParse(Page.Request.QueryString["dbid"], out dbid);
                complete |= (dbid != -1);
            }

            // Check the session value
            if (!complete && (Page.Session["dbid"]) != null)
            {
                int.TryParse(Page.Session["dbid"].ToString(), out dbid);
                complete |= (dbid != -1);
            }

            // Check in page dest
            if (!complete && !String.IsNullOrEmpty(Page.Request.QueryString["dest"]))
            {
                string destination = Uri.UnescapeDataString(Page.Request.QueryString["dest"]);
                int start = destination.IndexOf("?");
                // The text after '?' is parsed when present; otherwise the whole destination is
                // parsed. This last step does not need to mark completion.
                NameValueCollection nvc = HttpUtility.ParseQueryString(start >= 0 ? destination.Substring(start) : destination);
                if (nvc["dbid"] != null)
                {
                    int.TryParse(nvc["dbid"].ToString(), out dbid);
                }
            }

            return dbid;
        }

        /// <summary>
        /// Runs the password change outside the normal Connect path: it logs in with the current
        /// password, changes it, saves, closes, logs in with the new password, and then raises
        /// LoggedIn with the session's existing connection.
        /// </summary>
        private void OKNewPasswordBtn_ServerClick(Object sender, EventArgs evArgs)
        {
            
            // The user box was disabled and so was not posted. The name saved in view state by
            // Login or ChangePasswordBtn_ServerClick is put back before UserName is read.
            UserBox.Value = (string)ViewState["UserName"];
            int minlength = 0;
            int mincomplexity = 0;
            Session sess = null;
            RepositoryRegistration reg = null;
            Server server = null;        
            string vdir = WLConnectionManager.VDirNameFromRequest( Page.Request );
            int iDBID = GetDBID();

            // The directory's default id is tried only when the dropdown is off and no id was
            // resolved.
            if (iDBID == -1 && !ShowFriendlyNameDropDown)
            {
                var config = WLConfigHelper.GetConfiguration( WLConnectionManager.GetAccountId());
                config.TryGetWLVirtualDirectory(vdir, out WLVirtualDirectory vd);
                if (vd != null && vd.EnableDefaultDBID)
                {
                    iDBID = vd.DefaultDBID;
                }
            }

            string strServer = WLConnectionManager.ServerNameFromDbid(vdir, iDBID.ToString());
            DatabaseName = WLConnectionManager.RepoNameFromDbid(vdir, iDBID.ToString());

            // login with old password, change new password and login
            try
            {
                reg = new RepositoryRegistration(strServer, DatabaseName);
                server = reg.GetServer();
                sess = new Session();
                RegistrySettings settings = new RegistrySettings();
                // TLS is used when the control asks for SSL or when the registry settings require
                // a secure connection to that server.
                if (UseSSL || settings.UseSecureConnection(server.Name))
                {
                    sess.IsSecure = true;
                    reg.UseTls = true;
                }
                settings.Dispose();
                Assembly thisAssem = Assembly.GetExecutingAssembly();
                FileVersionInfo fvi = FileVersionInfo.GetVersionInfo(thisAssem.Location);
                // The session is tagged with this assembly's file version in its application name.
                sess.ApplicationName = "WebLink (" + fvi.FileVersion + ")";
                sess.CanShareLicense = false;

                // The connection is tested and the login made with the current password before the
                // change is requested.
                WLConnectionManager.TestConnection(reg, UserName, CurrentPasswordTextBox.Value, sess.IsSecure);
                sess.LogIn(UserName, CurrentPasswordTextBox.Value, reg);
                sess.ChangePassword(CurrentPasswordTextBox.Value, EnterNewPasswordTextBox.Value);
                sess.Save();
                sess.Close();

                sess.LogIn(UserName, EnterNewPasswordTextBox.Value, reg);

                WLConnectionManager connMgr = WLConnectionManager.GetConnectionManager(Page.Session);
                WLConnection conn = connMgr.GetConnectionByVdirAndRepoName(vdir, DatabaseName, false);

                OnLoggedIn(new LoggedInEventArgs(conn));
                return;
            }                      
            catch (ObnevioRepositoryException lre)
            {
                // Each known error code maps to a localized message in PasswordError. Unknown
                // codes show the exception text. HideLogin keeps the user on the panel.
                PasswordError.Visible = true;
                if (lre.ErrorCode == 9157) //PasswordMustBeChangedException
                {
                    PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_CONTAINUSERNAME");
                }
                else if(lre.ErrorCode == 9158) //PasswordTooShortException
                {
                    if(minlength > 0)
                    {
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSHORT").Replace("#",minlength.ToString());
                    }
                    else
                    {
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSHORT2");
                    }
                }
                else if(lre.ErrorCode == 9027) //PasswordTooSimpleException
                {
                    if(mincomplexity > 0)
                    {
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSIMPLE").Replace("#",mincomplexity.ToString());
                    }
                    else
                    {
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSIMPLE2");
                    }
                }
                else if(lre.ErrorCode == 9113)//PasswordRecentlyUsedException
                {
                    PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_USEDBEFORE");
                }
                else if(lre.ErrorCode == 9074)//PasswordChangeForbiddenException
                {
                    PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_CHANGE_FORBIDDEN");
                }
                else if(lre.ErrorCode == 9010)//IncorrectPasswordException
                {
                    PasswordError.InnerText = m_strings.GetString("STR_BAD_LOGIN");
                }
                else if(lre.ErrorCode == 9231)//UserLockedOutException
                {
                    PasswordError.InnerText = m_strings.GetString("STR_BAD_LOGIN");
                }
                else
                {
                    PasswordError.InnerText = lre.Message;
                }
                
                HideLogin = true;
                Logger.WriteLogEntry(lre, WLLogLevel.Verbose);
                return;
            }           
            finally
            {                
                // Runs on both the success return and the error return. It ends the temporary
                // server session and ignores any failure doing so.
                try
                {
                    if(server != null && sess != null)
                    {
                        server.TerminateSession(sess.Id);
                    }        
                }
                catch (Exception)
                {
                }
            }
        }
        private void CancelNewPasswordBtn_ServerClick(Object sender, EventArgs evArgs)
        {
            
            // Restores the saved user name before the panel is hidden and the boxes re-enabled.
            UserBox.Value = (string)ViewState["UserName"];
            FlipState(false);

        }
        private void ChangePasswordBtn_ServerClick(Object sender, EventArgs evArgs)
        {
            
            // Undoes what Login's expired-password branch hid, then disables the boxes through the
            // raw attribute and saves the name for the OK and Cancel handlers.
            ErrorText.InnerText = "";
            ErrorText.Visible = false;
            DBBoxField.Visible = true;
            ServerLine.Visible = true;
            UserLine.Visible = true;
            PasswordLine.Visible = true;
            UserBox.Attributes.Add("disabled", "true");
            PasswordBox.Attributes.Add("disabled", "true");
            ViewState["UserName"] = UserBox.Value;
            FlipState(true);
        }

        private void ChangeUserBtn_ServerClick(Object sender, EventArgs evArgs)
        {
            // Transfers to the same page without preserving the form, so the next render starts
            // from an empty login.
            HttpContext.Current.Server.Transfer(HttpContext.Current.Request.Url.AbsolutePath, false);
        }

        /// <summary>
        /// True shows the change-password panel and hides the two action buttons. False hides the
        /// panel and removes the disabled attribute from both boxes; it does not bring the buttons
        /// back.
        /// </summary>
        private void FlipState(bool bShow)
        {
           
            if (!bShow)
            {
               
                InputPasswordDiv.Visible = false;
                UserBox.Attributes.Remove("disabled");
                PasswordBox.Attributes.Remove("disabled");
                return;
            }

            
            ChangePasswordBtn.Visible = false;
            ChangeUserBtn.Visible = false;
            InputPasswordDiv.Visible = true;
            UserBox.Attributes.Add("disabled", "true");
            PasswordBox.Attributes.Add("disabled", "true");
        }

		#endregion


		#region Login events

		/// <summary>
		/// 
		///		Event handler type for 'connected' and 'disconnected' events
		///	
		///		<param name="sender">Originating object</param>
		///		<param name="args">Event arguments</param>
		/// </summary>
        public delegate void LoggedInEventHandler(object sender, LoggedInEventArgs args);

		/// <summary>
		/// 
		///		The public 'connected' event - raised when a connection event succeeds
		/// </summary>
        public event LoggedInEventHandler LoggedIn;

		/// <summary>
		/// 
		///		Raises the 'Connected' event
		///	
		///		<param name="args">Arguments for the event</param>
		/// </summary>
        private void OnLoggedIn(LoggedInEventArgs args)
		{
			// Raised only when there are subscribers. The arguments carry the WLConnection the
			// login produced.
			if (LoggedIn != null)
				LoggedIn(this, args);
		}

		#endregion

    }

}
