' Records a print or export audit event for one or more repository entries and shows a random
' export key on the page. The entries are chosen in priority order by EID (a comma-separated
' list), DOCID or FOLDERID. The audit reason is matched against the connection's export reasons
' and the comment comes from the query string. For DOCID and FOLDERID, the key is also registered
' on the connection against that entry id. The EID path only displays the key.
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class ExportReason
    Inherits Connected

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Protected Overrides Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Convert.ToInt32 gives 0 when "ID" is absent. A non-numeric value throws.
        Dim auditReasonId As Integer = Convert.ToInt32(Request.QueryString("ID"))
        Dim auditComment As String = Request.QueryString("Comment")
        Dim printClick = IsNothing(Request.QueryString("Print"))

        Dim doc As Obnevio.RepositoryAccess.DocumentInfo = Nothing
        Dim folder As Obnevio.RepositoryAccess.FolderInfo = Nothing

        Dim docId As Integer
        Dim folderId As Integer

        Dim getAuditReasons As Obnevio.RepositoryAccess.Audit.AuditEvent

        ' The presence of "Print", whatever its value, selects a printed-document event. Its
        ' absence selects an exported-document event.
        If (Not IsNothing(Request.QueryString("Print"))) Then
            getAuditReasons = New Obnevio.RepositoryAccess.Audit.AuditEvent(Obnevio.RepositoryAccess.Audit.AuditEventType.PrintedDocument, m_Conn.Session)
        Else
            getAuditReasons = New Obnevio.RepositoryAccess.Audit.AuditEvent(Obnevio.RepositoryAccess.Audit.AuditEventType.ExportedDocument, m_Conn.Session)
        End If

        Dim exportKeyInt As Integer = 0

        ' The key is built from four random bytes read as an Int32, and Math.Abs makes it
        ' non-negative for display.
        Using rngCsp As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            Dim data() As Byte = New Byte(3) {}
            rngCsp.GetBytes(data)
            exportKeyInt = Math.Abs(BitConverter.ToInt32(data, 0))
        End Using
        ' The base page load runs after the key is generated and before any entries are opened
        ' through m_Conn.OpenEntries.
        MyBase.Page_Load(sender, e)

        ' Request("EID") also searches form, cookie and server values, not just the query string.
        ' One event object is reused for every id, so a reason and comment set for a document
        ' remain on it for later entries. CInt throws on a non-numeric id.
        If Not IsNothing(Request("EID")) Then
            Dim eIDString() As String = Request("EID").Split(","c)
            For Each id As String In eIDString
                Dim eid As Obnevio.RepositoryAccess.EntryInfo = m_Conn.OpenEntries.GetEntry(CInt(id), WebLinkControls.OpenOption.None, WebLinkControls.ShortcutOption.Resolve)
                If (eid.EntryType = Obnevio.RepositoryAccess.EntryType.Document) Then
                    ' AuditReasonId is set only if some export reason's Id equals the requested
                    ' ID. Otherwise it keeps whatever value the event already had.
                    For Each reason As Obnevio.RepositoryAccess.Audit.AuditReason In m_Conn.GetAuditReasons(Obnevio.RepositoryAccess.Audit.AuditEventType.ExportedDocument)
                        If (auditReasonId = reason.Id) Then
                            getAuditReasons.AuditReasonId = reason.Id
                        End If
                    Next
                    getAuditReasons.Comment = auditComment
                    getAuditReasons.ReportAuditEvent(eid)
                End If

                If (eid.EntryType = Obnevio.RepositoryAccess.EntryType.Folder) Then
                    getAuditReasons.ReportAuditEvent(eid)
                End If
            Next
        ElseIf (Not IsNothing(Request("DOCID"))) Then
            docId = Convert.ToInt32(Request.QueryString("DOCID"))
            ' CType throws if the resolved entry is not a document.
            doc = CType(m_Conn.OpenEntries.GetEntry(docId, WebLinkControls.OpenOption.None, WebLinkControls.ShortcutOption.Resolve), Obnevio.RepositoryAccess.DocumentInfo)
            For Each reason As Obnevio.RepositoryAccess.Audit.AuditReason In m_Conn.GetAuditReasons(Obnevio.RepositoryAccess.Audit.AuditEventType.ExportedDocument)
                If (auditReasonId = reason.Id) Then
                    getAuditReasons.AuditReasonId = reason.Id
                End If
            Next
            getAuditReasons.Comment = auditComment
            getAuditReasons.ReportAuditEvent(doc)
            key.InnerHtml = exportKeyInt.ToString()
            ' The key is displayed and tied to docId, and Return skips the final assignment below.
            m_Conn.AddExportKey(exportKeyInt, docId)
            Return
        ElseIf (Not IsNothing(Request.QueryString("FOLDERID"))) Then
            folderId = Convert.ToInt32(Request.QueryString("FOLDERID"))
            ' CType throws if the resolved entry is not a folder. Unlike the document path, no
            ' audit reason id is applied here.
            folder = CType(m_Conn.OpenEntries.GetEntry(folderId, WebLinkControls.OpenOption.None, WebLinkControls.ShortcutOption.Resolve), Obnevio.RepositoryAccess.FolderInfo)
            getAuditReasons.Comment = auditComment
            getAuditReasons.ReportAuditEvent(folder)
            key.InnerHtml = exportKeyInt.ToString()
            m_Conn.AddExportKey(exportKeyInt, folderId)
            Return
        End If

        ' This is reached by the EID path or when no entry parameter is given. The key is
        ' displayed but not registered.
        key.InnerHtml = exportKeyInt.ToString()
    End Sub

End Class
