<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.EmailDocumentSuccess" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <%= GetStyleSheetDeclaration() %>
</head>
<body class="EmailPage">
    <form id="form1" runat="server">
        <div class="EmailContainer">
            <div class="EmailReturn">
                <asp:HyperLink ID="ReturnLink" runat="server" />
            </div>
            <h1 class="EmailHeader">
                <asp:Label ID="HeaderLbl1" runat="server" />
                <asp:Label ID="HeaderLbl2" runat="server" />
            </h1>
            <div id="EmailSent" runat="server" class="EmailSent" style="display: none">
                <asp:Literal ID="SuccessLine" runat="server" />
            </div>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
    </form>
</body>
</html>
