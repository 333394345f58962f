<%@ WebHandler Language="C#" Class="WLWebDesigner.HttpHandlers.RepositoryService" %>
