Imports System.Web.HttpContext
Imports System.Web.UI
Imports WebLinkControls.WLConnectionManager
Imports System.Diagnostics
Imports System.Reflection


Public Class About
    Inherits Connected

    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'We're adding a reference to default.css to the head of this page so we can use the same style sheet
        Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration()))
        ' Binding the header resolves any data-binding expressions in the header controls,
        ' including the style sheet literal just added.
        Page.Header.DataBind()

        ' The strings must be loaded here, before any of the GetString calls below.
        m_strings = New WebLinkControls.Internationalizer
        m_strings.LoadStrings()

        ' The helper is built only when none exists yet. A missing or empty "preview" query value
        ' selects the standard constructor; any other value is passed to the preview overload.
        If m_customizationHelper Is Nothing Then
            Dim previewQueryString As String = Request.QueryString("preview")
            Dim accountId = GetAccountId(m_Conn.Name)
            If String.IsNullOrEmpty(previewQueryString) Then
                m_customizationHelper = New WLConfigUtility.CustomizationHelper(accountId, WLConfigUtility.WLConfigHelper.UseWebStorage, "")
            Else
                m_customizationHelper = New WLConfigUtility.CustomizationHelper(accountId, previewQueryString, WLConfigUtility.WLConfigHelper.UseWebStorage, "")
            End If
        End If

        'Set the fileversion of the product.
        Dim oFileVer As FileVersionInfo
        ' This reads the file version of the running assembly's file on disk, not its assembly
        ' version.
        oFileVer = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location)
        Line0.InnerHtml = String.Format(m_strings.GetString("STR_WEBLINK_VERSION_FORMATTER"), oFileVer.FileVersion)
        Line1.InnerHtml = m_strings.GetString("STR_WEBLINK_COPYRIGHT")
        Line2.InnerHtml = m_strings.GetString("STR_COPYRIGHT_TORRIVEL")
        Title = m_strings.GetString("STR_ABOUT_TITLE")
        ' The registration line is blank when there is no connection or in cloud mode. Otherwise
        ' the company comes from the session's connection manager.
        If IsNothing(m_Conn) Or CloudMode Then
            Line3.InnerHtml = String.Empty
        Else
            Dim connectionManager As WebLinkControls.WLConnectionManager = WebLinkControls.WLConnectionManager.GetConnectionManager(Session)
            Line3.InnerHtml = String.Format(m_strings.GetString("STR_REGISTERED_TO"), connectionManager.RegisteredCompany)
        End If

        ' Line4 is set only outside cloud mode and when the license has an expiration date.
        If Not CloudMode And Not String.IsNullOrEmpty(GetExpirationDate) Then
            Line4.InnerHtml = "<em>" & m_strings.GetString("LICENSE_EXPIRES_PROMPT") & ":</em> " & GetExpirationDate
        End If

        ' The base handler runs after every label has been filled.
        MyBase.Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Returns the path unchanged.
    ''' </summary>
    Protected Function GetImagePath(ByVal originalPath As String) As String
        Return originalPath
    End Function

    ''' <summary>
    ''' Returns an empty string when the license has no expiration date. Otherwise CStr formats the
    ''' date with the current culture.
    ''' </summary>
    Protected ReadOnly Property GetExpirationDate As String
        Get
            If WebLinkCommon.License.LicenseInfo.ExpirationDate.HasValue Then
                Return CStr(WebLinkCommon.License.LicenseInfo.ExpirationDate.Value)
            Else
                Return ""
            End If
        End Get
    End Property

End Class
