<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink._Error" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <%# GetStyleSheetDeclaration() %>
</head>
<body class="ErrorPage">
    <div class="ErrorContainer">
        <h1 id="ErrorMsg" runat="server" class="ErrorMsg"></h1>
        <p id="ErrorMsg2" runat="server" class="ErrorMsg2"></p>
        <div id="BackToWelcomeDiv" runat="server" class="BackToWelcome">
            <a href="Welcome.aspx?<%= HttpUtility.HtmlAttributeEncode(dbRepoParam) %>"><%= m_strings.GetString("STR_ERROR_BACK_TO_WELCOME") %></a>
        </div>
        <div id="SignOutDiv" runat="server" visible="false" class="SignOut">
            <a href="<%= HttpUtility.HtmlAttributeEncode(GetSignoutUrl()) %>"><%= m_strings.GetString("STR_LOGOUT") %></a>
        </div>
    </div>
</body>
</html>
