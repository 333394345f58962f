' Base page that sets up each request's text and culture. Before Init it loads the localized
' strings, and at Init it makes the response expire at once and puts a Gregorian calendar on
' Arabic cultures. Derived pages build their stylesheet links from the theme, an optional preview
' key and a custom stylesheet, and can read the cloud connection and the DBID query value.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports WebLinkControls
Imports WLConfigUtility
Imports System.Globalization

Public Class InternationalizedPage
    Inherits WebLinkPage

#Region " Private Variables "
    Protected WalkMeScript As String = ""
    Protected WalkMeScriptDeclaration As String = ""
    Protected m_customizationHelper As WLConfigUtility.CustomizationHelper
    Protected m_strings As WebLinkControls.Internationalizer
    ''' <summary>
    ''' Chunk size in bytes, 1024 × 1024.
    ''' </summary>
    Protected ELECT_FILE_CHUNK As Integer = 1048576 '1 MB
#End Region

#Region " Functions "
    ''' <summary>
    ''' Asserts that the Thread is using Gregorian Calendar.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' An Expires of 0 minutes marks the page as already expired, so browsers fetch it again.
        Response.Expires = 0

        If System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag.StartsWith("ar", StringComparison.InvariantCultureIgnoreCase) Then
            ' must set a culture that is not UserCalendar
            Dim newCulture As New System.Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag)
            newCulture.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
            System.Threading.Thread.CurrentThread.CurrentCulture = newCulture
        End If
    End Sub

    ''' <summary>
    ''' Gets the PreviewKey from the QueryString to override the default ThemeName
    ''' </summary>
    ''' <returns>The PreviewKey</returns>
    Protected Function GetPreviewKey() As String
        ' When dest is present, the key comes only from the query inside it, and a preview value
        ' on the outer query is ignored. For example dest=Browse.aspx%3Fid%3D5%26preview%3Dabc
        ' unescapes to Browse.aspx?id=5&preview=abc and gives abc. A dest without ? is parsed
        ' whole as a query.
        Dim previewKey As String = String.Empty

        Dim destination As String = Request.QueryString("dest")
        If Not String.IsNullOrEmpty(destination) Then
            destination = System.Uri.UnescapeDataString(destination)
            Dim start As Integer = destination.IndexOf("?")
            Dim destinationQueryString As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(If(start >= 0, destination.Substring(start), destination))
            If Not String.IsNullOrEmpty(destinationQueryString("preview")) Then
                previewKey = destinationQueryString("preview")
            End If
        Else
            previewKey = Request.QueryString("preview")
        End If

        Return previewKey
    End Function


    Public Overridable Function GetStyleSheetDeclaration() As String
        Dim previewKey As String = GetPreviewKey()
        Dim CustomizationHelper As WLConfigUtility.CustomizationHelper = New WLConfigUtility.CustomizationHelper("", False, WLConfigHelper.GetVirtualDirectoryName())
        Dim CssDeclaration As String = ThemeHelper.GetStyleSheet(previewKey, CustomizationHelper)
        ' The custom link is appended after the theme's, so its rules come later in the page.
        CssDeclaration = TryGetCustomStyleSheet(CssDeclaration, CustomizationHelper)

        Return CssDeclaration
    End Function

    Public Function TryGetCustomStyleSheet(ByVal cssDeclaration As String, ByVal customizationHelper As WLConfigUtility.CustomizationHelper) As String
        Dim CustomCssDeclaration As String = "<link href=""{0}"" type=""text/css"" rel=""stylesheet"" >"
        Dim cssUrl As String = ""
        Try
            cssUrl = customizationHelper.GetWebLinkStylesCssSrc()
            ' A link is added only for a non-empty URL that starts with http or whose local custom
            ' file exists; on any error the declaration is returned unchanged.
            If Not String.IsNullOrEmpty(cssUrl) AndAlso (cssUrl.StartsWith("http") Or System.IO.File.Exists(customizationHelper.GetCustomCssLocalPath())) Then
                Dim styles As String = String.Format(CustomCssDeclaration, cssUrl)
                cssDeclaration = cssDeclaration + styles
            End If
        Catch ex As Exception
            Logger.WriteLogEntry("Error creating CustomizationHelper", WLLogLevel.Normal)
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try
        Return cssDeclaration
    End Function

    Private Sub Page_PreInit(sender As Object, e As System.EventArgs) Handles MyBase.PreInit
        ' PreInit runs before Init, so the strings are ready for every later page event.
        m_strings = New WebLinkControls.Internationalizer()
        m_strings.LoadStrings()
    End Sub
    ''' <param name="originalPath">The path to the theme.</param>
    ''' <returns>The path to the theme files.</returns>
    Protected Function GetImagePath(originalPath As String) As String
        Return originalPath
    End Function

    ''' <summary>
    ''' The session's connection for this request in cloud mode, else Nothing. A failure to get it is logged.
    ''' </summary>
    Protected Function GetCloudConnection() As WebLinkControls.WLConnection
        ' Outside cloud mode, or when the session has no connection manager, no connection is
        ' looked up.
        If WebLinkControls.WLConnectionManager.CloudMode AndAlso WebLinkControls.WLSession.GetSessionObject(Session).ConnectionManager IsNot Nothing Then
            Try
                Return WebLinkControls.WLConnectionManager.GetConnectionHelper(Session, Request, True)
            Catch ex As Exception
                WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.ERROR)
            End Try
        End If
        Return Nothing
    End Function

    Public Function GetCurrentDBID() As String
        If Not String.IsNullOrEmpty(Request.QueryString("DBID")) Then
            Return Request.QueryString("DBID")
        Else
            Return String.Empty
        End If
    End Function
#End Region
End Class
