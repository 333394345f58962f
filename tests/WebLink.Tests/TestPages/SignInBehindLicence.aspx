<%@ Page Language="C#" %>
<%@ Import Namespace="System.Reflection" %>
<%@ Import Namespace="Obnevio.RepositoryAccess" %>
<%@ Import Namespace="Obnevio.WebAccess.WebStorage" %>
<%@ Import Namespace="WebLinkControls" %>
<script runat="server">
    // Test page, copied into the hosted site by the tests only: what WLConnectionManager.Connect does once the licence
    // check (and the native login library after it) has passed, which can't happen here. The repository session is
    // logged in with the given user and handed to the connection manager's own code, so that the pages then find the
    // visitor signed in to the sample repository.
    protected void Page_Load(object sender, EventArgs e)
    {
        var repoReg = new RepositoryRegistration(new Server("localhost"), "Sample");
        var sess = new Obnevio.RepositoryAccess.Session();
        sess.LogIn(Request["user"], Request["password"], repoReg);
        var manager = WLConnectionManager.GetConnectionManager(Session);
        const BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;
        typeof(WLConnectionManager).GetProperty("LoggedInRepo", flags).SetValue(null, "Sample");
        typeof(WLConnectionManager).GetProperty("LoggedInVdir", flags).SetValue(null, "WebLink");
        manager.GetConnectionByVdirAndRepoName("WebLink", "Sample");
        typeof(WLConnectionManager).GetMethod("AddConnectionReference", flags).Invoke(manager, new object[] { "WebLink", "Sample", sess, repoReg, "0" });
        WLSession.MarkSessionActivity(Session.SessionID);
        WebStorageUtil.GetWebStorage(WebStorageUtil.GLOBAL_STORAGE_ID).GetSet("SessionIdsByRepository").Add(Session.SessionID);
        Response.Write("signed in");
    }
</script>
