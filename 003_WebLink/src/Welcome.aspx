<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Welcome9" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="WelcomePage">
    <form id="form1" runat="server">
        <div class="Masthead">
            <img id="WelcomeIcon" runat="server" class="WelcomeIcon" alt="" />
            <wl:NavigationControl ID="NavigationControl" runat="server" />
            <div id="TopRightLinks" runat="server" class="TopRightLinks">
                <a id="PrefsLink" runat="server" href="MyWebLink.aspx"></a>
                <% HelpLink10.HRef = h; %><a id="HelpLink10" runat="server" target="_blank"></a>
                <a id="AboutLink" runat="server" href="About.aspx"></a>
                <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
            </div>
        </div>
        <div id="WelcomePageMainContent" runat="server" class="WelcomePageMainContent">
            <img id="WelcomeBanner" runat="server" class="WelcomeBanner" alt="" />
            <h1 class="WelcomeTitle"><%= WelcomeTitleStr %></h1>
            <div class="WelcomeText"><%= WelcomeTextStr %></div>
            <div id="SearchFormDiv" runat="server" class="WelcomeSearch">
                <wl:SearchForm8 ID="Search" runat="server" />
            </div>
            <div id="SearchResultsDiv" runat="server" class="WelcomeSearchResults">
                <wl:SearchResultsBrowser8 ID="TheSearchResults" runat="server" />
                <wl:SearchResultsBrowser ID="TheSearchResultsBrowserGrid" runat="server" />
            </div>
            <div class="WelcomeBookmarks">
                <wl:Bookmarks ID="Bookmarks" runat="server" />
            </div>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
        <!-- <%= OSBit %>-bit OS, <%= RunningBit %>-bit process -->
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
    </form>
</body>
</html>
