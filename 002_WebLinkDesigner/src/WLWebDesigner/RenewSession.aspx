<%@ Page Language="C#" AutoEventWireup="true" EnableSessionState="True" Inherits="WLWebDesigner.RenewSession" %>
