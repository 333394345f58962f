' Redirects the browser to a destination taken from the "dest" query value, but only when that
' destination resolves to a path on the same host over HTTP or HTTPS. Page_Init first chooses a
' customization helper for cloud or non-cloud mode. Page_Load then validates the destination
' through GetLocalRedirectUrl and emits a client-side redirect script before running the base page
' load.
Imports System.Web

Public Class Download
    Inherits InternationalizedPage

    Protected conn As WebLinkControls.WLConnection

    ''' <summary>
    ''' In cloud mode with a named connection, the helper is scoped to that connection's account.
    ''' Otherwise it gets an empty account id. Any exception is only logged, which leaves
    ''' m_customizationHelper unassigned.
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
        ' ResolveUrl turns an app-relative "~/..." value into a rooted path before validation. A
        ' missing "dest" skips the redirect entirely.
        Dim destUrl As String = If(Request.QueryString("dest") Is Nothing, Nothing, GetLocalRedirectUrl(Page.ResolveUrl(Request.QueryString("dest"))))
        If destUrl IsNot Nothing Then
            ' JavaScriptStringEncode escapes the URL so it cannot break out of the single-quoted
            ' literal. The zero-delay timeout runs the navigation after the current script
            ' finishes.
            Dim redirectScript As String = "setTimeout(function() { window.location = '" + HttpUtility.JavaScriptStringEncode(destUrl) + "'; }, 0);"
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "Redirect", redirectScript, True)
        End If

        MyBase.Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Resolves url against the current request URL and returns only its path, query and fragment.
    ''' For example, "/app/Get.aspx?id=5" on the current host becomes "/app/Get.aspx?id=5". Any URL
    ''' naming another host or a non-HTTP scheme returns Nothing.
    ''' </summary>
    Private Function GetLocalRedirectUrl(url As String) As String
        Dim target As Uri = Nothing
        If String.IsNullOrEmpty(url) OrElse Not Uri.TryCreate(Request.Url, url, target) Then
            Return Nothing
        End If
        If (target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps) OrElse
           Not String.Equals(target.Authority, Request.Url.Authority, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Dim localUrl As String = target.PathAndQuery & target.Fragment
        ' Only single-slash rooted paths are kept. A leading "//" or "/\" would be read as a
        ' reference to another host.
        If Not localUrl.StartsWith("/") OrElse localUrl.StartsWith("//") OrElse localUrl.StartsWith("/\") Then
            Return Nothing
        End If
        Return localUrl
    End Function

End Class
