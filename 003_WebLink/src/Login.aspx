<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Login" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <title><%= m_strings.GetString("STR_WEBLINK_LOGIN") %></title>
    <%= GetStyleSheetDeclaration() %>
</head>
<body class="LoginPage">
    <form id="Form1" runat="server">
        <div class="LoginContainer">
            <wl:LoginInterface8 ID="TheLoginInterface" runat="server" />
            <div class="LoginButtonRow">
                <input id="LoginButton" runat="server" type="submit" class="btn LoginButton" />
            </div>
            <div class="RegisteredTo">
                <%= m_strings.GetString("THIS_COPY_IS_REGISTERED_TO_PROMPT") %> <%= HttpUtility.HtmlEncode(GetRegisteredCompany) %>
            </div>
        </div>
    </form>
</body>
</html>
