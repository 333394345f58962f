Option Strict On
Option Explicit On


Partial Public Class GeneratePDF10

    '''<summary>
    '''ThePDFInitiator10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ThePDFInitiator10 As Global.WebLinkControls.PDFInitiator10
End Class
