<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.InternationalizedPage" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%= HttpUtility.HtmlEncode(m_strings.GetString("STR_BROWSER_NOT_SUPPORTED_TITLE")) %></title>
</head>
<body>
    <h1><%= HttpUtility.HtmlEncode(m_strings.GetString("STR_BROWSER_NOT_SUPPORTED_TITLE")) %></h1>
    <p><%= HttpUtility.HtmlEncode(m_strings.GetString("STR_BROWSER_NOT_SUPPORTED")) %></p>
    <p><%= HttpUtility.HtmlEncode(m_strings.GetString("STR_USE_MODERN_BROWSER_MESSAGE")) %></p>
</body>
</html>
