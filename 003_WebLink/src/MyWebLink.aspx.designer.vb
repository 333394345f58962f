Option Strict On
Option Explicit On


Partial Public Class MyWebLink
    
    '''<summary>Form1 control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>NavigationControl control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents NavigationControl As Global.WebLinkControls.NavigationControl
    
    '''<summary>TopRightLinks control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents TopRightLinks As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>BackToDocumentLinkSpan control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents BackToDocumentLinkSpan As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>BackToDocumentLink control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents BackToDocumentLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>HelpLink10 control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents HelpLink10 As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>AboutLink control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents AboutLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>LogoffLink control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents LogoffLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>MyWebLinkLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents MyWebLinkLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ConnectionInfo control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ConnectionInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ConnectionInfoLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ConnectionInfoLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>LoginInfo control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents LoginInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>InputPasswordDiv control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents InputPasswordDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>PasswordError control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents PasswordError As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>PasswordSuccess control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents PasswordSuccess As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ChangeCurrentPassword control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ChangeCurrentPassword As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>CurrentPasswordTextBox control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents CurrentPasswordTextBox As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>EnterNewPasswordTextBox control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents EnterNewPasswordTextBox As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>ConfirmPasswordTextBox control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ConfirmPasswordTextBox As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>OKBtn control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents OKBtn As Global.System.Web.UI.WebControls.Button
    
    '''<summary>CancelBtn control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents CancelBtn As Global.System.Web.UI.WebControls.Button
    
    '''<summary>ChangePasswordBtn control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ChangePasswordBtn As Global.System.Web.UI.WebControls.Button
    
    '''<summary>BrowseOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents BrowseOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>BrowseOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents BrowseOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>BrowseColumnSelect control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents BrowseColumnSelect As Global.WebLinkControls.ColumnSelect8
    
    '''<summary>SearchOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SearchOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>SearchOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SearchOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>SearchColumnSelect control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SearchColumnSelect As Global.WebLinkControls.ColumnSelect8
    
    '''<summary>QuickSearchSelect control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents QuickSearchSelect As Global.WebLinkControls.QuickSearchOptions
    
    '''<summary>DocViewOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents DocViewOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>DocViewOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents DocViewOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>OpenEdocLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents OpenEdocLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>PdfLfDocOpen control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents PdfLfDocOpen As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>EdocLfDocOpen control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents EdocLfDocOpen As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>OpenEdocDescription control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents OpenEdocDescription As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>MediaOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents MediaOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>StreamMediaEnable control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents StreamMediaEnable As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>ExportOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ExportOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>IncludeRedactions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents IncludeRedactions As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>IncludeAnnotations control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents IncludeAnnotations As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>SaveDocViewOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SaveDocViewOptions As Global.System.Web.UI.WebControls.Button
    
    '''<summary>LanguageOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents LanguageOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>LanguageOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents LanguageOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ChooseHijriLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ChooseHijriLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>SelectHijri control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SelectHijri As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>SelectGeorgian control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SelectGeorgian As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>SaveLanguageOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents SaveLanguageOptions As Global.System.Web.UI.WebControls.Button
    
    '''<summary>ResetOptions control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ResetOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ResetOptionsTitle control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ResetOptionsTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ResetOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ResetOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>ResetOptionsButton control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents ResetOptionsButton As Global.System.Web.UI.WebControls.Button
    
    '''<summary>PoweredByText control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents PoweredByText As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>LangOptionsLabel control.</summary>
    '''<remarks>Auto-generated field.</remarks>
    Protected WithEvents LangOptionsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
