<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Search" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="SearchPage">
    <form id="Form1" runat="server">
        <wl:SearchRssLink ID="TheSearchRssLink" runat="server" />
        <div class="Masthead">
            <wl:NavigationControl ID="NavigationControl" runat="server" />
            <div id="SearchFormDiv" runat="server" class="QuickSearch">
                <wl:DocBrowserSearch ID="QuickSearch" runat="server" />
            </div>
            <div id="TopRightLinks" runat="server" class="TopRightLinks">
                <a id="PrefsLink" runat="server" href="MyWebLink.aspx"></a>
                <wl:HelpLink ID="HelpLink" HelpId="Search" runat="server" />
                <a id="AboutLink" runat="server" href="About.aspx"></a>
                <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
            </div>
        </div>
        <div id="TheLeftPanel" runat="server" class="LeftPanel">
            <wl:SearchForm ID="TheSearchForm" runat="server" />
            <div class="SearchButtons">
                <input id="RunButton" runat="server" type="button" class="btn" />
                <input id="ResetButton" runat="server" type="button" class="btn" />
            </div>
            <%-- Enter in a criterion of the form (SearchForm's key handler) runs the search as the Search button does. --%>
            <script type="text/javascript">function OnExecuteSearch() { document.getElementById("RunButton").click(); }</script>
        </div>
        <div class="SearchResultsPanel">
            <div id="NoSearchRunDiv" runat="server" class="NoSearchRun">
                <h2 id="NoResultsYet" runat="server"></h2>
                <p id="NoResultsYetExplanation" runat="server"></p>
            </div>
            <wl:SearchResultsBrowser8 ID="TheSearchResultsBrowser" runat="server" />
            <wl:SearchResultsBrowser ID="TheSearchResultsBrowserGrid" runat="server" />
            <table class="ContextListTable">
                <tr id="ContextListRow" runat="server"><td runat="server"><wl:ContextList ID="TheContextList" runat="server" /></td></tr>
            </table>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
        <asp:Literal ID="errScript" runat="server" />
        <asp:Literal ID="ErrorControl" runat="server" />
    </form>
</body>
</html>
