<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.CustomSearch9" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="CustomSearchPage">
    <form id="form1" runat="server">
        <wl:SearchRssLink ID="TheSearchRssLink" runat="server" />
        <div class="Masthead">
            <wl:NavigationControl ID="NavigationControl" runat="server" />
            <div id="TopRightLinks" runat="server" class="TopRightLinks">
                <a id="PrefsLink" runat="server" href="MyWebLink.aspx"></a>
                <wl:HelpLink ID="HelpLink" HelpId="CustomSearch" runat="server" />
                <a id="AboutLink" runat="server" href="About.aspx"></a>
                <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
            </div>
        </div>
        <div class="CustomSearchContent">
            <div id="SearchDescriptionDiv" runat="server" class="SearchDescription"></div>
            <wl:CustomSearch ID="CustomSearch" runat="server" />
            <div id="SearchResultsDiv" runat="server" class="SearchResults">
                <wl:SearchResultsBrowser8 ID="SearchResults" runat="server" />
                <wl:SearchResultsBrowser ID="TheSearchResultsBrowserGrid" runat="server" />
            </div>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
    </form>
</body>
</html>
