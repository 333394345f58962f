<%@ Application Language="C#" Inherits="WebLink.Global" %>
