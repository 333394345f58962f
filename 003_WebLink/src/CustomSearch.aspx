<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.CustomSearch" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <title></title>
    <%= GetStyleSheetDeclaration() %>
</head>
<body id="customPage" runat="server">
    <form runat="server">
        <div class="CustomSearchApp"></div>
        <script type="application/json" id="PageParams" nonce="<%= PageNonce %>"><%= Str_JSON %></script>
        <wl:MediaDisplay ID="mediaDisplay" runat="server" />
    </form>
</body>
</html>
