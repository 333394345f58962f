Public Class GeneratePDF
    Inherits WebLinkPage

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Key, PageRange and Watermark pass straight from the query string. Unlike GeneratePDF10, this
    ''' page does not call the base Page_Load.
    ''' </summary>
    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ThePDFInitiator.Initiate(Request.QueryString("Key"), Request.QueryString("PageRange"), Request.QueryString("Watermark"))
    End Sub

End Class
