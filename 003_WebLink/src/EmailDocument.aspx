<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.EmailDocument" %>
<%@ Register TagPrefix="sp" Namespace="SharpPieces.Web.Controls" Assembly="SharpPieces.Web.Controls" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <%= GetStyleSheetDeclaration() %>
</head>
<body class="EmailPage">
    <form id="form1" runat="server">
        <div class="EmailContainer">
            <div class="EmailReturn">
                <asp:HyperLink ID="ReturnLink" runat="server" />
            </div>
            <h1 class="EmailHeader">
                <asp:Label ID="HeaderLbl1" runat="server" />
                <asp:Label ID="HeaderLbl2" runat="server" />
            </h1>
            <div id="EmailBody" runat="server" class="EmailBody">
                <div class="EmailRow">
                    <label for="EmailTo"><%= m_strings.GetString("STR_EMAIL_TO") %></label>
                    <asp:Label ID="ToInvalidMsg" runat="server" CssClass="ErrorText" style="display: none" />
                    <asp:TextBox ID="EmailTo" runat="server" CssClass="EmailInput" />
                </div>
                <div class="EmailRow">
                    <label for="EmailName"><%= m_strings.GetString("STR_YOUR_NAME") %></label>
                    <asp:Label ID="NameInvalidMsg" runat="server" CssClass="ErrorText" style="display: none" />
                    <asp:TextBox ID="EmailName" runat="server" CssClass="EmailInput" />
                </div>
                <div class="EmailRow">
                    <label for="EmailAddress"><%= m_strings.GetString("STR_YOUR_EMAIL") %></label>
                    <asp:TextBox ID="EmailAddress" runat="server" CssClass="EmailInput" />
                </div>
                <div class="EmailRow">
                    <label for="EmailMessage"><%= m_strings.GetString("STR_MESSAGE_PROMPT") %></label>
                    <asp:TextBox ID="EmailMessage" runat="server" CssClass="EmailInput" TextMode="MultiLine" Rows="6" />
                </div>
                <div id="CaptchaSection" runat="server" class="CaptchaSection">
                    <asp:Label ID="CaptchaFailMsg" runat="server" CssClass="ErrorText" style="display: none" />
                    <sp:CaptchaImage ID="CaptchaImage2" runat="server" />
                    <asp:ImageButton ID="ResetButton" runat="server" CssClass="CaptchaReset" CausesValidation="false" />
                    <label for="UserResponse"><%= m_strings.GetString("STR_CAPTCHA_PROMPT") %></label>
                    <asp:TextBox ID="UserResponse" runat="server" CssClass="EmailInput" autocomplete="off" />
                </div>
            </div>
            <div id="SubmitSection" runat="server" class="SubmitSection">
                <asp:Button ID="Submit" runat="server" CssClass="btn" />
            </div>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
    </form>
</body>
</html>
