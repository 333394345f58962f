<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Browse9" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="BrowsePage">
    <form id="Form1" runat="server">
        <wl:FolderRssLink ID="TheFolderRssLink" runat="server" />
        <div class="Masthead">
            <wl:NavigationControl ID="NavigationControl" runat="server" />
            <div class="QuickSearch">
                <wl:DocBrowserSearch ID="DocBrowseSearch" runat="server" />
            </div>
            <div id="TopRightLinks" runat="server" class="TopRightLinks">
                <a id="PrefsLink" runat="server" href="MyWebLink.aspx"></a>
                <wl:HelpLink ID="HelpLink" runat="server" />
                <a id="AboutLink" runat="server" href="About.aspx"></a>
                <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
            </div>
        </div>
        <div class="BreadcrumbBar">
            <div class="BreadcrumbContainer">
                <wl:BreadcrumbNavigation8 ID="FolderBreadcrumbNavigation" runat="server" />
            </div>
        </div>
        <div class="BrowseContent">
            <div class="BrowseMetadata">
                <wl:FolderMetadata ID="TheFolderMetadata" runat="server" />
            </div>
            <div class="BrowseListing">
                <wl:DocumentBrowser ID="TheDocumentBrowser" runat="server" />
            </div>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
        <wl:CrawlerPreRender ID="CrawlerPreRender" runat="server" CurrentPage="Browse" />
        <asp:Literal ID="ErrorScript" runat="server" />
        <asp:Literal ID="ResizeBreadcrumbScript" runat="server" />
        <asp:Literal ID="ActivateTooltipsScript" runat="server" />
    </form>
</body>
</html>
