Imports Obnevio.RepositoryAccess
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web.UI
Imports SharpPieces.Web.Controls
Imports Util
Imports WebLinkControls
Imports WLConfigUtility

Partial Public Class EmailDocument
    Inherits Connected


#Region "Page Load"
    ''' <summary>
    ''' Builds the form from the entry named by the "id" query value. The heading and back link use
    ''' the entry's name. The CAPTCHA section is hidden when the virtual directory settings turn it
    ''' off. Send is disabled when no settings are found, because the send handler needs their SMTP
    ''' and reply values. The base Page_Load runs last.
    ''' </summary>
    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Page.Title = m_strings.GetString("STR_EMAIL_PAGE_TITLE")

        ' A missing or non-numeric "id" makes Integer.Parse throw, so the page cannot load without
        ' a numeric entry id.
        Dim iEntryId As String = Integer.Parse(Request.QueryString("id"))

        Dim doc As DocumentInfo = m_Conn.OpenEntries.GetEntry(iEntryId, OpenOption.None, ShortcutOption.Follow)
        HeaderLbl1.Text = String.Format(m_strings.GetString("STR_SEND_EMAIL_OF_DOC_FORMATTER"), Server.HtmlEncode(doc.Name.FixNeutralChars()))
        ReturnLink.NavigateUrl = GetDocumentUrl()

        Dim v As WLVirtualDirectory = Nothing
        ' Looks up the virtual directory settings for this connection's account. bFoundVirtDir
        ' drives both the CAPTCHA visibility and whether Send is enabled.
        Dim bFoundVirtDir = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), v)

        ' The CAPTCHA stays visible when no settings are found; it is hidden only when settings
        ' exist and have it turned off.
        If (bFoundVirtDir AndAlso Not v.EnableCAPTCHA) Then
            CaptchaSection.Style("Display") = "none"
        End If

        PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")

        If doc IsNot Nothing Then
            ReturnLink.Text = String.Format(m_strings.GetString("STR_BACK_TO_DOCUMENT"), Server.HtmlEncode(doc.Name.FixNeutralChars()))
        End If

        If (Not bFoundVirtDir) Then
            Submit.Enabled = False
        End If
        Submit.Text = m_strings.GetString("STR_SEND")
        ToInvalidMsg.Text = m_strings.GetString("STR_INVALID_EMAIL")
        NameInvalidMsg.Text = m_strings.GetString("STR_NAME_NOT_EMPTY")
        ResetButton.ToolTip = m_strings.GetString("STR_TRY_ANOTHER")
        ResetButton.AlternateText = m_strings.GetString("STR_TRY_ANOTHER")
        ' Pressing Enter in the form submits through the Send button.
        Page.Form.DefaultButton = Submit.ID

        MyBase.Page_Load(sender, e)
    End Sub
#End Region

#Region "Control Events"
    Protected Sub EmailMessage_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EmailMessage.TextChanged

    End Sub
#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Authority includes any port, so e.g. host "example.org:8080" with app path "/weblink" gives
    ''' "example.org:8080/weblink/". No scheme is added; callers prepend it.
    ''' </summary>
    Protected Function GetBasePath() As String
        ' return the base path as webserver + applicationpath
        Dim path As String
        path = Request.Url.Authority & Request.ApplicationPath
        ' ApplicationPath is "/" at the site root but has no trailing slash otherwise, so the
        ' slash is appended only when missing.
        If (Not path.EndsWith("/")) Then
            path += "/"
        End If
        Return path
    End Function

    ''' <summary>
    ''' Builds the absolute DocView.aspx link using the Id of the entry GetEntry returns with
    ''' ShortcutOption.Follow. It serves both the back link and the link inside the email.
    ''' </summary>
    Protected Function GetDocumentUrl() As String
        Dim iEntryId As String = Integer.Parse(Request.QueryString("id"))
        Dim doc As DocumentInfo = m_Conn.OpenEntries.GetEntry(iEntryId, OpenOption.None, ShortcutOption.Follow)
        Dim query As String = String.Format("{0}={1}", "id", doc.Id.ToString())

        Dim iDBID As Integer

        ' dbid is appended only when the connection's DBID is numeric and the virtual directory
        ' has a login entry for it. E.g. DBID "3" with a matching login entry gives
        ' "id=42&dbid=3".
        If Integer.TryParse(m_Conn.DBID, iDBID) Then
            Dim v As WLVirtualDirectory = Nothing
            If WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), v) AndAlso Not IsNothing(v.GetLoginEntryByDBID(iDBID)) Then
                query += String.Format("&{0}={1}", "dbid", m_Conn.DBID)
            End If
        End If

        Dim docLink As String = String.Format("{0}://{1}{2}?{3}", Request.Url.Scheme, GetBasePath(), "DocView.aspx", query)
        Return docLink
    End Function

    ''' <summary>
    ''' Checks the recipients and the sender name, and shows the matching messages by toggling their
    ''' Display style. It returns False if any check fails.
    ''' </summary>
    Protected Function ValidateValues() As Boolean
        Dim recipients As String() = EmailTo.Text.Replace(";", ",").Replace(" ", ",").Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim valid As Boolean = True
        Dim v As WLVirtualDirectory = Nothing
        WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), v)
        ' With throttling on, more than 8 recipients fails at once, before any format check.
        If (Not IsNothing(v)) AndAlso v.EnableThrottling And recipients.Length > 8 Then
            ToInvalidMsg.Style(HtmlTextWriterStyle.Display) = ""
            ToInvalidMsg.Text = String.Format(m_strings.GetString("STR_EMAIL_LIMIT"), 8)
            Return False
        End If

        Try
            ' The local part is either a run without separators or a quoted string. The domain is
            ' either a bracketed dotted IPv4 literal or dotted labels ending in two or more
            ' letters.
            Dim Es As String = "(([^<>()[\]\\.,;:\s@\""]+(\.[^<>()[\]\\.,;:\s@\""]+)*)|(\"".+\""))@" + "((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\])|(([a-zA-Z\-0-9]+\.)+[a-zA-Z]{2,}))$"
            Dim r As Regex = New Regex(Es)
            For Each email As String In recipients
                ' Each address must pass both MailAddress parsing and the regex. A parse
                ' exception, or a regex miss turned into an exception, lands in the Catch, so one
                ' bad address marks the whole list invalid.
                Dim eadd As MailAddress = New MailAddress(email)

                If Not r.IsMatch(email) Then
                    Throw New Exception
                End If
            Next

            ToInvalidMsg.Style(HtmlTextWriterStyle.Display) = "none"
        Catch ex As Exception
            valid = False
            ToInvalidMsg.Style(HtmlTextWriterStyle.Display) = ""
            ToInvalidMsg.Text = m_strings.GetString("STR_INVALID_EMAIL")
        End Try

        ' An empty list skips the loop untouched, so this check supplies the empty-field message,
        ' replacing any earlier text.
        If recipients.Length = 0 Then
            valid = False
            ToInvalidMsg.Style(HtmlTextWriterStyle.Display) = ""
            ToInvalidMsg.Text = m_strings.GetString("STR_EMAIL_EMPTY")
        End If

        ' The name check runs on its own, so the name and address messages can show together.
        If String.IsNullOrEmpty(EmailName.Text) Then
            valid = False
            NameInvalidMsg.Style(HtmlTextWriterStyle.Display) = ""
        Else
            NameInvalidMsg.Style(HtmlTextWriterStyle.Display) = "none"
        End If

        Return valid
    End Function

    ''' <summary>
    ''' Fails when the image control rejects the response. It also fails when the response equals
    ''' the one stored in session by the last successful send, so a solved code cannot send a second
    ''' email.
    ''' </summary>
    Protected Function ValidateCaptcha() As Boolean
        Dim valid = True
        '------------ value incorrect
        'if captcha is incorrect or code response =  last response
        If Not CaptchaImage2.IsValid(UserResponse.Text, False) Or Equals(UserResponse.Text, Session("LastCaptchaResponse")) Then
            CaptchaFailMsg.Text = m_strings.GetString("STR_CAPTCHA_FAIL")
            CaptchaFailMsg.Style(HtmlTextWriterStyle.Display) = "block"
            valid = False
        Else
            CaptchaFailMsg.Style(HtmlTextWriterStyle.Display) = "none"
            CaptchaFailMsg.Text = ""
        End If
        Return valid
    End Function
#End Region

#Region "Control Click Events"
    ''' <summary>
    ''' Runs settings and field validation, then the CAPTCHA check if enabled, then builds and sends
    ''' the message over SMTP. After that it hides the form, records session values and redirects.
    ''' Missing settings or failed validation end it silently, leaving the validators' messages
    ''' showing.
    ''' </summary>
    Protected Sub Server_SendClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Submit.Click
        Dim v As WLVirtualDirectory = Nothing
        Dim bFoundVirtDir = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), v)
        If bFoundVirtDir AndAlso ValidateValues() Then
            ' A failed CAPTCHA resets the image so the user gets a new code.
            If v.EnableCAPTCHA And Not ValidateCaptcha() Then
                CaptchaImage2.ResetText()
                Exit Sub
            End If

            Dim email As New MailMessage

            Try
                ' An unusable reply address is logged. Remote users are sent to Error.aspx, while
                ' local requests rethrow to show the exception.
                email.From = New MailAddress(v.ReplyAddress)
            Catch ex As Exception
                WLConnection.LogError(WLLogLevel.ERROR, 0, ex)
                If Not Request.IsLocal Then
                    Server.Transfer("Error.aspx")
                    Exit Sub
                Else
                    Throw ex
                End If
            End Try

            Dim recipients As String() = EmailTo.Text.Replace(";", ",").Replace(" ", ",").Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            For Each recipient As String In recipients
                email.To.Add(New MailAddress(recipient))
            Next
            email.SubjectEncoding = System.Text.Encoding.UTF8
            If Len(EmailAddress.Text) > 0 Then
                ' The TextBox itself is rewritten, so the subject and body both show "(addr)", and
                ' the later length check still sees non-empty text.
                EmailAddress.Text = "(" & EmailAddress.Text & ")"
            End If
            If String.IsNullOrEmpty(v.ProviderString) Then
                email.Subject = String.Format(m_strings.GetString("STR_SENT_DOC"), EmailName.Text, EmailAddress.Text)
            Else
                ' Collapses doubled spaces, e.g. those left when the address part is empty.
                Dim StringSubject As String = String.Format(m_strings.GetString("STR_SENT_DOC_FROM"), EmailName.Text, EmailAddress.Text, v.ProviderString).Replace("  ", " ")
                email.Subject = StringSubject
            End If

            Dim sb As New StringBuilder
            ' The body is HTML, so user text is HTML-encoded here and in the message. The subject
            ' is plain text and is left unencoded.
            sb.AppendLine(String.Format(m_strings.GetString("STR_SENT_DOC"), System.Web.HttpUtility.HtmlEncode(EmailName.Text), System.Web.HttpUtility.HtmlEncode(EmailAddress.Text)))
            If Len(EmailAddress.Text) > 0 Then
                ' Tells the recipient that the sender address was typed by the user and not
                ' checked.
                sb.AppendLine(m_strings.GetString("STR_EMAIL_NOT_VERIFIED"))
            End If
            sb.AppendLine()
            If Len(EmailMessage.Text) > 0 Then
                sb.AppendLine(m_strings.GetString("STR_MESSAGE"))
                sb.AppendLine("--------------------------------------------------------")
                sb.AppendLine()
                sb.AppendLine(System.Web.HttpUtility.HtmlEncode(EmailMessage.Text))
            End If

            Dim iEntryId As String = Integer.Parse(Request.QueryString("id"))

            Dim doc As DocumentInfo = m_Conn.OpenEntries.GetEntry(iEntryId, OpenOption.None, ShortcutOption.Follow)

            sb.AppendLine(String.Format("<a href=""{0}"">{1}</a>", System.Web.HttpUtility.HtmlAttributeEncode(GetDocumentUrl()), System.Web.HttpUtility.HtmlEncode(doc.Name)))
            sb.AppendLine()
            sb.AppendLine("========================================================")
            sb.AppendLine(String.Format("{0}", m_strings.GetString("STR_POWERED_BY_EMAIL")))
            ' Environment.NewLine from AppendLine becomes <br />. The second Replace matches the
            ' four literal characters \r\n, since VB string literals have no escape sequences.
            Dim body As String = sb.Replace(System.Environment.NewLine, "<br />").Replace("\r\n", "<br />").ToString()

            email.Body = body
            email.IsBodyHtml = True

            Dim m_smtp As SmtpClient = Nothing
            Try
                ' SMTPServer may carry a port as "host:port"; e.g. "mail.example.org:587" gives
                ' server "mail.example.org" and port 587. Val reads only leading digits. Without a
                ' colon, port stays -1 and the client's default port is kept.
                Dim server As String = v.SMTPServer
                Dim port As Integer = -1
                If server.IndexOf(":") > -1 Then
                    Dim portStartIndex As Integer = server.IndexOf(":") + 1
                    Dim portLength As Integer = (server.Length - portStartIndex)
                    port = CInt(Val(server.Substring(portStartIndex, portLength)))
                    server = server.Substring(0, server.IndexOf(":"))
                End If
                m_smtp = New SmtpClient(server)
                If (port > -1) Then
                    m_smtp.Port = port
                End If

                m_smtp.DeliveryMethod = SmtpDeliveryMethod.Network

                If v.PasswordRequired Then
                    m_smtp.UseDefaultCredentials = False
                    ' The stored password is decrypted just before it is handed to the credential.
                    m_smtp.Credentials = New System.Net.NetworkCredential(v.Username, IConfigurationData.Decrypt(v.Password))

                End If
                m_smtp.EnableSsl = v.SmtpSsl

                m_smtp.Send(email)

            Catch ex As Exception
                ' Send failures are logged. Remote users see Error.aspx, with the exception
                ' message stored on the session's connection manager; local requests rethrow.
                WLConnection.LogError(WLLogLevel.ERROR, 0, ex)
                If Not Request.IsLocal Then
                    Dim sess As WLSession = WLSession.GetSessionObject(Session)
                    sess.ConnectionManager.ErrorMsg = ex.Message
                    Server.Transfer("Error.aspx")
                Else
                    Throw
                End If
            Finally
                ' Disposes the client and the message whether or not the send succeeded.
                If m_smtp IsNot Nothing Then
                    m_smtp.Dispose()
                End If
                email.Dispose()
            End Try

            EmailBody.Style(HtmlTextWriterStyle.Display) = "none"
            ReturnLink.NavigateUrl = GetDocumentUrl()
            SubmitSection.Style(HtmlTextWriterStyle.Display) = "none"
            ' Remembered so ValidateCaptcha rejects the same response next time.
            Session("LastCaptchaResponse") = UserResponse.Text

            'used in EmailDocumentSuccess
            Session.Add("LastEmailRecipient", EmailTo.Text)

            Me.ViewState.Clear() 'for good measure

            ' Keeps the original query string so the success page gets the same id. Passing False
            ' avoids aborting the request mid-handler.
            Response.Redirect(String.Format("{0}?{1}", "EmailDocumentSuccess.aspx", Page.ClientQueryString), False)
        End If
    End Sub

    ''' <summary>
    ''' Gives a fresh CAPTCHA image and clears the failure message so the user can try a new code.
    ''' </summary>
    Protected Sub ResetButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetButton.Click
        CaptchaImage2.ResetText()
        CaptchaFailMsg.Style(HtmlTextWriterStyle.Display) = "none"
        CaptchaFailMsg.Text = ""
    End Sub
#End Region

End Class
