' Base page that creates a random nonce for each instance and uses it in the
' Content-Security-Policy header on load. On init it chooses the cloud or on-premises help URL,
' and on unload it ends crawler connections and sessions on pages other than login pages.
' Page_Load has no Handles clause, so it runs only when a derived page calls it.
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.UI
Imports WebLinkControls

Public Class WebLinkPage
    Inherits Page

    Protected ReadOnly PageNonce As String = ""
    Protected h As String = ""
    Private isCrawler As Boolean = False
    Private ReadOnly CloudHelpUrl As String = "https://help.example/publicportal/welcome.htm"
    Private ReadOnly OnPremHelpUrl As String = "https://help.example/documentation/11/userguide/en-us/Default.htm#../Subsystems/WebLink/Content/Introduction.htm"

    Public Sub New()
        ' The upper bound is 20, so the array holds 21 random bytes, which encode to 28 Base64
        ' characters.
        Dim nonce(20) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(nonce)
            PageNonce = HttpUtility.HtmlAttributeEncode(Convert.ToBase64String(nonce))
        End Using
    End Sub

    Protected Overridable Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Removing the header first leaves exactly one policy header instead of stacking
        ' duplicates.
        Response.Headers.Remove("Content-Security-Policy")
        Response.Headers.Add("Content-Security-Policy", WebLinkCommon.ContentSecurityPolicy.GenerateCSPHeaders(CType(WLConfigUtility.ConfigurationData.LocalConfiguration, WLConfigUtility.IConfigurationData).GlobalSettings.UseSecurityHeaders, PageNonce))
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        isCrawler = Request.Browser.Crawler
        h = OnPremHelpUrl
        If WLConnectionManager.CloudMode Then
            h = CloudHelpUrl
        End If
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        ' Crawler visits to pages other than login pages do not keep their connection or session.
        If isCrawler AndAlso Not Me.GetType().Name.Contains("Login") Then
            Try
                Dim currentRequest As System.Web.HttpRequest = Nothing
                Try
                    ' Reading Request can throw outside a request context; the helper then
                    ' receives Nothing.
                    currentRequest = Request
                Catch ex As Exception
                End Try
                Dim connHelper As WLConnection = WLConnectionManager.GetConnectionHelper(Session, currentRequest, True)
                If Not IsNothing(connHelper) Then
                    connHelper.TerminateConnection()
                End If
            Catch ex As Exception
            End Try
            ' The outer empty catch lets the session be abandoned even if terminating the
            ' connection fails.
            Session.Abandon()
        End If
    End Sub

    Public Function GetStaticResourceURL(ByVal path As Object) As String
        Return WebLinkCommon.WLVersion.GetStaticResourceURL(CStr(path))
    End Function
End Class
