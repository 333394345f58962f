<%@ WebHandler Language="C#" Class="Obnevio.WebLink.JavascriptStrings" %>
