Option Strict On
Option Explicit On


Partial Public Class ExportReason
	
	'''<summary>
	'''key control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents key As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
