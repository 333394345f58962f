Option Strict On
Option Explicit On


Partial Public Class DocViewM
    
    '''<summary>
    '''HEAD1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HEAD1 As Global.System.Web.UI.HtmlControls.HtmlHead
    
    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''TopRightLinks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TopRightLinks As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''PrefsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PrefsLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''HelpLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HelpLink As Global.WebLinkControls.HelpLink
    
    '''<summary>
    '''AboutLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AboutLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''LogoffLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LogoffLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''NavigationControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NavigationControl As Global.WebLinkControls.NavigationControl
    
    '''<summary>
    '''MetadataTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MetadataTab As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''ThumbnailsTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ThumbnailsTab As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''AnnotationsTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AnnotationsTab As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''TheFieldDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheFieldDisplay As Global.WebLinkControls.FieldDisplay8
    
    '''<summary>
    '''TheTagDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheTagDisplay As Global.WebLinkControls.TagDisplay8
    
    '''<summary>
    '''TheRelationshipDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheRelationshipDisplay As Global.WebLinkControls.RelationshipDisplay8
    
    '''<summary>
    '''TheVersionDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheVersionDisplay As Global.WebLinkControls.VersionDisplay8
    
    '''<summary>
    '''TheThumbDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheThumbDisplay As Global.WebLinkControls.ThumbDisplay8
    
    '''<summary>
    '''TheAnnotationsDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheAnnotationsDisplay As Global.WebLinkControls.AnnotationsDisplay
    
    '''<summary>
    '''PoweredByText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PoweredByText As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''DocumentNameDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DocumentNameDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''BreadcrumbMobileDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BreadcrumbMobileDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''MobileBreadCrumb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MobileBreadCrumb As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''TheBreadcrumbNavigation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheBreadcrumbNavigation As Global.WebLinkControls.BreadcrumbNavigation8
    
    '''<summary>
    '''ThePageNumberToolbar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ThePageNumberToolbar As Global.WebLinkControls.PageNumberToolbar8
    
    '''<summary>
    '''PagerSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PagerSeparator As Global.System.Web.UI.HtmlControls.HtmlImage
    
    '''<summary>
    '''TheElectFileLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheElectFileLink As Global.WebLinkControls.ElectFileLink8
    
    '''<summary>
    '''TheMediaStreamLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheMediaStreamLink As Global.WebLinkControls.MediaStreamLink
    
    '''<summary>
    '''PdfDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PdfDialog As Global.WebLinkControls.PdfDialog8
    
    '''<summary>
    '''ExportSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExportSeparator As Global.System.Web.UI.HtmlControls.HtmlImage
    
    '''<summary>
    '''SendEmailLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SendEmailLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''SendEmailButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SendEmailButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''FullScreenSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FullScreenSeparator As Global.System.Web.UI.HtmlControls.HtmlImage
    
    '''<summary>
    '''FullScreenButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FullScreenButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''NormalScreenButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NormalScreenButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''RightToolbar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RightToolbar As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''ZoomOutLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomOutLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''ZoomOutButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomOutButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''ZoomDropDown control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomDropDown As Global.System.Web.UI.HtmlControls.HtmlSelect
    
    '''<summary>
    '''ZoomInLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomInLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''ZoomInButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomInButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''Img2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Img2 As Global.System.Web.UI.HtmlControls.HtmlImage
    
    '''<summary>
    '''Img1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Img1 As Global.System.Web.UI.HtmlControls.HtmlImage
    
    '''<summary>
    '''ShowAnnotationsCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ShowAnnotationsCheck As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''TheImageDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheImageDisplay As Global.WebLinkControls.ImageDisplay8M
    
    '''<summary>
    '''ThePageNumberToolbarBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ThePageNumberToolbarBottom As Global.WebLinkControls.PageNumberToolbar8
    
    '''<summary>
    '''FullScreenButton2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FullScreenButton2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''NormalScreenButton2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NormalScreenButton2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''mediaDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay
End Class
