<%@ Page Language="C#" AutoEventWireup="true" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<script runat="server">
    // The PDF dialog opens this page for the export job of its key (PDFTransition.aspx?Key=); the redirector reads the
    // key as it loads.
    protected void Page_Init(object sender, EventArgs e)
    {
        ThePDFRedirector.Key = Request.QueryString["Key"];
    }
</script>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title></title>
</head>
<body>
    <wl:PDFRedirector ID="ThePDFRedirector" runat="server" />
</body>
</html>
