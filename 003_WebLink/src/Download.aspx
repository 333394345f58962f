<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Download" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title></title>
    <%= GetStyleSheetDeclaration() %>
</head>
<body class="DownloadPage">
    <form id="form1" runat="server">
    </form>
</body>
</html>
