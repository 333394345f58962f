''' <summary>
''' Passes the Key, PageRange, Watermark and repo query values to ThePDFInitiator10, then runs the
''' base page load.
''' </summary>
Public Class GeneratePDF10
    Inherits WebLinkPage

    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ThePDFInitiator10.Initiate(Request.QueryString("Key"), Request.QueryString("PageRange"), Request.QueryString("Watermark"), Request.QueryString("repo"))
        MyBase.Page_Load(sender, e)
    End Sub

End Class
