<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.MyWebLink" %>
<%@ Register TagPrefix="wl" Namespace="WebLinkControls" Assembly="WebLinkControls" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
</head>
<body class="MyWebLinkPage">
    <form id="Form1" runat="server">
        <div class="Masthead">
            <wl:NavigationControl ID="NavigationControl" runat="server" />
            <div id="TopRightLinks" runat="server" class="TopRightLinks">
                <span id="BackToDocumentLinkSpan" runat="server" class="BackToDocument"><a id="BackToDocumentLink" runat="server" href="DocView.aspx"></a></span>
                <a id="HelpLink10" runat="server" target="_blank"></a>
                <a id="AboutLink" runat="server" href="About.aspx"></a>
                <a id="LogoffLink" runat="server" href="Login.aspx?showlogin=yes"></a>
            </div>
        </div>
        <div class="MyWebLinkContent">
            <h1 id="MyWebLinkLabel" runat="server" class="MyWebLinkLabel"></h1>
            <ul class="OptionsList">
                <li id="OptionItemC" style="<%= OptionCStyle %>"><a id="OptionLinkC" href="#"><%= m_strings.GetString("STR_CONNECTION") %></a></li>
                <li id="OptionItemB" style="<%= OptionBStyle %>"><a id="OptionLinkB" href="#"><%= m_strings.GetString("STR_BROWSE_OPTIONS") %></a></li>
                <li id="OptionItemS" style="<%= OptionSStyle %>"><a id="OptionLinkS" href="#"><%= m_strings.GetString("STR_SEARCH_OPTIONS") %></a></li>
                <li id="OptionItemD" style="<%= OptionDStyle %>"><a id="OptionLinkD" href="#"><%= m_strings.GetString("STR_DOCUMENT_VIEW_PREFERENCES") %></a></li>
                <li id="OptionItemL" style="<%= OptionLStyle %>"><a id="OptionLinkL" href="#"><span id="LangOptionsLabel" runat="server"><%= m_strings.GetString("STR_LANGUAGE_OPTIONS") %></span></a></li>
                <li id="OptionItemR" style="<%= OptionRStyle %>"><a id="OptionLinkR" href="#"><%= m_strings.GetString("STR_RESET") %></a></li>
            </ul>
            <div class="OptionsSections">
                <div id="ConnectionInfo" runat="server" class="OptionsSection SectionC" style="display: inline">
                    <h2 id="ConnectionInfoLabel" runat="server"></h2>
                    <div id="LoginInfo" runat="server" class="LoginInfo"></div>
                    <div id="PasswordError" runat="server" class="ErrorText"></div>
                    <div id="PasswordSuccess" runat="server" class="SuccessText"></div>
                    <asp:Button ID="ChangePasswordBtn" runat="server" />
                    <div id="InputPasswordDiv" runat="server" class="InputPassword">
                        <h3 id="ChangeCurrentPassword" runat="server"></h3>
                        <div class="PasswordRow">
                            <label for="CurrentPasswordTextBox"><%= m_strings.GetString("STR_CURRENT_PASSWORD") %></label>
                            <asp:TextBox ID="CurrentPasswordTextBox" runat="server" TextMode="Password" />
                        </div>
                        <div class="PasswordRow">
                            <label for="EnterNewPasswordTextBox"><%= m_strings.GetString("STR_ENTER_NEW_PASSWORD") %></label>
                            <asp:TextBox ID="EnterNewPasswordTextBox" runat="server" TextMode="Password" />
                        </div>
                        <div class="PasswordRow">
                            <label for="ConfirmPasswordTextBox"><%= m_strings.GetString("STR_CONFIRM_PASSWORD") %></label>
                            <asp:TextBox ID="ConfirmPasswordTextBox" runat="server" TextMode="Password" />
                        </div>
                        <asp:Button ID="OKBtn" runat="server" CssClass="btn" />
                        <asp:Button ID="CancelBtn" runat="server" CssClass="btn" />
                    </div>
                </div>
                <div id="BrowseOptions" runat="server" class="OptionsSection SectionB" style="display: none">
                    <h2 id="BrowseOptionsLabel" runat="server"></h2>
                    <wl:ColumnSelect8 ID="BrowseColumnSelect" runat="server" CookieName="BrowseColumns" />
                </div>
                <div id="SearchOptions" runat="server" class="OptionsSection SectionS" style="display: none">
                    <h2 id="SearchOptionsLabel" runat="server"></h2>
                    <wl:ColumnSelect8 ID="SearchColumnSelect" runat="server" CookieName="SearchColumns" />
                    <wl:QuickSearchOptions ID="QuickSearchSelect" runat="server" AllowQuickSearchChanges="true" AllowFuzzyChanges="true" />
                </div>
                <div id="DocViewOptions" runat="server" class="OptionsSection SectionD" style="display: none">
                    <h2 id="DocViewOptionsLabel" runat="server"></h2>
                    <h3 id="OpenEdocLabel" runat="server"></h3>
                    <div class="OptionRow"><asp:CheckBox ID="PdfLfDocOpen" runat="server" /></div>
                    <div class="OptionRow"><asp:CheckBox ID="EdocLfDocOpen" runat="server" /></div>
                    <div id="OpenEdocDescription" runat="server" class="OptionDescription"></div>
                    <h3 id="MediaOptionsLabel" runat="server"></h3>
                    <div class="OptionRow"><asp:CheckBox ID="StreamMediaEnable" runat="server" /></div>
                    <h3 id="ExportOptionsLabel" runat="server"></h3>
                    <div class="OptionRow"><asp:CheckBox ID="IncludeRedactions" runat="server" /></div>
                    <div class="OptionRow"><asp:CheckBox ID="IncludeAnnotations" runat="server" /></div>
                    <asp:Button ID="SaveDocViewOptions" runat="server" CssClass="btn" />
                </div>
                <div id="LanguageOptions" runat="server" class="OptionsSection SectionL" style="display: none">
                    <h2 id="LanguageOptionsLabel" runat="server"></h2>
                    <div id="ChooseHijriLabel" runat="server"></div>
                    <div class="OptionRow"><asp:RadioButton ID="SelectHijri" runat="server" GroupName="CalendarType" /></div>
                    <div class="OptionRow"><asp:RadioButton ID="SelectGeorgian" runat="server" GroupName="CalendarType" /></div>
                    <asp:Button ID="SaveLanguageOptions" runat="server" CssClass="btn" />
                </div>
                <div id="ResetOptions" runat="server" class="OptionsSection SectionR" style="display: none">
                    <h2 id="ResetOptionsTitle" runat="server"></h2>
                    <div id="ResetOptionsLabel" runat="server"></div>
                    <asp:Button ID="ResetOptionsButton" runat="server" CssClass="btn" />
                </div>
            </div>
        </div>
        <div id="PoweredByText" runat="server" class="PoweredBy"></div>
    </form>
</body>
</html>
