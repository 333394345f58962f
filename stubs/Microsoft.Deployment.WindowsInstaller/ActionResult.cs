// Stand-in for the Windows Installer: the result a custom action hands back to the installer.
namespace Microsoft.Deployment.WindowsInstaller
{
    public enum ActionResult
    {
        Success,
        NotExecuted,
        UserExit,
        Failure,
        SkipRemainingActions
    }
}
