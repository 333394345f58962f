<%@ Page Language="C#" AutoEventWireup="true" Inherits="WLWebDesigner.Index" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta http-equiv="X-UA-Compatible" content="IE=edge" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <title><%= HttpUtility.HtmlEncode(PageTitle) %></title>
    <script src="<%= GetStaticResourceURL("JavascriptStrings.ashx") %>" nonce="<%= PageNonce %>"></script>
    <script nonce="<%= PageNonce %>">
        window.loginInfos = <%= LoginInfosJson %>;
    </script>
    <%= AppPickerScriptDeclaration %>
</head>
<body id="designerPage" runat="server">
    <div id="designerApp">
        <h1><%= HttpUtility.HtmlEncode(PageTitle) %></h1>
    </div>
</body>
</html>
