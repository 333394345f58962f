using Microsoft.Deployment.WindowsInstaller;
using Microsoft.Win32;
using Microsoft.Web.Administration;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Diagnostics;

namespace WLManagedCA
{
    public class CustomActions
    {

        private const String ADMIN_GROUP_NAME = "Obnevio WebLink Administrators";


        #region DLL_Functions
        //For reading files in system32 if the program is 32-bit running on 64-bit windows
        [System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true)]
        static extern bool Wow64DisableWow64FsRedirection(ref IntPtr ptr);

        [System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true)]
        static extern bool Wow64RevertWow64FsRedirection(IntPtr ptr);

        #endregion

        [CustomAction]
        public static ActionResult SetWebSiteDescProp(Session session)
        {
            session.Log("Enter SetWebSiteDescProp");

            // the name of the web site we are targeting was done through the WIX powered website control, but that doesn't work
            // if an older version of WebLink was installed without this change, as the selected web site is set initially to that one. running
            // DTF discovery after a major upgrade may have solved this problem, but instead we only after the fact set the web site to target only
            // if it was not already set to something
            if (string.IsNullOrEmpty(session["DEFAULTWEBSITENAME"]))
            {
                session["DEFAULTWEBSITENAME"] = GetWebSiteDescription();
            }

            session.Log(session["DEFAULTWEBSITENAME"]);

            return ActionResult.Success;
        }

        private static String GetWebSiteDescription()
        {
            try
            {
                List<IisWebSite> webSiteList = getIISWebSiteList();

                // search for a web site with id of '1' which is the "default web site"
                foreach (IisWebSite item in webSiteList)
                {
                    // Id comes from the site's numeric Id, so "1" is the first site IIS created.
                    // It is checked first so that site wins over any port 80 match.
                    if (item.Id.Trim() == "1")
                    {
                        return item.Name;
                    }
                }
                // search for a web site listening on port 80 (as a default web site may exist that is not the same as default web site with id 1. really we are guessing anyway here)
                foreach (IisWebSite item in webSiteList)
                {
                    if (item.PortNumber != null && item.PortNumber.Trim() == "80")
                    {
                        return item.Name;
                    }
                }
                // get the top web site anyway (first in the list)
                if (webSiteList.Count >= 1)
                {
                    return webSiteList[0].Name;
                }
            }
            catch (Exception)
            {

            }

            // fall back on the usual default name
            return "Default Web Site";
        }

        private static List<IisWebSite> getIISWebSiteList()
        {
            var siteList = new List<IisWebSite>();
            using (var serverManager = new ServerManager())
            {
                foreach (var site in serverManager.Sites)
                {
                    var iisSite = new IisWebSite();
                    iisSite.Id = site.Id.ToString();
                    iisSite.Name = site.Name;
                    if (site.Bindings.Count > 0)
                    {
                        // Only the first binding is read. A site whose port 80 binding is not
                        // first will not match the port search.
                        var siteBinding = site.Bindings[0];
                        // Binding information has the form address:port:host, for example "*:80:"
                        // splits into {"*", "80", ""}, so index 1 is the port. Bindings with fewer
                        // than three parts leave PortNumber null, which the port 80 search checks
                        // for.
                        var siteBindingInformations = siteBinding.BindingInformation.Split(":".ToCharArray());
                        if (siteBindingInformations.Length >= 3)
                        {
                            iisSite.PortNumber = siteBindingInformations[1];
                        }
                    }
                    siteList.Add(iisSite);
                }
            }
            return siteList;
        }

        [CustomAction]
        public static ActionResult SetDU(Session session)
        {
            session.Log("Begin SetDU");
            // This action always returns Success, even when resolving the account fails. Failures
            // show only in the log.
            SetUserDomain_Perms(session);
            return ActionResult.Success;
        }

        [CustomAction]
        public static ActionResult SetPerm(Session session)
        {
            // Success is returned even when the permission change fails. This keeps the install
            // running, and the error only shows in the log.
            SetFolderPermissionsEx(session);
            return ActionResult.Success;
        }

        [CustomAction]
        public static ActionResult SetReadPerm(Session session)
        {
            SetFolderPermissionsReadEx(session);
            return ActionResult.Success;
        }

        private static void SetUserDomain_Perms(Session session)
        {
            session.Log("Enter SetUserDomain_Perms");
            try
            {
                var loginUser = session["LOGIN_USERNAME"];
                session.Log($"LOGIN_USERNAME:{loginUser}");
                if (!String.IsNullOrEmpty(loginUser))   //if username isn't empty
                {
                    var account = new NTAccount(loginUser);
                    // Translate throws if the account cannot be resolved. In that case the catch
                    // below leaves SET_PERMS_SID unchanged, and the later permission steps see
                    // whatever value it already had.
                    var securityIdentifier = (SecurityIdentifier)account.Translate(typeof(SecurityIdentifier));
                    session["SET_PERMS_SID"] = securityIdentifier.ToString();
                    session.Log($"SET_PERMS_SID:{securityIdentifier}");
                }
                else
                {
                    session.Log("SetUserDomain_Perms unable to find username");
                    // An empty SID makes the folder-permission actions skip their work instead of
                    // failing.
                    session["SET_PERMS_SID"] = "";
                }
            }
            catch (Exception e)
            {
                session.Log($"SetUserDomain_Perms failed: {e.Message}");
                session.Log(e.StackTrace);
            }
            session.Log("Exit SetUserDomain_Perms");
        }

        private static void SetFolderPermissionsEx(Session session)
        {
            bool disableRevert = false;
            IntPtr pVoid = System.IntPtr.Zero;

            try
            {
                session.Log("Enter SetFolderPermissionsEx~");
                // Both properties are stripped of surrounding quotes before use. An empty value
                // skips all changes and only writes a log line.
                string filePath = session["SET_PERMS_FOLDER"].Trim('"');
                string sid = session["SET_PERMS_SID"].Trim('"');
                session.Log($"folder:{filePath}");
                session.Log($"sid:{sid}");

                //Perform System32 redirection - - since WOW32 bit applications running 64bit OS tries to read 32bit half regardless of actual path, will not read 64bit half - disable that behavior when applicable
                if (filePath.IndexOf(@"%SYSTEMDIR32%") >= 0)
                {
                    disableRevert = true;//flag that we need to discard our wow64 disable
                    filePath = filePath.Replace(@"%SYSTEMDIR32%", System.Environment.SystemDirectory);//caller has sent us a command with a disable
                }

                if (disableRevert)//if it turned on ..
                {
                    //Allow reading files in system32 if the program is 32-bit running on 64-bit windows
                    Wow64DisableWow64FsRedirection(ref pVoid);
                }

                session.Log($"resolved folder:{filePath}");

                if (!String.IsNullOrEmpty(filePath) && !String.IsNullOrEmpty(sid))
                {
                    session.Log("Has Folder + SID");
                    // The constructor throws if the SID string is malformed. That exception is
                    // caught below, so the custom action still reports success.
                    var securityIdentifier = new SecurityIdentifier(sid);
                    session.Log("Got SecurityIdentifier");
                    var directorySecurity = Directory.GetAccessControl(filePath);
                    session.Log("Got DirectorySecurity");

                    // One Allow rule covers this folder, its subfolders and its files, because it
                    // uses both ContainerInherit and ObjectInherit with no propagation limits.
                    // AddAccessRule may merge it into an existing matching rule instead of adding
                    // a duplicate entry.
                    directorySecurity.AddAccessRule(new FileSystemAccessRule(securityIdentifier,
                        FileSystemRights.CreateFiles |
                        FileSystemRights.CreateDirectories |
                        FileSystemRights.ReadData |
                        FileSystemRights.WriteData |
                        FileSystemRights.AppendData |
                        FileSystemRights.ReadExtendedAttributes |
                        FileSystemRights.WriteExtendedAttributes |
                        FileSystemRights.ExecuteFile |
                        FileSystemRights.DeleteSubdirectoriesAndFiles |
                        FileSystemRights.ReadAttributes |
                        FileSystemRights.WriteAttributes |
                        FileSystemRights.Delete |
                        FileSystemRights.ReadPermissions,
                     InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow));
                    session.Log("Added Access Rule");

                    // Nothing changes on disk until SetAccessControl is called. If
                    // GetAccessControl or AddAccessRule throws first, the folder keeps its old
                    // descriptor.
                    Directory.SetAccessControl(filePath, directorySecurity);
                    session.Log("Set Access Control");

                    var di = new DirectoryInfo(filePath);
                    var subDirectories = di.GetDirectories();
                    // try to set rights on subfolders. this isn't required, and is only a convenience to user, as when toggling
                    // prevent access to the configuration pages, the security descriptors will get reset at some point
                    foreach (var subDirectory in subDirectories)
                    {
                        try
                        {
                            // Each subfolder gets a copy of the parent's whole descriptor, not
                            // only the new rule. A failure on one subfolder is swallowed so the
                            // rest are still tried.
                            Directory.SetAccessControl(subDirectory.FullName, directorySecurity);
                        }
                        catch (Exception){ }
                    }
                }
                else
                {
                    session.Log("some of the arguments are empty");
                }
            }
            catch (Exception e)
            {
                session.Log($"SetFolderPermissionsEx failed: {e.Message}");
                session.Log(e.StackTrace);
            }
            finally
            {
                // Revert only when the disable call was made, so a path without the token leaves
                // redirection alone. This runs in finally, so redirection is restored even when a
                // permission call throws.
                if (disableRevert)
                {
                    //Revert System32 redirection
                    Wow64RevertWow64FsRedirection(pVoid);
                }
            }
            session.Log("Exit SetFolderPermissionsEx");
        }

        private static void SetFolderPermissionsReadEx(Session session)
        {
            bool disableRevert = false;
            IntPtr pVoid = System.IntPtr.Zero;

            try
            {
                session.Log("Enter SetFolderPermissionsReadEx~");
                string filePath = session["SET_PERMS_FOLDER"].Trim('"');
                string sid = session["SET_PERMS_SID"].Trim('"');
                session.Log($"folder:{filePath}");
                session.Log($"sid:{sid}");

                //Perform System32 redirection - - since WOW32 bit applications running 64bit OS tries to read 32bit half regardless of actual path, will not read 64bit half - disable that behavior when applicable
                if (filePath.IndexOf(@"%SYSTEMDIR32%") >= 0)
                {
                    disableRevert = true;//flag that we need to discard our wow64 disable
                    filePath = filePath.Replace(@"%SYSTEMDIR32%", System.Environment.SystemDirectory);//caller has sent us a command with a disable
                }

                if (disableRevert)//if it turned on ..
                {
                    //Allow reading files in system32 if the program is 32-bit running on 64-bit windows
                    Wow64DisableWow64FsRedirection(ref pVoid);
                }

                session.Log($"resolved folder:{filePath}");

                if (!String.IsNullOrEmpty(filePath) && !String.IsNullOrEmpty(sid))
                {
                    session.Log("Has Folder + SID");
                    var securityIdentifier = new SecurityIdentifier(sid);
                    session.Log("Got SecurityIdentifier");

                    var directorySecurity = Directory.GetAccessControl(filePath);
                    session.Log("Got DirectorySecurity");

                    // Read is granted as two rules. The first applies to this folder and its
                    // subfolders. The second applies only to files below, because it is
                    // InheritOnly and so does not affect the folder itself.
                    directorySecurity.AddAccessRule(new FileSystemAccessRule(securityIdentifier, FileSystemRights.Read,
                     InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow));
                    directorySecurity.AddAccessRule(new FileSystemAccessRule(securityIdentifier, FileSystemRights.Read,
                        InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                    session.Log("Added Access Rule");

                    Directory.SetAccessControl(filePath, directorySecurity);
                    session.Log("Set Access Control");

                    var di = new DirectoryInfo(filePath);
                    var subDirectories = di.GetDirectories();
                    // try to set rights on subfolders. this isn't required, and is only a convenience to user, as when toggling
                    // prevent access to the configuration pages, the security descriptors will get reset at some point
                    foreach (var subDirectory in subDirectories)
                    {
                        try
                        {
                            // This writes the parent's full descriptor onto each direct subfolder,
                            // and any failure is swallowed. Only the first level is touched here,
                            // and deeper folders rely on the inheritance flags.
                            Directory.SetAccessControl(subDirectory.FullName, directorySecurity);
                        }
                        catch (Exception){ }
                    }
                }
                else
                {
                    session.Log("some of the arguments are empty");
                }
            }
            catch (Exception e)
            {
                session.Log($"SetFolderPermissionsReadEx failed: {e.Message}");
                session.Log(e.StackTrace);
            }
            finally
            {
                if (disableRevert)
                {
                    //Revert System32 redirection
                    Wow64RevertWow64FsRedirection(pVoid);
                }
            }
            session.Log("Exit SetFolderPermissionsReadEx");
        }


        #region Group Creation Custom Action

        [CustomAction]
        public static ActionResult CreateAdministratorGroup(Session session)
        {
            session.Log("Begin CreateAdministratorGroup");
            CreateAdministratorGroupHelper(session);
            // Success is returned even if the group could not be created.
            return ActionResult.Success;
        }

        private static void CreateAdministratorGroupHelper(Session session)
        {
            try
            {
                session.Log("Enter CreateAdministratorGroup");

                // create group if it doesn't already exist
                var machineDirectoryEntry = new System.DirectoryServices.DirectoryEntry($"WinNT://{Environment.MachineName},Computer");
                // This looks for a child with schema class Group and that exact name. Running it
                // again finds the group and does nothing, so it is safe to repeat.
                if (!machineDirectoryEntry.Children.Cast<System.DirectoryServices.DirectoryEntry>().Any(d => d.SchemaClassName.Equals("Group") && d.Name.Equals(ADMIN_GROUP_NAME)))
                {
                    System.DirectoryServices.DirectoryEntry groupEntry = machineDirectoryEntry.Children.Add(ADMIN_GROUP_NAME, "Group");
                    // CommitChanges is what actually creates the group. Setting Description before
                    // the commit saves it together with the new group.
                    groupEntry.Invoke("Put", "Description", "Users who have access to the configuration page and other management features of Obnevio WebLink.");
                    groupEntry.CommitChanges();
                }
            }
            catch (Exception e)
            {
                // The message is appended only when non-empty, so the log never ends with a
                // dangling colon.
                session.Log("CreateAdministratorGroup failed" + (String.IsNullOrEmpty(e.Message) ? "" : ": " + e.Message));
                session.Log(e.StackTrace);
            }
            session.Log("Exit CreateAdministratorGroup");
        }

        #endregion Group Creation Custom Action

        internal class IisWebSite
        {
            public string Id;
            public string Name;
            public string PortNumber;
        }
    }
}
