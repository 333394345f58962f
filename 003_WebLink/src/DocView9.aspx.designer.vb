Partial Public Class DocView9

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
    '''DocumentNameDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DocumentNameDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TheBreadcrumbNavigation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheBreadcrumbNavigation As Global.WebLinkControls.BreadcrumbNavigation8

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
    Protected WithEvents PagerSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''PdfDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PdfDialog As Global.WebLinkControls.PdfDialog8

    '''<summary>
    '''PdfSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PdfSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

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
    '''TheElectFileLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheElectFileLink As Global.WebLinkControls.ElectFileLink8

    '''<summary>
    '''ExportSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExportSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TheMediaStreamLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheMediaStreamLink As Global.WebLinkControls.MediaStreamLink

    '''<summary>
    '''PanLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''PanIconWrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanIconWrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''PanButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ZoomLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''PanZoomIconWrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanZoomIconWrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ZoomButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''CursorSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CursorSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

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
    '''ZoomSetsSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomSetsSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ZoomPageFitLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomPageFitLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''ZoomPageFitButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomPageFitButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ZoomWidthFitLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomWidthFitLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''ZoomWidthFitButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomWidthFitButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ZoomSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ZoomSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ShowAnnotationsCheckWrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ShowAnnotationsCheckWrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ShowAnnotationsCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ShowAnnotationsCheck As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''AnnotationsSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AnnotationsSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ViewImageLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewImageLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''ViewTextLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewTextLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''TextImageSeparator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TextImageSeparator As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''FullScreenLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FullScreenLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''FullScreenButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FullScreenButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''NormalScreenLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NormalScreenLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''NormalScreenButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NormalScreenButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TheImageDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheImageDisplay As Global.WebLinkControls.ImageDisplay8

    '''<summary>
    '''mediaDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay
End Class
