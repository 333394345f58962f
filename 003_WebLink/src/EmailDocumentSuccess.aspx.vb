' Shows the confirmation page after a document has been emailed. The entry id from the query
' string is looked up as a document, whose name fills the return link and the success message
' along with the last recipient kept in session. GetDocumentUrl repeats the lookup to point the
' link back at DocView.aspx, built from GetBasePath.
Imports System.Web.UI
Imports Obnevio.RepositoryAccess
Imports WebLinkControls
Imports Util.StringExtensions

Public Class EmailDocumentSuccess
    Inherits Connected

    Protected Overrides Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Page.Title = m_strings.GetString("STR_EMAIL_SUCCESS_TITLE")

        ' Integer.Parse throws when id is missing or not numeric.
        Dim iEntryId As String = Integer.Parse(Request.QueryString("id"))
        Dim Doc = CType(m_Conn.OpenEntries.GetEntry(iEntryId, OpenOption.Browse, ShortcutOption.Target), DocumentInfo)

        ReturnLink.NavigateUrl = GetDocumentUrl()

        Dim docName As String = String.Empty

        PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")

        ' With no entry returned, docName stays empty in both texts.
        If (Doc IsNot Nothing) Then
            docName = Doc.Name
        End If

        ReturnLink.Text = String.Format(m_strings.GetString("STR_BACK_TO_DOCUMENT"), Server.HtmlEncode(FixNeutralChars(docName)))
        EmailSent.Style(HtmlTextWriterStyle.Display) = ""
        Dim emailSentFormatter As String = m_strings.GetString("STR_EMAIL_SENT_MESSAGE_FORMATTER")
        HeaderLbl1.Text = m_strings.GetString("STR_EMAIL_SUCCESS_HEADER_STRING")
        HeaderLbl2.Visible = False
        ' A missing session recipient becomes an empty string.
        SuccessLine.Text = String.Format(emailSentFormatter, Server.HtmlEncode(FixNeutralChars(docName)), Server.HtmlEncode(Convert.ToString(Session("LastEmailRecipient"))))

        MyBase.Page_Load(sender, e)
    End Sub

    Protected Function GetDocumentUrl() As String
        Dim iEntryId As String = Integer.Parse(Request.QueryString("id"))
        Dim Doc = CType(m_Conn.OpenEntries.GetEntry(iEntryId, OpenOption.Browse, ShortcutOption.Target), DocumentInfo)

        Return String.Format("{0}://{1}{2}?{3}={4}", Request.Url.Scheme, GetBasePath(), "DocView.aspx", "id", If(Doc IsNot Nothing, Doc.Id.ToString(), iEntryId))
    End Function

    Protected Function GetBasePath() As String
        Dim fullpath As String = (Request.Url.Authority & Request.ApplicationPath)
        If Not fullpath.EndsWith("/") Then
            fullpath += "/"
        End If
        Return fullpath
    End Function
End Class
