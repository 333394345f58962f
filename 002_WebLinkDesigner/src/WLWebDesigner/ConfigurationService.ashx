<%@ WebHandler Language="C#" Class="WLWebDesigner.ConfigurationService" %>
