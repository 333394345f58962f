<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.About" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
</head>
<body class="AboutPage">
    <form id="form1" runat="server">
        <div class="AboutContainer">
            <div id="Line0" runat="server" class="AboutLine AboutVersion"></div>
            <div id="Line1" runat="server" class="AboutLine"></div>
            <div id="Line2" runat="server" class="AboutLine"></div>
            <div id="Line3" runat="server" class="AboutLine"></div>
            <div id="Line4" runat="server" class="AboutLine"></div>
        </div>
    </form>
</body>
</html>
