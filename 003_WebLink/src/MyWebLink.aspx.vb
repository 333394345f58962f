' Builds and handles the user preferences page, with tabs for changing the password, choosing
' browse and search columns, document view and export options, the calendar, and resetting
' settings. Page_Load checks the connection and gives the column selectors the shared connection.
' It then calls SetVisibleTabs, which fills OptionsList with the enabled tab letters, and
' SetUpPreferencesTypeListScript, which turns that list into client click handlers, so the two
' must run in that order. On the first request the page localizes its labels and loads stored
' settings into the controls. On postbacks the button handlers save settings through
' GlobalUserSettings or change the password, and each one registers a script that reselects its
' own tab after the reload.
Imports System
Imports System.Linq
Imports System.Configuration
Imports System.Xml.Serialization
Imports System.Resources
Imports System.Web.UI
Imports WebLinkControls
Imports Obnevio.RepositoryAccess

Partial Public Class MyWebLink
    Inherits Connected

    ''' <summary>
    ''' Each tab's style starts hidden, and SetVisibleTabs switches it to display: block only when
    ''' that tab is enabled for this request.
    ''' </summary>
    Public OptionCStyle As String = "display: none"
    Public OptionBStyle As String = "display: none"
    Public OptionSStyle As String = "display: none"
    Public OptionDStyle As String = "display: none"
    Public OptionLStyle As String = "display: none"
    Public OptionRStyle As String = "display: none"

    ''' <summary>
    ''' Holds the letters of the enabled tabs in the order they were added, for example C, B, S, D,
    ''' R for a non-Arabic user with search rights. It is filled once per load by SetVisibleTabs and
    ''' read by SetUpPreferencesTypeListScript.
    ''' </summary>
    Private OptionsList As New List(Of String)

    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Setup runs in a fixed order: connection check, control wiring, tab list, tab scripts, then
    ''' either first-request initialization or postback focus handling, and finally the base
    ''' Page_Load.
    ''' </summary>
    Protected Overrides Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' If the connection check throws, the method returns at once, so none of the setup
            ' below runs and the base Page_Load is not called.
            CheckConnection()
        Catch ex As Exception
            Return
        End Try

        ' Both column selectors share this page's connection and nonce. Their Disconnected events
        ' are handled below by sending the user to the login page.
        BrowseColumnSelect.Connection = m_conn
        BrowseColumnSelect.PageNonce = PageNonce
        ' The return value is discarded. The call is made so ASP.NET emits the client postback
        ' function the selector control needs.
        Page.ClientScript.GetPostBackEventReference(BrowseColumnSelect, "")
        SearchColumnSelect.Connection = m_conn
        SearchColumnSelect.PageNonce = PageNonce
        Page.ClientScript.GetPostBackEventReference(SearchColumnSelect, "")
        QuickSearchSelect.Connection = m_conn

        Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration()))
        AboutLink.HRef = Page.ResolveUrl("~/About.aspx")

        SetUpAboutLinkScript(AboutLink)

        ' Only the link's target is set here. Its text is set on the first request below.
        HelpLink10.HRef = h

        ' Must run before SetUpPreferencesTypeListScript, because that method reads the
        ' OptionsList this call fills.
        SetVisibleTabs(Page.IsPostBack)
        SetUpPreferencesTypeListScript()

        If Not Page.IsPostBack Then
            ' Hide the export options if the user doesn't have export rights
            If Not m_conn.Session.HasAllFeatureRights(FeatureRights.ExportDocument) Then
                ' Without export rights all three export controls are hidden. With rights in cloud
                ' mode only the redactions option is hidden.
                ExportOptionsLabel.Visible = False
                IncludeRedactions.Visible = False
                IncludeAnnotations.Visible = False
            ElseIf WebLinkControls.WLConnectionManager.CloudMode Then
                ' In Cloud, DocView.js overrides includeredactions to true when redactions are shown, so hiding the
                ' option instead of disabling
                IncludeRedactions.Visible = False
            End If

            AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
            LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")
            If WebLinkControls.WLConnectionManager.CloudMode Then
                ' Users do not connect to web services. So we hide the don't connect setting in cloud.
                ConnectionInfo.Attributes.Item("style") = "display: none"
                ' In cloud mode the connection section starts hidden and the browse section starts
                ' shown inline.
                BrowseOptions.Attributes.Item("style") = "display: inline"
            End If

            ' If GetSafeDbOrRepoParam returns an empty string, both suffixes stay empty and the
            ' links keep their bare form. Otherwise "?" starts a new query string and "&" extends
            ' an existing one, for example "DocView.aspx?id=5&" followed by the parameter.
            Dim questionMarkSuffix As String = ""
            Dim andSuffix As String = ""
            Dim safeDbOrRepoParam As String = GetSafeDbOrRepoParam()
            If Len(safeDbOrRepoParam) > 0 Then
                questionMarkSuffix = "?" & safeDbOrRepoParam
                andSuffix = "&" & safeDbOrRepoParam
            End If

            If WebLinkControls.WLConnectionManager.AnonymousAcsAuth Then
                ' Hide the logoff nav link
                TopRightLinks.Attributes.Item("Class") = TopRightLinks.Attributes.Item("Class") & " HideLogoff"
            End If
            ' The parameter is appended with "&" because this URL already has a query string.
            LogoffLink.HRef = "Login.aspx?showlogin=yes" & andSuffix

            ' This is the fallback target. When a docid is supplied and the entry opens, it is
            ' replaced below.
            BackToDocumentLink.HRef = "DocView.aspx" & questionMarkSuffix

            ' Setup Display type
            MyWebLinkLabel.InnerText = m_strings.GetString("STR_MY_WEBLINK")
            HelpLink10.InnerText = m_strings.GetString("STR_HELP")
            BrowseOptionsLabel.InnerText = m_strings.GetString("STR_BROWSE_OPTIONS")
            SearchOptionsLabel.InnerText = m_strings.GetString("STR_SEARCH_OPTIONS")
            LanguageOptionsLabel.InnerText = m_strings.GetString("STR_LANGUAGE_OPTIONS")
            ChooseHijriLabel.InnerText = m_strings.GetString("STR_CHOOSE_DATE_FORMAT")
            SelectHijri.Text = m_strings.GetString("STR_USE_HIJRI_CALENDAR")
            SelectGeorgian.Text = m_strings.GetString("STR_USE_GEORGIAN_CALENDAR")
            ConnectionInfoLabel.InnerText = m_strings.GetString("STR_CONNECTION_INFORMATION")
            DocViewOptionsLabel.InnerText = m_strings.GetString("STR_VIEW_DOCUMENT_OPTIONS")
            ExportOptionsLabel.InnerText = m_strings.GetString("STR_EXPORT_OPTIONS")
            OpenEdocLabel.InnerText = m_strings.GetString("STR_OPEN_IN_OBNEVIO_WEBLINK")
            PdfLfDocOpen.Text = m_strings.GetString("STR_PDF_FILES")
            EdocLfDocOpen.Text = m_strings.GetString("STR_OTHER_ELECTRONIC_DOCUMENTS")
            OpenEdocDescription.InnerText = m_strings.GetString("STR_OPEN_IN_OBNEVIO_WEBLINK_DESCRIPTION")
            MediaOptionsLabel.InnerText = m_strings.GetString("STR_AUDIO_AND_VIDEO_OPTIONS")
            StreamMediaEnable.Text = m_strings.GetString("STR_STREAM_MEDIA_FILE")
            PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")
            IncludeRedactions.Text = m_strings.GetString("STR_INCLUDE_REDACTIONS")
            IncludeAnnotations.Text = m_strings.GetString("STR_INCLUDE_ANNOTATIONS")
            ChangePasswordBtn.Text = m_strings.GetString("STR_CHANGE_PASSWORD")
            ChangeCurrentPassword.InnerText = m_strings.GetString("STR_CHANGE_CURRENT_PASSWORD")
            CancelBtn.Text = m_strings.GetString("STR_CANCEL")
            OKBtn.Text = m_strings.GetString("STR_OK")
            ResetOptionsTitle.InnerText = m_strings.GetString("STR_RESET")
            ResetOptionsLabel.InnerText = m_strings.GetString("STR_RESET_DESCRIPTION")
            ResetOptionsButton.Text = m_strings.GetString("STR_RESET")
            SaveDocViewOptions.Text = m_strings.GetString("STR_ADMIN_SAVE")
            SaveLanguageOptions.Text = m_strings.GetString("STR_ADMIN_SAVE")

            ' Hide or Show Search link in Nav Control 
            NavigationControl.ShowSearch = NavigationControl.ShowSearch And (WebLinkControls.WLConnectionManager.CloudMode Or m_conn.Session.HasAllFeatureRights(FeatureRights.Search))
            ' Set the CSS class for the ChangePasswordBtn
            ChangePasswordBtn.Attributes("class") = "btn"
            ' Stays hidden unless AllowPasswordChange confirms a password login and a user allowed
            ' to change it.
            ChangePasswordBtn.Visible = AllowPasswordChange()
            InputPasswordDiv.Visible = False
            ' Copies the stored preferences into the checkboxes and radio buttons, including
            ' hidden export controls.
            LoadOptionValues()

            ' Write out the user name.
            LoginInfo.InnerText = String.Format(m_strings.GetString("STR_YOU_ARE_LOGGED_IN"), m_conn.Session.UserName)

            ' A docid in the query string means the user came from a document. The back link then
            ' shows that document's name and points to it.
            Dim docID As String = Request.QueryString("docid")
            If Not IsNothing(docID) Then
                Dim docInfo As DocumentInfo
                Try
                    ' Opens the entry read-only and resolves a shortcut to its target, so the name
                    ' shown is the target's.
                    docInfo = m_conn.OpenEntries.GetEntry(CType(docID, Integer), OpenOption.OpenForRead, ShortcutOption.OpenResolvedTarget)


                    BackToDocumentLink.InnerText = String.Format(m_strings.GetString("STR_BACK_TO_DOCUMENT"), Util.StringExtensions.FixNeutralChars(docInfo.Name))
                    BackToDocumentLink.HRef = "DocView.aspx?id=" & docID & andSuffix
                Catch ex As ObnevioRepositoryException
                    ' Only disconnection errors send the user to the login page. Other repository
                    ' errors leave the link with its default text and the DocView target set
                    ' earlier.
                    If WebLinkCommon.LFError.IsDisconnected(ex) Then
                        RedirectToLogin()
                    End If
                End Try
            Else
                ' Going to MyWebLink from Browse.aspx or Search.aspx
                ' since the doc is not checked out
                BackToDocumentLinkSpan.Visible = False
            End If
        Else
            ' Get the postEventSourceId (i.e. the name of the control that fired the postback)
            Dim postEventSourceId As String = Page.Request.Params.Get(postEventSourceID)

            If Not String.IsNullOrEmpty(postEventSourceId) Then
                Try
                    Dim eventSourceControl As Control = Page.FindControl(postEventSourceId)
                    If Not IsNothing(eventSourceControl) Then
                        ' This startup script uses the key "MyWebLink", which the password
                        ' handlers also use. A later registration with the same type and key is
                        ' ignored, and Page_Load runs before click handlers, so any script
                        ' registered here takes precedence.
                        Page.ClientScript.RegisterStartupScript(GetType(MyWebLink), "MyWebLink", WebLinkCommon.ContentSecurityPolicy.SurroundScriptWithSecureTags("setTimeout(function() { try { $('#" & eventSourceControl.ClientID & "').focus(); } catch (e) {} }, 0);", Me.PageNonce))
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        ' Runs only after this page's own setup, on both first requests and postbacks.
        MyBase.Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Rebuilds the tab list on every request, including postbacks, so the click handlers are
    ''' always re-emitted. It picks the initial tab only on the first request.
    ''' </summary>
    Private Sub SetVisibleTabs(ByVal isPostBack As Boolean)
        ' If we are in anonymous ACS mode, do not display the password option because there is no user. 
        If Not WebLinkControls.WLConnectionManager.AnonymousAcsAuth Then
            ' The password tab is left out in anonymous ACS mode because there is no user whose
            ' password could change.
            AddOptionToList("C")
            OptionCStyle = "display: block"
        End If

        AddOptionToList("B")
        OptionBStyle = "display: block"

        ' Show Search options if Search rights are available or if in Cloud mode
        If m_conn.Session.HasAllFeatureRights(FeatureRights.Search) Or WebLinkControls.WLConnectionManager.CloudMode Then
            AddOptionToList("S")
            OptionSStyle = "display: block"
        End If

        AddOptionToList("D")
        OptionDStyle = "display: block"

        ' Hide the language tab for a user who is not a crawler and whose language is not Arabic.
        If Not Request.Browser.Crawler AndAlso System.Web.HttpContext.Current.Request.UserLanguages IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.UserLanguages(0).Substring(0, 2) <> "ar" Then
            LanguageOptions.Visible = False
        Else
            AddOptionToList("L")
            OptionLStyle = "display: block"
        End If

        AddOptionToList("R")
        OptionRStyle = "display: block"

        ' Set the tab to be selected initially, only on the first request and not on subsequent postbacks
        If Not isPostBack Then
            ' Anonymous ACS mode has no password tab, so browse is the first tab selected instead.
            Dim initialTab As String
            If WebLinkControls.WLConnectionManager.AnonymousAcsAuth Then
                initialTab = "B"
            Else
                initialTab = "C"
            End If

            AddSetSelectedTabScript(initialTab)
        End If

    End Sub

    Private Sub AddOptionToList(value As String)
        OptionsList.Add(value)
    End Sub

    ''' <summary>
    ''' Builds a script that, once the DOM is ready, marks the tab's item as selected, shows its
    ''' section and clicks its link. The click fires the handler from
    ''' SetUpPreferencesTypeListScript, which hides the other sections. The doubled braces are
    ''' String.Format escapes for literal JavaScript braces.
    ''' </summary>
    Private Sub AddSetSelectedTabScript(selectedTab As String)
        Dim jsCode = String.Format("document.addEventListener('DOMContentLoaded', function () {{
                    $('#OptionItem{0}').attr('class', 'selected');
                    $('.Section{1}').attr('style', 'display: inline');
                    $('#OptionLink{2}')[0].click();
                }});", selectedTab, selectedTab, selectedTab)

        ' The key includes the tab letter, so registering the same tab twice in one request emits
        ' the script only once.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), String.Format("SetSelectedTab{0}", selectedTab), WebLinkCommon.ContentSecurityPolicy.SurroundScriptWithSecureTags(jsCode, Me.PageNonce))
    End Sub

    ''' <summary>
    ''' Copies the settings returned by GlobalUserSettings into the form controls. It is also called
    ''' after a reset so the controls show the reset values.
    ''' </summary>
    Private Sub LoadOptionValues()
        Dim includeAnnotationsChecked As Boolean = WebLinkControls.GlobalUserSettings.GetExportAnnotations(Request)
        Dim includeRedactionsChecked As Boolean = WebLinkControls.GlobalUserSettings.GetExportShowRedactions(Request)
        EdocLfDocOpen.Checked = WebLinkControls.GlobalUserSettings.GetOpenEdocAsDoc(m_conn, Request)

        ' -- This was to control whether high quality images were display during single image view.
        '    This is no longer used because we moved to ImageServer.
        Dim highImageQuality As Boolean = WebLinkControls.GlobalUserSettings.GetHighImageQuality(Request)
        ' -- End largely unused section

        StreamMediaEnable.Checked = WebLinkControls.GlobalUserSettings.GetAllowMediaStreaming(Request)
        PdfLfDocOpen.Checked = WebLinkControls.GlobalUserSettings.GetOpenPdfAsDoc(m_conn, Request)
        ' Exactly one calendar radio button is checked, Hijri when that setting is on and
        ' Gregorian otherwise.
        If WebLinkControls.GlobalUserSettings.GetUseHijri(Request) Then
            SelectHijri.Checked = True
            SelectGeorgian.Checked = False
        Else
            SelectGeorgian.Checked = True
            SelectHijri.Checked = False
        End If

        IncludeRedactions.Checked = includeRedactionsChecked
        IncludeAnnotations.Checked = includeAnnotationsChecked
    End Sub

    ''' <summary>
    ''' Returns True only when the session logged in with a password and the cached user info exists
    ''' and allows a change. A missing user info object gives False.
    ''' </summary>
    Private Function AllowPasswordChange() As Boolean
        If Not m_conn.LoggedInWithPassword Then
            Return False
        End If

        Dim userInfo As UserInfo = m_conn.RepositoryCacheManager.GetLFUserInfo(m_conn)
        If Not IsNothing(userInfo) AndAlso userInfo.CanChangePassword Then
            Return userInfo.CanChangePassword
        End If

        Return False

    End Function

    Private Sub BrowseColumnSelect_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseColumnSelect.Disconnected
        RedirectToLogin()
    End Sub

    Private Sub SearchColumnSelect_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles SearchColumnSelect.Disconnected
        RedirectToLogin()
    End Sub

    ''' <summary>
    ''' The return address is escaped as a single value, so a "?" or "&amp;" in the database or
    ''' repository parameter stays inside dest and is not read as part of the login URL's own query.
    ''' </summary>
    Private Sub RedirectToLogin()
        Server.Transfer("Login.aspx?dest=" & Uri.EscapeDataString("MyWebLink.aspx?" & GetSafeDbOrRepoParam))
    End Sub

    ''' <summary>
    ''' Each save handler first re-registers its own tab, so the same tab is shown again after the
    ''' postback.
    ''' </summary>
    Private Sub SaveDocViewOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveDocViewOptions.Click
        AddSetSelectedTabScript("D")
        WebLinkControls.GlobalUserSettings.SetOpenEdocAsDoc(Request, Response, EdocLfDocOpen.Checked)
        WebLinkControls.GlobalUserSettings.SetOpenPdfAsDoc(Request, Response, PdfLfDocOpen.Checked)
        WebLinkControls.GlobalUserSettings.SetAllowMediaStreaming(Request, Response, StreamMediaEnable.Checked)
        SetExportCookie()
    End Sub

    ''' <summary>
    ''' Saves both export checkboxes from their current state, even when a control is hidden.
    ''' </summary>
    Private Sub SetExportCookie()

        WebLinkControls.GlobalUserSettings.SetExportShowRedactions(Request, Response, IncludeRedactions.Checked)
        WebLinkControls.GlobalUserSettings.SetExportAnnotations(Request, Response, IncludeAnnotations.Checked)

    End Sub

    Private Sub SaveLanguageOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveLanguageOptions.Click
        AddSetSelectedTabScript("L")
        WebLinkControls.GlobalUserSettings.SetUseHijri(Request, Response, SelectHijri.Checked)
    End Sub

    ''' <summary>
    ''' The first click shows the password inputs, hides the button, clears earlier messages and
    ''' moves focus to the current password box. The startup script shares the "MyWebLink" key with
    ''' Page_Load, so only the first one registered in the request is emitted.
    ''' </summary>
    Private Sub ChangePasswordBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChangePasswordBtn.Click
        AddSetSelectedTabScript("C")
        If Not InputPasswordDiv.Visible Then
            InputPasswordDiv.Visible = True
            ChangePasswordBtn.Visible = False
            PasswordError.InnerText = ""
            PasswordSuccess.InnerText = ""
            Page.ClientScript.RegisterStartupScript(GetType(MyWebLink), "MyWebLink", WebLinkCommon.ContentSecurityPolicy.SurroundScriptWithSecureTags("setTimeout(function() { try { $('#" & CurrentPasswordTextBox.ClientID & "').focus(); } catch (e) {} }, 0);", Me.PageNonce))
        End If
    End Sub

    ''' <summary>
    ''' Clears any messages, then restores the button and empties all three password boxes.
    ''' </summary>
    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        AddSetSelectedTabScript("C")
        PasswordError.InnerText = ""
        PasswordSuccess.InnerText = ""
        CloseAndClearPassword()
    End Sub

    ''' <summary>
    ''' The new password must match its confirmation before the repository is contacted. The
    ''' password boxes are not cleared afterwards, so a failed attempt can be retried.
    ''' </summary>
    Private Sub OKBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKBtn.Click
        AddSetSelectedTabScript("C")
        PasswordError.InnerText = ""
        PasswordSuccess.InnerText = ""

        Dim minPasswordLength As Integer = 0
        Dim minPasswordStrength As Integer = 0

        If Not EnterNewPasswordTextBox.Text = ConfirmPasswordTextBox.Text Then
            PasswordError.InnerText = m_strings.GetString("STR_PASSWORDS_NOMATCH")
        Else
            Try
                ' Tests the current password with a fresh connection before the change. A
                ' repository error thrown here is handled by the same catch block as one from
                ' ChangePassword.
                WebLinkControls.WLConnectionManager.TestConnection(m_conn.Session.Repository, m_conn.Session.UserName, CurrentPasswordTextBox.Text, m_conn.Session.IsSecure)
                m_conn.Session.ChangePassword(CurrentPasswordTextBox.Text, EnterNewPasswordTextBox.Text)
                ' Save stores the change on the session.
                m_conn.Session.Save()
                PasswordSuccess.InnerText = m_strings.GetString("STR_CHANGED_PASSWORD")
            Catch ex As ObnevioRepositoryException
                PasswordSuccess.InnerText = ""
                ' Each listed error code selects a localized message. Any other code shows the
                ' exception's own message. Exceptions that are not repository exceptions are not
                ' caught here.
                Select Case ex.ErrorCode
                    Case 9157
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_CONTAINUSERNAME")
                    Case 9158
                        If minPasswordLength > 0 Then
                            PasswordError.InnerText = Replace(m_strings.GetString("STR_PASSWORD_TOOSHORT"), "#", CStr(minPasswordLength))
                        Else
                            PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSHORT2")
                        End If
                    Case 9027
                        If minPasswordStrength > 0 Then
                            PasswordError.InnerText = Replace(m_strings.GetString("STR_PASSWORD_TOOSIMPLE"), "#", CStr(minPasswordStrength))
                        Else
                            PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_TOOSIMPLE2")
                        End If
                    Case 9113
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_USEDBEFORE")
                    Case 9074
                        PasswordError.InnerText = m_strings.GetString("STR_PASSWORD_CHANGE_FORBIDDEN")
                    Case 9231
                        PasswordError.InnerText = m_strings.GetString("STR_BAD_PASSWORD")
                    Case 9020
                        PasswordError.InnerText = m_strings.GetString("STR_PW_TOO_LONG")
                    Case Else
                        PasswordError.InnerText = ex.Message
                End Select
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the password tab to its closed state and registers a script that moves focus back to
    ''' the change button.
    ''' </summary>
    Private Sub CloseAndClearPassword()
        ChangePasswordBtn.Visible = True
        InputPasswordDiv.Visible = False
        CurrentPasswordTextBox.Text = ""
        EnterNewPasswordTextBox.Text = ""
        ConfirmPasswordTextBox.Text = ""
        Page.ClientScript.RegisterStartupScript(GetType(MyWebLink), "MyWebLink", WebLinkCommon.ContentSecurityPolicy.SurroundScriptWithSecureTags("setTimeout(function() { try { $('#" & ChangePasswordBtn.ClientID & "').focus(); } catch (e) {} }, 0);", Me.PageNonce))
    End Sub

    Private Sub ResetOptionsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetOptionsButton.Click
        AddSetSelectedTabScript("R")
        ' Resets the stored settings, then reloads the controls and both column selectors so the
        ' page shows the reset values in the same response.
        WebLinkControls.GlobalUserSettings.Reset(Request, Response)
        LoadOptionValues()
        BrowseColumnSelect.Reset(True)
        SearchColumnSelect.Reset(True)
    End Sub
    ''' <summary>
    ''' Emits one click listener per enabled tab letter. Each listener compares its own letter with
    ''' each of the six letters, so only the matching section is shown inline and only the matching
    ''' item gets the selected class. Tabs not in OptionsList get no listener.
    ''' </summary>
    Protected Sub SetUpPreferencesTypeListScript()
        ' This string and the closing one are not passed through String.Format, so their doubled
        ' braces reach the browser as written. The extra pair forms a nested block, which is still
        ' valid JavaScript.
        Dim jsCode As String = "document.addEventListener('DOMContentLoaded', function () {{"
        For Each option_value As String In OptionsList
            jsCode += String.Format("
                var el{0} = document.getElementById('OptionLink{0}');
                el{0}.addEventListener('click', function(evt) {{
                    // Show correct section
                    $(document.getElementById('ConnectionInfo')).attr('style', '{0}' == 'C' ? 'display: inline' : 'display: none');
                    $(document.getElementById('BrowseOptions')).attr('style', '{0}' == 'B' ? 'display: inline' : 'display: none');
                    $(document.getElementById('SearchOptions')).attr('style', '{0}' == 'S' ? 'display: inline' : 'display: none');
                    $(document.getElementById('DocViewOptions')).attr('style', '{0}' == 'D' ? 'display: inline' : 'display: none');
                    $(document.getElementById('LanguageOptions')).attr('style', '{0}' == 'L' ? 'display: inline' : 'display: none');
                    $(document.getElementById('ResetOptions')).attr('style', '{0}' == 'R' ? 'display: inline' : 'display: none');
                    // Highlight correct link
                    $(document.getElementById('OptionItemC')).attr('class', '{0}' == 'C' ? 'selected' : '');
                    $(document.getElementById('OptionItemB')).attr('class', '{0}' == 'B' ? 'selected' : '');
                    $(document.getElementById('OptionItemS')).attr('class', '{0}' == 'S' ? 'selected' : '');
                    $(document.getElementById('OptionItemD')).attr('class', '{0}' == 'D' ? 'selected' : '');
                    $(document.getElementById('OptionItemL')).attr('class', '{0}' == 'L' ? 'selected' : '');
                    $(document.getElementById('OptionItemR')).attr('class', '{0}' == 'R' ? 'selected' : '');
                }});", option_value)
        Next

        jsCode += "}});"

        ' Registered under a fixed key, so it is emitted once per request.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "SetUpPreferencesTypeListScript", WebLinkCommon.ContentSecurityPolicy.SurroundScriptWithSecureTags(jsCode, Me.PageNonce))
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

End Class
