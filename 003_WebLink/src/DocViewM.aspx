<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.DocViewM" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head id="HEAD1" runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="DocViewPage DocViewMobile">
    <form id="Form1" runat="server">
        <div class="Masthead">
            <wl:NavigationControl ID="NavigationControl" runat="server" />
            <div id="TopRightLinks" runat="server" class="TopRightLinks">
                <a id="PrefsLink" runat="server" href="MyWebLink.aspx"></a>
                <wl:HelpLink ID="HelpLink" runat="server" />
                <a id="AboutLink" runat="server" href="About.aspx"></a>
                <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
            </div>
        </div>
        <div class="BreadcrumbBar">
            <div id="DocumentNameDiv" runat="server" class="DocumentName"></div>
            <div id="BreadcrumbMobileDiv" runat="server" class="BreadcrumbMobile">
                <label for="MobileBreadCrumb"><%= m_strings.GetString("STR_MOBILE_BREADCRUMB_LBL") %></label>
                <asp:DropDownList ID="MobileBreadCrumb" runat="server" />
            </div>
            <wl:BreadcrumbNavigation8 ID="TheBreadcrumbNavigation" runat="server" />
        </div>
        <div class="DocumentToolbar">
            <wl:PageNumberToolbar8 ID="ThePageNumberToolbar" runat="server" />
            <img id="PagerSeparator" runat="server" class="ToolbarSeparator" alt="" />
            <wl:ElectFileLink8 ID="TheElectFileLink" runat="server" />
            <wl:MediaStreamLink ID="TheMediaStreamLink" runat="server" />
            <wl:PdfDialog8 ID="PdfDialog" runat="server" />
            <img id="ExportSeparator" runat="server" class="ToolbarSeparator" alt="" />
            <a id="SendEmailLink" runat="server" class="DocumentRightPanelToolbarLink"><span id="SendEmailButton" runat="server" class="SendEmailButton"></span></a>
            <img id="FullScreenSeparator" runat="server" class="ToolbarSeparator" alt="" />
            <span id="FullScreenButton" runat="server" class="FullScreenButton"></span>
            <span id="NormalScreenButton" runat="server" class="NormalScreenButton"></span>
            <div id="RightToolbar" runat="server" class="RightToolbar">
                <a id="ZoomOutLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="ZoomOutButton" runat="server" class="ZoomOutButton"></span></a>
                <select id="ZoomDropDown" runat="server" class="ZoomDropDown"></select>
                <a id="ZoomInLink" runat="server" href="#" class="DocumentRightPanelToolbarLink"><span id="ZoomInButton" runat="server" class="ZoomInButton"></span></a>
                <img id="Img2" runat="server" class="ToolbarSeparator" alt="" />
                <asp:CheckBox ID="ShowAnnotationsCheck" runat="server" AutoPostBack="true" CssClass="ShowAnnotations" />
                <img id="Img1" runat="server" class="ToolbarSeparator" alt="" />
            </div>
        </div>
        <div class="DocumentDisplay">
            <wl:ImageDisplay8M ID="TheImageDisplay" runat="server" />
            <wl:TextDisplay ID="TheTextDisplay" runat="server" />
        </div>
        <div class="DocumentToolbar DocumentToolbarBottom">
            <wl:PageNumberToolbar8 ID="ThePageNumberToolbarBottom" runat="server" />
            <span id="FullScreenButton2" runat="server" class="FullScreenButton"></span>
            <span id="NormalScreenButton2" runat="server" class="NormalScreenButton"></span>
        </div>
        <div class="DocumentInfo">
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
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
    </form>
</body>
</html>
