' Shows an error page with localized default messages, or with a one-time message left on the
' session's connection manager. A sign-out section appears when a federated authentication module
' exists outside cloud mode. The back-to-welcome section is hidden unless a live connection is
' found. Page_Init sets up the customization helper, which GetStyleSheetDeclaration later uses to
' pick the theme. GetSignoutUrl builds a login link that carries the current query string.
Imports System.Web
Imports System.Web.UI

Imports System.IdentityModel.Services

Partial Class _Error
    Inherits InternationalizedPage

    Protected dbRepoParam As String

    Protected conn As WebLinkControls.WLConnection

    ''' <summary>
    ''' Cloud mode with a named connection gets an account-scoped helper, and every other case gets
    ''' an empty account id. Exceptions are logged and leave the helper unset.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Try
            conn = GetCloudConnection()
            If WebLinkControls.WLConnectionManager.CloudMode AndAlso conn IsNot Nothing AndAlso conn.Name IsNot Nothing Then
                m_customizationHelper = New WLConfigUtility.CustomizationHelper(WebLinkControls.WLConnectionManager.GetAccountId(conn.Name), True, WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName())
            Else
                m_customizationHelper = New WLConfigUtility.CustomizationHelper("", False, WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName())
            End If
        Catch ex As Exception
            WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.ERROR)
        End Try
    End Sub

    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Binding expressions in the page header are evaluated before the title and messages are
        ' set.
        Page.Header.DataBind()
        Page.Title = m_strings.GetString("STR_ERROR_PAGE_TITLE")
        ErrorMsg.InnerText = m_strings.GetString("STR_ERROR_DEFAULT_MSG_1")
        ErrorMsg2.InnerText = m_strings.GetString("STR_ERROR_DEFAULT_MSG_2")

        Dim currentSession As WebLinkControls.WLSession = WebLinkControls.WLSession.GetSessionObject(Session)

        ' A pending connection-manager message replaces both default messages. It is then cleared
        ' so it is shown only once.
        If currentSession.ConnectionManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(currentSession.ConnectionManager.ErrorMsg) Then
            ErrorMsg.InnerText = currentSession.ConnectionManager.ErrorMsg
            ErrorMsg2.InnerText = String.Empty
            currentSession.ConnectionManager.ErrorMsg = String.Empty
        End If

        'if federated authentication is enabled display signout link
        Try
            ' Reading the federation module can throw. In that case the error is logged and
            ' SignOutDiv is left as the markup set it.
            Dim objModule As WSFederationAuthenticationModule = FederatedAuthentication.WSFederationAuthenticationModule
            If (Not WebLinkControls.WLConnectionManager.CloudMode AndAlso Not IsNothing(objModule)) Then
                SignOutDiv.Visible = True
            End If
        Catch ex As Exception
            WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.ERROR)
        End Try

        Try
            'display the back to welcome message only if a connection has been made
            If currentSession.ConnectionManager IsNot Nothing Then
                ' dbRepoParam keeps the connection's database or repository parameter for use by
                ' the page. Any exception in this block hides BackToWelcomeDiv.
                conn = WebLinkControls.WLConnectionManager.GetConnectionHelper(Session, Request, True)
                dbRepoParam = conn.DbOrRepoParam
                If conn Is Nothing OrElse Not conn.IsConnected() Then
                    BackToWelcomeDiv.Visible = False
                End If
            End If
        Catch
            BackToWelcomeDiv.Visible = False
        End Try
        MyBase.Page_Load(sender, e)
    End Sub

    Public Overrides Function GetStyleSheetDeclaration() As String
        ' The theme comes from ThemeHelper using the preview key. TryGetCustomStyleSheet may then
        ' replace it with an account-specific style sheet.
        Dim theme As String = WebLinkControls.ThemeHelper.GetStyleSheet(Me.GetPreviewKey(), m_customizationHelper)
        theme = TryGetCustomStyleSheet(theme, m_customizationHelper)
        Return theme
    End Function

    Public Function GetSignoutUrl() As String
        Dim signoutUrl As String = ""
        Try
            ' The current query string is appended after "showLogin=yes&". For example, "repo=A"
            ' yields "<app>/Login.aspx?showLogin=yes&repo=A". On failure the method returns an
            ' empty string.
            signoutUrl = Page.ResolveUrl("~/Login.aspx?showLogin=yes&") & Request.QueryString.ToString()
        Catch ex As Exception
            WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.ERROR)
        End Try
        Return signoutUrl
    End Function
End Class
