<%@ WebHandler Language="C#" Class="WLWebDesigner.NavigationService" %>
