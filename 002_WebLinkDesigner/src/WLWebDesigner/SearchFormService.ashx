<%@ WebHandler Language="C#" Class="WLWebDesigner.SearchFormService" %>
