/*
 * Builds a repository login form as an ASP.NET composite control and signs the user in through a
 * connection manager taken from the ASP.NET session. CreateChildControls builds the inputs, their
 * fixed IDs and a client script. OnLoad fills in the localized text, then either logs in at once
 * when AutoLogin is set or fills the repository drop-down. OnPreRender decides whether both
 * repository choosers and their radio buttons are shown. Login checks the fields, connects, and
 * raises LoggedIn with the new connection, or shows the error and, for an expired password, the
 * change-password button. The change-password panel is toggled by FlipState and keeps the user
 * name in view state across its postbacks.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Reflection;
using System.Diagnostics;
using System.Web;
using System.Web.Configuration;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using TimeZoneConverter;
using WebLinkCommon;
using DataBasePair = WebLinkControls.DatabasePair;
using DataBasePairCollection = WebLinkControls.DatabasePairCollection;
using LfServer = Obnevio.RepositoryAccess.Server;
using LfSession = Obnevio.RepositoryAccess.Session;
using Obnevio.RepositoryAccess;
using Config = WLConfigUtility.WLConfigHelper;
using Logger = WLConfigUtility.Logger;
using WLConfigUtility;

namespace WebLinkControls
{	
		
	/// <summary>
	/// ParseChildren(true, "Databases") makes inner markup of the tag fill the Databases collection
	/// instead of being added as child controls.
	/// </summary>
	[
	ToolboxData("<{0}:LoginInterface runat=server></{0}:LoginInterface>"), 
	Designer(typeof(WebLinkControls.LoginDesigner))
	]
	[ParseChildren(true, "Databases")]
	[PersistChildren(false)]
	public sealed class LoginInterface : WebControl, INamingContainer 
	{	
		/// <summary>
		/// These child controls exist only after CreateChildControls runs, so the public properties
		/// call EnsureChildControls before touching them.
		/// </summary>
		LiteralControl ServerText;
		LiteralControl UserText;
		LiteralControl PasswordText;
		LiteralControl Repository1Text;
		LiteralControl Repository2Text;
		LiteralControl SslText;
		HtmlGenericControl ErrorText;
		RadioButton DBSelectRadio;
		RadioButton DBTextRadio;
		HtmlSelect DBSelect;
		HtmlInputText DBBox;
		HtmlInputText ServerBox;
		HtmlInputText UserBox;
		HtmlInputText PasswordBox;
		HtmlButton ChangePasswordBtn;
		HtmlGenericControl CurrentPassword;
		HtmlGenericControl ChangeCurrentPassword;
		HtmlInputText CurrentPasswordTextBox;
		
		HtmlGenericControl EnterNewPassword;
		HtmlInputText EnterNewPasswordTextBox;
		HtmlGenericControl ConfirmPassword;
		HtmlInputText ConfirmPasswordTextBox;
		HtmlGenericControl InputPasswordDiv;
		HtmlButton CancelNewPasswordBtn;
		HtmlButton OKNewPasswordBtn;
		HtmlGenericControl PasswordError;
		
		LiteralControl ErrorBreak;
		LiteralControl DBSelectBreak;
		LiteralControl DBRadioBreak1;
		LiteralControl DBRadioBreak2;
		LiteralControl ServerBoxBreak;
		HtmlGenericControl DBSelectLine;
		HtmlGenericControl DBBoxLine;
		HtmlGenericControl ServerLine;
		HtmlGenericControl UserLine;
		HtmlGenericControl PasswordLine;
		HtmlGenericControl SslLine;
		LiteralControl DBElementEnableScript;
		HtmlGenericControl DBSelectField;
		HtmlGenericControl DBBoxField;

		Internationalizer m_strings;
		/// <summary>
		/// Filled from page markup; when it is non-empty, PopulateDropDown lists these pairs
		/// instead of asking the repository server for its registrations.
		/// </summary>
		DataBasePairCollection m_DBList;
		/// <summary>
		/// Read once when the type is first used, from the sessionState section of the web
		/// configuration.
		/// </summary>
		public static readonly string AspNetSessionCookieName = ((SessionStateSection)ConfigurationManager.GetSection("system.web/sessionState")).CookieName;	// Name of the ASP.NET session state cookie

		public LoginInterface()
		{
			m_strings = new Internationalizer();
			m_DBList = new DataBasePairCollection();
		}

		/// <summary>
		/// Returns the log level of the current virtual directory, or ERROR when it cannot be read.
		/// </summary>
		public static WLConfigUtility.WLLogLevel GetLogLevel()
		{
			//read vdir's webconfig
			try
			{
				WLConfigUtility.WLVirtualDirectory virDir;
				// The out value stays unassigned by this code if the lookup fails; any exception
				// from reading it falls to the empty catch and the ERROR default.
				WLConfigHelper.GetLocalConfiguration().TryGetWLVirtualDirectory(Config.GetVirtualDirectoryName(),out virDir);

				// Only a value that names a WLLogLevel member is returned; an out-of-range number
				// falls through to ERROR.
				if (Enum.IsDefined(typeof(WLConfigUtility.WLLogLevel),virDir.LogLevel))
				{
					return (WLLogLevel)virDir.LogLevel;
				}

			}
			catch (System.Exception)
			{
			}

			return WLLogLevel.ERROR;
		}

		#region Public interface

        /// <summary>
        /// In list mode the repository is the visible text of the selected option; in typed mode,
        /// or when the list is empty, it is the text box value.
        /// </summary>
        public string DatabaseName {
            get {
                EnsureChildControls();

                if (DBSelectRadio.Checked && DBSelect.Items.Count > 0)
                    return DBSelect.Items[DBSelect.SelectedIndex].Text;
                else
                    return DBBox.Value;
            }
            // Setting a name switches the form to typed mode, so the getter afterwards returns
            // DBBox.Value rather than the list selection.
            set {
                EnsureChildControls();

                DBSelect.Value = value;
                DBBox.Value = value;                
                DBTextRadio.Checked = true;
                DBSelectRadio.Checked = false;
            }
        }

		/// <summary>
		/// Stored in view state so it survives postbacks; unset reads as false.
		/// </summary>
		public bool UseSSL{
			get
			{
				object ssl =  this.ViewState["UseSSL"];
				return ssl != null ? (bool)ssl : false;
			}
			set
			{
				this.ViewState["UseSSL"] = value;
			}
		}

        /// <summary>
        /// List mode returns the text after the first "-" of the option value, e.g. "2-srv-a" gives
        /// "srv-a", so hyphens inside a server name are kept; typed mode returns ServerBox.Value.
        /// </summary>
        public string ServerName {
            get {
                EnsureChildControls();

                if (DBSelectRadio.Checked && DBSelect.Items.Count > 0)
                    return DBSelect.Value.Substring(DBSelect.Value.IndexOf("-")+1);
                else
                    return ServerBox.Value;
            }
            // Like the DatabaseName setter, this forces typed mode so the typed server is the one
            // used.
            set {
                EnsureChildControls();

                ServerBox.Value = value;                
                DBTextRadio.Checked = true;
                DBSelectRadio.Checked = false;
            }
        }

        public string UserName {
            get {
                EnsureChildControls();

                return UserBox.Value;
            }
            set {
                EnsureChildControls();

                UserBox.Value = value;
            }
        }

        public string Password {
            get {
                EnsureChildControls();

                return PasswordBox.Value;
            }
            set {
                EnsureChildControls();

                PasswordBox.Value = value;
            }
        }
        #endregion

        /// <summary>
        /// Strings must be loaded and child controls built before DisplayStrings writes into them.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
			m_strings.LoadStrings();
			EnsureChildControls();
            DisplayStrings();

			// With AutoLogin the drop-down is filled only if the login fails, inside Login's
			// catch.
			if(AutoLogin)
				Login();
			else
				PopulateDropDown();
        }

		/// <summary>
		/// Adds one option per repository, on the first request only and only when the list is
		/// shown.
		/// </summary>
		private void PopulateDropDown()
		{
			if(!Page.IsPostBack && DBSelect.Visible)
			{
				// With no pairs from markup, the list comes from the server's repository
				// registrations.
				if(m_DBList.Count == 0)
				{
					Obnevio.RepositoryAccess.RepositoryRegistrationCollection repoRegistrations = Server.GetAllRepositories();
					foreach(Obnevio.RepositoryAccess.RepositoryRegistration repoReg in repoRegistrations)
					{
						// The option value is the item's position, a "-", then the registration's
						// server name. The ServerName getter then takes the text after the first
						// "-" of this value.
						DBSelect.Items.Add(new ListItem(repoReg.Name, DBSelect.Items.Count.ToString() + "-" + repoReg.ServerName));
					}
				}
				else
				{
					// The same "position-server" value format is used here, so ServerName and the
					// client script read both kinds of entries alike; e.g. the first pair gives
					// "0-" followed by its server name.
					foreach(DataBasePair pair in m_DBList)
					{
						DBSelect.Items.Add(new ListItem(pair.RepositoryName, DBSelect.Items.Count.ToString() + "-" + pair.ServerName));
					}
				}
			} 
		}

        /// <summary>
        /// Called on every load, so labels follow the strings loaded for the current request.
        /// </summary>
        void DisplayStrings() {
			Repository1Text.Text = m_strings.GetString("STR_REPOSITORY"); 
			Repository2Text.Text = m_strings.GetString("STR_REPOSITORY");
			ServerText.Text = m_strings.GetString("STR_SERVER");
			UserText.Text = m_strings.GetString("STR_USERNAME");
			PasswordText.Text = m_strings.GetString("STR_PASSWORD");
			SslText.Text = m_strings.GetString("STR_USE_TLS");
			DBSelectRadio.Text = m_strings.GetString("STR_CHOOSE_REPOSITORY_LIST");
			DBTextRadio.Text = m_strings.GetString("STR_TYPE_REPOSITORY_NAME");
			ChangePasswordBtn.InnerText = m_strings.GetString("STR_CHANGE_PASSWORD");
			ChangeCurrentPassword.InnerText = m_strings.GetString("STR_CHANGE_CURRENT_PASSWORD");
			CurrentPassword.InnerText = m_strings.GetString("STR_CURRENT_PASSWORD");
			EnterNewPassword.InnerText = m_strings.GetString("STR_ENTER_NEW_PASSWORD");
			ConfirmPassword.InnerText = m_strings.GetString("STR_CONFIRM_PASSWORD");
			OKNewPasswordBtn.InnerText = m_strings.GetString("STR_OK");
			CancelNewPasswordBtn.InnerText = m_strings.GetString("STR_CANCEL");
		}

        /// <summary>
        /// Builds the whole child tree once per request; the fixed IDs set here keep client IDs
        /// stable so posted values map back to the same controls.
        /// </summary>
        protected override void CreateChildControls () {
			m_strings.LoadStrings();
            //
            // Create the text controls
            //
            Repository1Text = new LiteralControl();
            Repository2Text = new LiteralControl();
            ServerText = new LiteralControl();
            UserText = new LiteralControl();
            PasswordText = new LiteralControl();
			SslText = new LiteralControl();

            //
            // Create the error control and make it invisible to start
            //
            ErrorText = new HtmlGenericControl("div");
            // Shown only when Login catches an error.
            ErrorText.Visible = false;
            ErrorText.Attributes["class"] = "LoginError alert alert-danger";
            
			//
			// Create the radio buttons
			//
			DBSelectRadio = new RadioButton();
			DBTextRadio = new RadioButton();

            //
            // Create the select and text inputs
            //
            DBSelect = new HtmlSelect();
            DBBox = new HtmlInputText();
            ServerBox = new HtmlInputText();
            UserBox = new HtmlInputText();
            // The "password" type masks the input in the browser.
            PasswordBox = new HtmlInputText("password");
            
            //
            // Create the break controls
            //
            ErrorBreak = new LiteralControl("<br>");
            DBSelectBreak = new LiteralControl("<br>");
            DBRadioBreak1 = new LiteralControl("<br>");
            DBRadioBreak2 = new LiteralControl("<br>");
            ServerBoxBreak = new LiteralControl("<br>");
            
            //
            // Create the line controls
            //
            DBSelectLine = new HtmlGenericControl("div");
            DBBoxLine = new HtmlGenericControl("div");
            ServerLine = new HtmlGenericControl("div");
            UserLine = new HtmlGenericControl("div");
            PasswordLine = new HtmlGenericControl("div");
			SslLine = new HtmlGenericControl("div");

			//
			// Create change password button, invisible
			//			
			ChangePasswordBtn = new HtmlButton();
			// Stays hidden until Login sees the expired-password message or AllowChangePassword is
			// set.
			ChangePasswordBtn.Visible = false;

			//
			// Create html controls for inputting new password UI
			//
			ChangeCurrentPassword = new HtmlGenericControl();
			CurrentPassword = new HtmlGenericControl();
			CurrentPasswordTextBox = new HtmlInputText("password");
			EnterNewPassword = new HtmlGenericControl();
			EnterNewPasswordTextBox = new HtmlInputText("password");
			ConfirmPassword = new HtmlGenericControl();
			ConfirmPasswordTextBox = new HtmlInputText("password");
			InputPasswordDiv = new HtmlGenericControl();
			CancelNewPasswordBtn = new HtmlButton();
			OKNewPasswordBtn = new HtmlButton();
			PasswordError = new HtmlGenericControl();
			// Receives both server-side change-password errors and the client-side mismatch
			// message set in OnPreRender.
			PasswordError.Attributes["class"] = "LoginError alert alert-danger";

            DBSelectField = new HtmlGenericControl("fieldset");
            DBSelectField.Attributes["class"] = "LoginSelectFieldset";
            DBBoxField = new HtmlGenericControl("fieldset");
            DBBoxField.Attributes["class"] = "LoginTextFieldset";
            
			//
			// Turn on one of the radio buttons
			//
			DBSelectRadio.GroupName = "DatabaseSelectType";
			DBTextRadio.GroupName = "DatabaseSelectType";
			DBSelectRadio.ID = "DBSelectRadio";
			DBTextRadio.ID = "DBTextRadio";
    
            DBSelect.ID = "DBSelect";
            DBBox.ID = "DBBox";
            ServerBox.ID = "ServerBox";
            UserBox.ID = "UserBox";
            PasswordBox.ID = "PasswordBox";
			EnterNewPasswordTextBox.ID = "EnterNewPasswordTextBox";
			ConfirmPasswordTextBox.ID = "ConfirmPasswordTextBox";
			PasswordError.ID = "PasswordError";
			InputPasswordDiv.ID = "InputPasswordDiv";
			ChangePasswordBtn.ID = "ChangePasswordBtn";
			OKNewPasswordBtn.ID = "OKNewPasswordBtn";
			CancelNewPasswordBtn.ID = "CancelNewPasswordBtn";

			ChangePasswordBtn.ServerClick += ChangePasswordBtn_ServerClick;
			OKNewPasswordBtn.ServerClick += OKNewPasswordBtn_ServerClick;
			CancelNewPasswordBtn.ServerClick += CancelNewPasswordBtn_ServerClick;

            // List mode is the default, so DatabaseName and ServerName read the drop-down unless a
            // setter or the user picks typed mode.
            DBSelectRadio.Checked = true;
            
            DBSelect.Attributes["class"] = "LoginFieldsetInputBox";        
            DBBox.Attributes["class"] = "LoginFieldsetInputBox";
            ServerBox.Attributes["class"] = "LoginFieldsetInputBox";
            // The class name gets a suffix taken from the string table, so the look can vary with
            // the loaded strings.
            UserBox.Attributes["class"] = @"LoginInputBox" +
				m_strings.GetString("STR_DIR_ATTRIBUTE");
            PasswordBox.Attributes["class"] = @"LoginInputBox" +
				m_strings.GetString("STR_DIR_ATTRIBUTE");

            DBSelectLine.Attributes["class"] = "LoginInputLine";
            DBBoxLine.Attributes["class"] = "LoginInputLine";
            ServerLine.Attributes["class"] = "LoginInputLine";
            UserLine.Attributes["class"] = "LoginInputLine";
            PasswordLine.Attributes["class"] = "LoginInputLine";
			SslLine.Attributes["class"] = "LoginInputBox";

            //
            // Add controls to the object tree:
            //

			Controls.Add(DBSelectRadio);
			Controls.Add(DBRadioBreak1);
			Controls.Add(DBSelectField);
			DBSelectField.Controls.Add(DBSelectLine);
			DBSelectLine.Controls.Add(DBSelect);
			DBSelectLine.Controls.Add(Repository1Text);
			Controls.Add(DBSelectBreak);
			Controls.Add(DBTextRadio);
			Controls.Add(DBRadioBreak2);
			Controls.Add(DBBoxField);
			DBBoxField.Controls.Add(DBBoxLine);
			DBBoxLine.Controls.Add(DBBox);
			DBBoxLine.Controls.Add(Repository2Text);
			DBBoxField.Controls.Add(ServerLine);
			ServerLine.Controls.Add(ServerBox);
			ServerLine.Controls.Add(ServerText);
			Controls.Add(ErrorText);
            Controls.Add(UserLine);
            UserLine.Controls.Add(UserBox);
			UserLine.Controls.Add(UserText);
            Controls.Add(PasswordLine);
            PasswordLine.Controls.Add(PasswordBox);
			PasswordLine.Controls.Add(PasswordText);
			Controls.Add(SslLine);
			SslLine.Controls.Add(SslText);
			Controls.Add(ChangePasswordBtn);

			// Hidden until ChangePasswordBtn_ServerClick calls FlipState(true).
			InputPasswordDiv.Visible = false;
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(new LiteralControl("<hr>"));
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(ChangeCurrentPassword);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(CurrentPassword);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(CurrentPasswordTextBox);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(EnterNewPassword);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(EnterNewPasswordTextBox);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(ConfirmPassword);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(ConfirmPasswordTextBox);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(OKNewPasswordBtn);
			InputPasswordDiv.Controls.Add(CancelNewPasswordBtn);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			InputPasswordDiv.Controls.Add(PasswordError);
			InputPasswordDiv.Controls.Add(new LiteralControl("<br>"));
			Controls.Add(InputPasswordDiv);

            // The script must be added after the inputs it looks up by client ID, because inline
            // script runs while the page is parsed. In list mode it disables the typed repository
            // and server boxes and copies the text after the first "-" of the selected option into
            // the server box, matching the ServerName getter; in typed mode it does the reverse.
            // Browsers do not post disabled inputs.
            DBElementEnableScript = new LiteralControl(
                @"<script language=""javascript"">
	document.getElementById(""" + DBSelect.ClientID + @""").onchange = function() {
		FillInServerName();
		};

	var FillInServerName = function() {
		var sel = document.getElementById(""" + DBSelect.ClientID + @""");
		if (sel.selectedIndex >= 0)
		{
			var serverName = sel.value;
			serverName = serverName.substr(serverName.indexOf(""-"") + 1);
			document.getElementById(""" + ServerBox.ClientID + @""").value = serverName;
		}
		};

	var radioSelect = function() {
		if (document.getElementById(""" + DBSelectRadio.ClientID + @""").checked)
		{
			document.getElementById(""" + DBSelect.ClientID + @""").disabled = false;
			document.getElementById(""" + DBBox.ClientID + @""").disabled = true;
			document.getElementById(""" + ServerBox.ClientID + @""").disabled = true;
			FillInServerName();
		}
		else
		{
			document.getElementById(""" + DBSelect.ClientID + @""").disabled = true;
			document.getElementById(""" + DBBox.ClientID + @""").disabled = false;
			document.getElementById(""" + ServerBox.ClientID + @""").disabled = false;
		}
	};

	document.getElementById(""" + DBSelectRadio.ClientID + @""").onclick = radioSelect;
	document.getElementById(""" + DBSelectRadio.ClientID + @""").onkeyup = radioSelect;
	document.getElementById(""" + DBTextRadio.ClientID + @""").onclick = radioSelect;
	document.getElementById(""" + DBTextRadio.ClientID + @""").onkeyup = radioSelect;

	radioSelect();

</script>
");

            Controls.Add(DBElementEnableScript);
        }

        #region Login
        /// <summary>
        /// Raises LoggedIn on success; failures are shown in ErrorText, and are rethrown only when
        /// the password has not expired and AutoLogin is off.
        /// </summary>
        public void Login()
        {
            try
            {
                // Saved before any check so the change-password handlers can restore the user name
                // after the user box has been disabled.
                ViewState["UserName"] = UserName;

                // Empty server or repository throws a localized message that the catch below shows
                // to the user.
                if (ServerName.Length == 0)
                    throw new Exception(m_strings.GetString("STR_SERVER_NOT_SPECIFIED"));

                if (DatabaseName.Length == 0)
                    throw new Exception(m_strings.GetString("STR_REPOSITORY_NOT_SPECIFIED"));

                WLConnectionManager connectionMgr = WLConnectionManager.GetConnectionManager(Context.Session);

                string vdirPath = WLConfigUtility.InstallDir.Path;

                connectionMgr.Connect(WLConnectionManager.VDirNameFromRequest(HttpContext.Current.Request),
                                      DatabaseName,
                                      ServerName,
                                      UserName,
                                      Password,
                                      vdirPath,
                                      Page,
                                      UseSSL,
									  String.Empty );

				// Looks up the connection just made for this virtual directory and repository so
				// it can be handed to LoggedIn subscribers.
				WLConnection wlConn = connectionMgr.GetConnectionByVdirAndRepoName(WLConnectionManager.VDirNameFromRequest(Page.Request),
					DatabaseName, false);
				OnLoggedIn(new LoggedInEventArgs(wlConn));
            }
            catch (Exception e)
            {
                ErrorText.Visible = true;
                ErrorText.InnerText = e.Message;

				// An expired password is recognised only by comparing the message with the
				// localized expired-password string.
				if (e.Message.Equals(m_strings.GetString("STR_PASSWORD_EXPIRED")))
				{
					ChangePasswordBtn.Visible = true;
				}
				else
				{
					ChangePasswordBtn.Visible = false;
					// During automatic login the error is logged and the drop-down is filled so
					// the user can retry by hand.
					if (AutoLogin)
					{
						PopulateDropDown();
						Logger.WriteLogEntry(e,WLLogLevel.FULL);
					}
					else
					{
						throw;
					}
				}
            }
        }
        #endregion

        #region Visual display properties
        /// <summary>
        /// Exposes the markup-filled list; it has no setter, so callers add to the existing
        /// collection.
        /// </summary>
        [PersistenceMode(PersistenceMode.InnerDefaultProperty)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public DataBasePairCollection Databases
		{
			get { return m_DBList; }
		}

        /// <summary>
        /// The getter reads DBSelect.Visible, which in ASP.NET is false whenever a parent is
        /// hidden, so it reflects the line container that the setter hides.
        /// </summary>
        public bool ShowRepositoryDropdown {
            get {
                EnsureChildControls();
                return DBSelect.Visible;
            }
            set {
                EnsureChildControls();
                DBSelectLine.Visible = value;
                DBSelectBreak.Visible = value;
            }
        }

        /// <summary>
        /// Same parent-visibility reading as ShowRepositoryDropdown, via DBBoxLine.
        /// </summary>
        public bool ShowRepositoryBox {
            get {
                EnsureChildControls();
                return DBBox.Visible;
            }
            set {
                EnsureChildControls();
                DBBoxLine.Visible = value;
            }
        }

        /// <summary>
        /// Runs after page events have set the Show properties, so the layout reflects their final
        /// values.
        /// </summary>
        protected override void OnPreRender(EventArgs e){
            base.OnPreRender(e);

            SetDatabaseElementVisibilities();
			
			string onClickEvent;
			// The client check cancels the click when the new and confirmation passwords differ,
			// putting the localized mismatch message into PasswordError so no postback reaches
			// OKNewPasswordBtn_ServerClick.
			onClickEvent = "if (document.getElementById('" +
				EnterNewPasswordTextBox.ClientID + "').value != document.getElementById('" +
				ConfirmPasswordTextBox.ClientID + "').value)";
			onClickEvent += "{document.getElementById('" +
				PasswordError.ClientID + "').innerText='" + m_strings.GetString("STR_PASSWORDS_NOMATCH") + "';return false;}";
			OKNewPasswordBtn.Attributes.Add("onclick", onClickEvent);
        }

        /// <summary>
        /// When both the list and the text box are visible, the radio buttons, their breaks and the
        /// enabling script are shown with fieldset styling; with only one chooser they are hidden
        /// and the remaining input gets plain login styling.
        /// </summary>
        private void SetDatabaseElementVisibilities(){

			m_strings.LoadStrings();
			bool stacked = this.DBBox.Visible && this.DBSelect.Visible;
			this.DBSelectRadio.Visible = stacked;
			this.DBTextRadio.Visible = stacked;
			this.DBElementEnableScript.Visible = stacked;
			this.DBRadioBreak1.Visible = stacked;
			this.DBRadioBreak2.Visible = stacked;
			if( stacked )
			{
				this.DBSelectField.Attributes["class"] = "LoginFieldset";
				this.DBBoxField.Attributes["class"] = "LoginFieldset";
				this.DBSelect.Attributes["class"] = "LoginFieldsetInputBox";
				this.DBBox.Attributes["class"] = "LoginFieldsetInputBox";
				this.ServerBox.Attributes["class"] = "LoginFieldsetInputBox";
			}
			else
			{
				this.DBSelectField.Attributes["class"] = "LoginFieldsetHidden";
				this.DBBoxField.Attributes["class"] = "LoginFieldsetHidden";
				this.DBSelect.Attributes["class"] = @"LoginInputBox" +
					m_strings.GetString("STR_DIR_ATTRIBUTE");
				this.DBBox.Attributes["class"] = @"LoginInputBox" +
					m_strings.GetString("STR_DIR_ATTRIBUTE");
				this.ServerBox.Attributes["class"] = @"LoginInputBox" +
					m_strings.GetString("STR_DIR_ATTRIBUTE");
			}
	    }
		
        
        /// <summary>
        /// The getter reads ServerBox.Visible, which follows the visibility of ServerLine.
        /// </summary>
        public bool ShowServerBox {
            get {
                EnsureChildControls();
                return ServerBox.Visible;
            }
            set {
                EnsureChildControls();
                ServerLine.Visible = value;
                ServerBoxBreak.Visible = value;
            }
        }

        public bool ShowUsernameBox {
            get {
                EnsureChildControls();
                return UserBox.Visible;
            }
            set {
                EnsureChildControls();
                UserLine.Visible = value;
            }
        }

		/// <summary>
		/// Stored in view state with a false default; this control itself does not read it.
		/// </summary>
		public bool ShowLatestVersionOnly
		{
			get
			{
				object showLatestVersionOnly = this.ViewState["ShowLatestVersionOnly"];
				return showLatestVersionOnly != null ? (bool)showLatestVersionOnly : false;
			}
			set
			{
				this.ViewState["ShowLatestVersionOnly"] = value;
			}
		}

		/// <summary>
		/// Directly shows or hides the change-password button.
		/// </summary>
		public bool AllowChangePassword
		{
			get
			{
				EnsureChildControls();
				return ChangePasswordBtn.Visible;
			}
			set
			{
				EnsureChildControls();
				ChangePasswordBtn.Visible = value;
			}
		}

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
				PasswordLine.Visible = value;
			}
		}

		/// <summary>
		/// Read in OnLoad to choose between logging in at once and filling the drop-down.
		/// </summary>
		[Category("Behavior"),
		 DefaultValue(false)]
        public bool AutoLogin
        {
            get
            {
                object autoLogin = ViewState["AutoLogin"];
                return autoLogin != null ? (bool)autoLogin : false;
            }
            set
            {
                ViewState["AutoLogin"] = value;
			}
		}
		[Category("Behavior"),
		 DefaultValue(false)]
		public bool UseWindowsAuthentication {
			get{
				object windowsCredentials = ViewState["WindowsCredentials"];
				return windowsCredentials != null ? (bool)windowsCredentials : false;
			}
			set{
				ViewState["WindowsCredentials"] = value;
			}
		}
        #endregion

		#region Check Box Entries Disabled

		/// <summary>
		/// Uses the control's Disabled property, so the box is rendered disabled by the server.
		/// </summary>
		public bool ServerBoxDisabled {
			get {
				EnsureChildControls();
				return ServerBox.Disabled;
			}
			set {
				EnsureChildControls();
				ServerBox.Disabled = value;
			}
		}

		public bool RepositoryBoxDisabled {
			get {
				EnsureChildControls();
				return DBBox.Disabled;
			}
			set {
				EnsureChildControls();
				DBBox.Disabled = value;
			}
		}
		#endregion

		#region Exposed PRivate Methods

		/// <summary>
		/// Sets the error text without changing whether ErrorText is visible.
		/// </summary>
		public void SetErrorText(string errText )
		{
			ErrorText.InnerText = errText;
		}

		/// <summary>
		/// Locks the user name box while changing the password and clears any login error.
		/// </summary>
		public void ChangePasswordOption(bool bChangePassword)
		{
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
		#endregion

		public delegate void LoggedInEventHandler(Object sender, LoggedInEventArgs args);

		public event LoggedInEventHandler LoggedIn;

		/// <summary>
		/// Raises LoggedIn only if there are subscribers.
		/// </summary>
		private void OnLoggedIn(LoggedInEventArgs args)
		{
			if (LoggedIn != null)
			{
				LoggedIn(this, args);
			}
		}

		/// <summary>
		/// Restores the user name first because the disabled user box is not posted by the browser.
		/// </summary>
		private void OKNewPasswordBtn_ServerClick(object sender, EventArgs e)
		{
			UserBox.Value = (string)ViewState["UserName"];
			int spaceReq = 0;
			int minLength = 0;
			LfSession session = null;
			RepositoryRegistration registration = null;
			LfServer server = null;

			bool isServerFullServiceAddress = ServerName.IndexOf("::") >= 0 ? true : false;
			try{
				// Opens a separate session only for the change: it logs in with the current
				// password, changes it, saves and ends the session.
				registration = new RepositoryRegistration( ServerName, DatabaseName);
				server = registration.GetServer();
				session = new LfSession();
				//switch to https if it's required plus setting UseTlS
				RegistrySettings registrySettings = new RegistrySettings();
				// TLS is used when the control asks for it or the registry settings require a
				// secure connection to this server.
				if ( UseSSL || registrySettings.UseSecureConnection( server.Name ) )
				{
					session.IsSecure = true;
					registration.UseTls = true;
				}
				registrySettings.Dispose();
				Assembly assem = Assembly.GetExecutingAssembly();
				FileVersionInfo fi = FileVersionInfo.GetVersionInfo(assem.Location);
				session.ApplicationName = "WebLink (" + fi.FileVersion + ")";
				session.CanShareLicense = false;
				session.LogIn(UserName, CurrentPasswordTextBox.Value, registration);
				session.ChangePassword(CurrentPasswordTextBox.Value, EnterNewPasswordTextBox.Value);
				session.Save();
				server.TerminateSession(session.Id);
				// Clearing both references stops the finally block from ending the same session a
				// second time.
				server = null;
				session = null;
				FlipState(false);
				// Puts the new password in the login box so a following Login uses it.
				PasswordBox.Value = EnterNewPasswordTextBox.Value;
			}
			catch(ObnevioRepositoryException ex)
			{
				// Known server error codes are mapped to localized messages; any other code shows
				// the exception text.
				if (ex.ErrorCode == (int)Error.PASSWORD_CONTAINS_USERNAME)
				{
					PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_CONTAINUSERNAME");
				}
				else if (ex.ErrorCode == (int)Error.PASSWORD_TOO_SHORT)
				{
					// The "#" in the localized string is replaced by the count when it is above
					// zero; otherwise a message without a number is used.
					if (minLength > 0)
					{
						PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSHORT").Replace("#",minLength.ToString());
					}
					else
					{
						PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSHORT2");
					}
				}
				else if (ex.ErrorCode == (int)Error.PASSWORD_TOO_SIMPLE)
				{
					if (spaceReq > 0)
					{
						PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSIMPLE").Replace("#",spaceReq.ToString());
					}
					else
					{
						PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSIMPLE2");
					}
				}
				else if (ex.ErrorCode == (int)Error.PASSWORD_PREVIOUSLY_USED)
				{
					PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_USEDBEFORE");
				}
				else if (ex.ErrorCode == (int)Error.USER_NOT_AUTHORIZED_TO_PERFORM_ACTION)
				{
					PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_CHANGE_FORBIDDEN");
				}
				else
				{
					PasswordError.InnerText = ex.Message;
				}
				// Logged in every case at MANDATORY level, after the message is chosen.
				Logger.WriteLogEntry(ex,WLLogLevel.MANDATORY);
			}

			finally
			{
				try
				{
					// Ends a session that was opened before a failure; errors from ending it are
					// ignored so they do not replace the original outcome.
					if (server != null && session != null)
					{
						server.TerminateSession(session.Id);
					}
				}
				//Swallow any exception from terminating the session
				catch(Exception)
				{}
			}

		}

		private void CancelNewPasswordBtn_ServerClick(object sender, EventArgs e)
		{
			// Restores the user name that disabling the box would otherwise lose, then closes the
			// panel.
			UserBox.Value = (string)ViewState["UserName"];
			FlipState(false);
		}

		/// <summary>
		/// Saves the current user name before FlipState(true) disables the box.
		/// </summary>
		private void ChangePasswordBtn_ServerClick(object sender, EventArgs e)
		{
			ErrorText.Visible = false;
			ErrorText.InnerText = "";
			ViewState["UserName"] = UserBox.Value;
			FlipState(true);
		}

		/// <summary>
		/// Shows or hides the change-password panel; showing hides the change button and disables
		/// the repository choosers that are visible along with the user and password boxes, and
		/// hiding removes those disabled attributes.
		/// </summary>
		private void FlipState(bool bShow){
			if(!bShow){
				InputPasswordDiv.Visible = false;
				DBSelectRadio.Attributes.Remove("disabled");
				DBTextRadio.Attributes.Remove("disabled");
				DBSelect.Attributes.Remove("disabled");
				UserBox.Attributes.Remove("disabled");
				PasswordBox.Attributes.Remove("disabled");
			}
			else{
				ChangePasswordBtn.Visible = false;
				InputPasswordDiv.Visible = true;
				// Only visible choosers are disabled; disabled HTML inputs are not posted, which
				// is why the user name is kept in view state.
				if(DBSelectRadio.Visible){
					DBSelectRadio.Attributes.Add("disabled","true");
				}
				if(DBTextRadio.Visible){
					DBTextRadio.Attributes.Add("disabled","true");
				}
				if(DBSelect.Visible){
					DBSelect.Attributes.Add("disabled","true");
				}
				UserBox.Attributes.Add("disabled","true");
				PasswordBox.Attributes.Add("disabled","true");
			}
		}
	}

	#region LoggedInEventArgs

	/// <summary>
	/// Carries the connection made by Login to LoggedIn subscribers.
	/// </summary>
	public class LoggedInEventArgs : EventArgs
	{
		private WLConnection _connection;

		public LoggedInEventArgs(WLConnection conn)
		{
			this._connection = conn;
		}

		public WLConnection GetConnection()
		{
			return this._connection;
		}

		/// <summary>
		/// Returns the same connection as GetConnection.
		/// </summary>
		public WLConnection Connection { get { return this._connection; } }

	}

	#endregion

}
