<%@ WebHandler Language="C#" Class="WLWebDesigner.UserSettingsService" %>
