<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Calender8" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <%= GetStyleSheetDeclaration() %>
</head>
<body class="CalendarPage">
    <form id="form1" runat="server">
        <div class="CalendarSelectors">
            <asp:Label ID="LblMonth" runat="server" AssociatedControlID="dropDownMonth" />
            <asp:DropDownList ID="dropDownMonth" runat="server" AutoPostBack="true" />
            <asp:Label ID="LblYear" runat="server" AssociatedControlID="dropDownYear" />
            <asp:DropDownList ID="dropDownYear" runat="server" AutoPostBack="true" />
        </div>
        <asp:Calendar ID="myCalendar" runat="server" CssClass="Calendar" />
    </form>
</body>
</html>
