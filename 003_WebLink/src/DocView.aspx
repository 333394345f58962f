<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.DocView9" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head id="HEAD1" runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="DocViewPage">
    <form id="Form1" runat="server">
        <div class="DocView <%= BrowseIdentifierClasses %><%= HasPages() ? "" : " NoPages" %>">
            <div class="Masthead">
                <wl:NavigationControl ID="NavigationControl" runat="server" />
                <div id="TopRightLinks" runat="server" class="TopRightLinks">
                    <a id="PrefsLink" runat="server" href="MyWebLink.aspx"></a>
                    <wl:HelpLink ID="HelpLink" HelpId="DocView" runat="server" />
                    <a id="AboutLink" runat="server" href="About.aspx"></a>
                    <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
                </div>
            </div>
            <div class="BreadcrumbBar">
                <div id="DocumentNameDiv" runat="server" class="DocumentName"></div>
                <wl:BreadcrumbNavigation8 ID="TheBreadcrumbNavigation" runat="server" />
            </div>
            <div class="DocumentLeftPanel">
                <div class="DocumentTabs">
                    <span id="MetadataTab" runat="server" class="DocumentTab"><%= m_strings.GetString("STR_METADATA") %></span>
                    <span id="ThumbnailsTab" runat="server" class="DocumentTab"><%= m_strings.GetString("STR_THUMBNAILS") %></span>
                    <span id="AnnotationsTab" runat="server" class="DocumentTab"><%= m_strings.GetString("STR_ANNOTATIONS") %></span>
                </div>
                <div class="MetadataPane">
                    <wl:FieldDisplay8 ID="TheFieldDisplay" runat="server" />
                    <wl:TagDisplay8 ID="TheTagDisplay" runat="server" />
                    <wl:RelationshipDisplay8 ID="TheRelationshipDisplay" runat="server" />
                    <wl:VersionDisplay8 ID="TheVersionDisplay" runat="server" />
                </div>
                <div class="ThumbnailsPane">
                    <wl:ThumbDisplay8 ID="TheThumbDisplay" runat="server" />
                </div>
                <div class="AnnotationsPane">
                    <wl:AnnotationsDisplay ID="TheAnnotationsDisplay" runat="server" />
                    <wl:StickyNoteDisplay ID="TheStickyNoteDisplay" runat="server" />
                </div>
                <div id="PoweredByText" runat="server" class="PoweredBy"></div>
            </div>
            <div class="DocumentRightPanel">
                <div class="DocumentRightPanelToolbar">
                    <wl:PageNumberToolbar8 ID="ThePageNumberToolbar" runat="server" />
                    <span id="PagerSeparator" runat="server" class="ToolbarSeparator"></span>
                    <wl:PdfDialog8 ID="PdfDialog" runat="server" />
                    <span id="PdfSeparator" runat="server" class="ToolbarSeparator"></span>
                    <a id="SendEmailLink" runat="server" class="DocumentRightPanelToolbarLink"><span id="SendEmailButton" runat="server" class="SendEmailButton"></span></a>
                    <wl:ElectFileLink8 ID="TheElectFileLink" runat="server" />
                    <span id="ExportSeparator" runat="server" class="ToolbarSeparator"></span>
                    <wl:MediaStreamLink ID="TheMediaStreamLink" runat="server" />
                    <a id="PanLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="PanIconWrapper" runat="server" class="IconWrapper"><span id="PanButton" runat="server" class="PanButton"></span></span></a>
                    <a id="ZoomLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="PanZoomIconWrapper" runat="server" class="IconWrapper"><span id="ZoomButton" runat="server" class="ZoomButton"></span></span></a>
                    <span id="CursorSeparator" runat="server" class="ToolbarSeparator"></span>
                    <a id="ZoomInLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="ZoomInButton" runat="server" class="ZoomInButton"></span></a>
                    <a id="ZoomOutLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="ZoomOutButton" runat="server" class="ZoomOutButton"></span></a>
                    <span id="ZoomSetsSeparator" runat="server" class="ToolbarSeparator"></span>
                    <a id="ZoomPageFitLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="ZoomPageFitButton" runat="server" class="ZoomPageFitButton"></span></a>
                    <a id="ZoomWidthFitLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="ZoomWidthFitButton" runat="server" class="ZoomWidthFitButton"></span></a>
                    <span id="ZoomSeparator" runat="server" class="ToolbarSeparator"></span>
                    <span id="ShowAnnotationsCheckWrapper" runat="server" class="ShowAnnotations"><asp:CheckBox ID="ShowAnnotationsCheck" runat="server" AutoPostBack="true" /></span>
                    <span id="AnnotationsSeparator" runat="server" class="ToolbarSeparator"></span>
                    <a id="ViewImageLink" runat="server" href="#" class="DocumentRightPanelToolbarLink TextButton"></a>
                    <a id="ViewTextLink" runat="server" href="#" class="DocumentRightPanelToolbarLink TextButton"></a>
                    <span id="TextImageSeparator" runat="server" class="ToolbarSeparator"></span>
                    <a id="FullScreenLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="FullScreenButton" runat="server" class="FullScreenButton"></span></a>
                    <a id="NormalScreenLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="NormalScreenButton" runat="server" class="NormalScreenButton"></span></a>
                </div>
                <div class="DocumentDisplay">
                    <wl:ImageDisplay8 ID="TheImageDisplay" runat="server" />
                    <wl:TextDisplay ID="TheTextDisplay" runat="server" />
                </div>
            </div>
        </div>
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
    </form>
</body>
</html>
