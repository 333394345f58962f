<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.ExportReason" %>
<div id="key" runat="server"></div>
