' Sets an "AcceptsCookies" cookie for one day, then redirects back to the caller's path on the
' same scheme, host and port with "cr=1" appended, so the caller can check whether the cookie came
' back.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class CookieCheck
    Inherits InternationalizedPage

    'Checks if cookies are enabled. Redirects back to the page that called it
    Protected Overrides Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ReturnPath = Request.QueryString("redirect")

        'Mark that we check for cookies
        Response.Cookies("AcceptsCookies").Value = "1"
        Response.Cookies("AcceptsCookies").Expires = DateTime.Now.AddDays(1)
        Try
            ' A missing redirect value throws here, which also leads to the fallback below.
            If ReturnPath.Contains("http") Then
                Throw New Exception("Invalid redirect URL")
            End If

            Dim returnURL As String = Me.Request.Url.Scheme + "://" + Request.Url.Host + ":" + Request.Url.Port.ToString() + ReturnPath
            Dim target As Uri = Nothing
            ' The rebuilt URL must parse and keep the request's host and port with no user info.
            ' Otherwise the application root is used.
            If Not Uri.TryCreate(returnURL, UriKind.Absolute, target) OrElse
                Not String.Equals(target.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) OrElse
                target.Port <> Request.Url.Port OrElse
                target.UserInfo.Length > 0 Then
                Throw New Exception("Invalid redirect URL")
            End If
            If returnURL.IndexOf("?") > 0 Then
                ' False keeps the response alive, so the base Page_Load below still runs.
                Response.Redirect(returnURL + "&cr=1", False)
            Else
                Response.Redirect(returnURL + "?cr=1", False)
            End If
        Catch ex As Exception
            Response.Redirect(Me.Request.ApplicationPath + "?cr=1", False)
        End Try
        MyBase.Page_Load(sender, e)
    End Sub

End Class
