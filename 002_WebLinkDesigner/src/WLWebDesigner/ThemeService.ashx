<%@ WebHandler Language="C#" Class="WLWebDesigner.ThemeService" %>
