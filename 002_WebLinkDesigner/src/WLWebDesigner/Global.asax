<%@ Application Language="C#" Inherits="WLWebDesigner.Global" %>
