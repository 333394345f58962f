/*
 * Reads and writes settings stored as string attributes on a repository trustee that stands for
 * the portal's public user. In cloud mode that trustee is always the fixed name
 * "PublicPortalUser". Otherwise GetUserOptions uses the auto-login user of the virtual directory's
 * login entry, and SaveUserOptions first writes the chosen user's SID into the virtual directory
 * configuration. Keys carry bracketed section prefixes, and reading starts from hard-coded
 * defaults that only present attributes override. CopyColumnsFromTrustee mirrors column-layout
 * attributes from one trustee onto the public user through the private copy helpers.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.SessionState;
using System.Security.Principal;
using System.DirectoryServices.AccountManagement;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using WLWebDesigner.HttpHandlers;

namespace WLWebDesigner
{
    public class UserSettingsService : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Starts from defaults, so a setting missing from the trustee keeps its default. Outside
        /// cloud mode, a login entry without AutoLogin leaves attributes null: every default is
        /// then returned and publicUser stays null.
        /// </summary>
        [WLWebMethod]
        public UserOptions GetUserOptions(string vdirName, string repoName, int dbid)
        {
            UserOptions options = new UserOptions();
            options.enableStemming = false;
            options.openEdocAsDoc = false;
            options.openPdfAsDoc = true;
            options.imageSearchHitColor = "rgb(0, 197, 75)";
            options.groupColumnsByEntryType = true;
            options.openIfOneResult = true;
            options.rootId = 1;
            options.rootFolderName = "";
            options.downloadOption = "multiDownloadAsZip";

            try
            {
                var conn = GetConnection(vdirName, repoName, -1);
                TrusteeAttributeCollection attributes = null;
                if (WebLinkControls.WLConnectionManager.CloudMode)
                {
                    var info = Trustee.GetInfo("PublicPortalUser", conn.Session);
                    // Cloud mode fills only name and sid; trusteeType and iconClass keep their
                    // default values.
                    options.publicUser = new WebTrustee { name = "PublicPortalUser", sid = info.Sid.ToString() };
                    attributes = info.GetAttributes();
                }
                else
                {
                    IConfigurationData configContainer = WLConfigHelper.GetConfiguration(GetAccountId());
                    WLVirtualDirectory virtDir;
                    configContainer.TryGetWLVirtualDirectory(vdirName, out virtDir);
                    // dbid picks which login entry of the virtual directory supplies the
                    // auto-login user.
                    var loginEntry = virtDir.GetLoginEntryByDBID(dbid);
                    if (loginEntry.AutoLogin)
                    {
                        var info = Trustee.GetInfo(loginEntry.Username, conn.Session);
                        options.publicUser = new WebTrustee
                        {
                            name = loginEntry.Username,
                            sid = info.Sid.ToString(),
                            trusteeType = TrusteeTypeToWebTrusteeType(info.TrusteeType),
                            iconClass = "userIcon " + IconForTrusteeType(info.TrusteeType)
                        };
                        attributes = info.GetAttributes();
                    }
                }

                // Each boolean is read only when its key exists, and the current default is passed
                // to GetBooleanValue as its second argument.
                if (attributes != null && attributes.ContainsKey("[Settings]EnableStemming"))
                {
                    options.enableStemming = global::WebLinkControls.UserSettings.GetBooleanValue(attributes["[Settings]EnableStemming"], options.enableStemming);
                }
                if (attributes != null && attributes.ContainsKey("[Settings]OpenEdocAsDoc"))
                {
                    options.openEdocAsDoc = global::WebLinkControls.UserSettings.GetBooleanValue(attributes["[Settings]OpenEdocAsDoc"], options.openEdocAsDoc);
                }
                if (attributes != null && attributes.ContainsKey("[Settings]OpenPDFAsDoc"))
                {
                    options.openPdfAsDoc = global::WebLinkControls.UserSettings.GetBooleanValue(attributes["[Settings]OpenPDFAsDoc"], options.openPdfAsDoc);
                }
                if (attributes != null && attributes.ContainsKey("[Settings]ColumnGroupedByFoldersAndDocuments"))
                {
                    options.groupColumnsByEntryType = global::WebLinkControls.UserSettings.GetBooleanValue(attributes["[Settings]ColumnGroupedByFoldersAndDocuments"], options.groupColumnsByEntryType);
                }
                if (attributes != null && attributes.ContainsKey("[Search]OpenIfOneResult"))
                {
                    options.openIfOneResult = global::WebLinkControls.UserSettings.GetBooleanValue(attributes["[Search]OpenIfOneResult"], options.openIfOneResult);
                }
                if (attributes != null && attributes.ContainsKey("[Settings]ImageSearchHitColor"))
                {
                    // The color string is taken verbatim, with no format check.
                    options.imageSearchHitColor = attributes["[Settings]ImageSearchHitColor"];
                }
                if (attributes != null && attributes.ContainsKey("[Settings]RootId"))
                {
                    // int.TryParse writes 0 when parsing fails, so a stored value such as "abc"
                    // yields rootId 0, not the default 1.
                    int.TryParse(attributes["[Settings]RootId"], out options.rootId);
                }
                if (attributes != null && attributes.ContainsKey("[Settings]DownloadOption"))
                {
                    options.downloadOption = attributes["[Settings]DownloadOption"];
                }

                // Inner try so that failing to resolve the display name or root entry is swallowed
                // and the options are still returned. rootFolderName is left as "" or as the
                // display name alone.
                try
                {
                    options.rootFolderName = conn.DisplayName;
                    // A rootId of 1 or lower uses the connection's display name alone. For rootId
                    // 5, entry 5's Path is appended to that name.
                    if (options.rootId > 1)
                    {
                        var rootEntry = conn.OpenEntries.GetEntry(options.rootId, WebLinkControls.OpenOption.UseCached, WebLinkControls.ShortcutOption.FollowShortcut);
                        options.rootFolderName += rootEntry.Path;
                    }
                }
                catch(Exception) { }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                // Logs and then rethrows, so callers of this read see the exception, whereas the
                // save and copy methods report failure as false.
                throw ex;
            }
            return options;
        }

        /// <summary>
        /// Writes every field of options except rootFolderName onto the trustee's attributes.
        /// Returns false after logging any exception, true otherwise. Outside cloud mode,
        /// options.publicUser must be set because its sid is used both for the configuration and
        /// for the lookup.
        /// </summary>
        [WLWebMethod]
        public bool SaveUserOptions(string vdirName, string repoName, UserOptions options)
        {
            try
            {
                var conn = GetConnection(vdirName, repoName, -1);
                TrusteeAttributeCollection attributes;
                if (WebLinkControls.WLConnectionManager.CloudMode)
                {
                    attributes = Trustee.GetInfo("PublicPortalUser", conn.Session).GetAttributes();
                } 
                else
                {
                    IConfigurationData configContainer = WLConfigHelper.GetConfiguration(GetAccountId());
                    WLVirtualDirectory virtDir;
                    configContainer.TryGetWLVirtualDirectory(vdirName, out virtDir);
                    // The public user's SID is saved into the virtual directory configuration
                    // before the attributes are touched, so this change is kept even if a later
                    // step throws.
                    virtDir.PublicUserSID = options.publicUser.sid;
                    configContainer.Save();
                    attributes = Trustee.GetInfo(new SecurityIdentifier(options.publicUser.sid), conn.Session).GetAttributes();
                }
                
                // Booleans are stored through bool.ToString, i.e. "True" or "False".
                SetAttribute(attributes, "[Settings]EnableStemming", options.enableStemming.ToString());
                SetAttribute(attributes, "[Settings]OpenEdocAsDoc", options.openEdocAsDoc.ToString());
                SetAttribute(attributes, "[Settings]OpenPDFAsDoc", options.openPdfAsDoc.ToString());
                SetAttribute(attributes, "[Settings]ColumnGroupedByFoldersAndDocuments", options.groupColumnsByEntryType.ToString());
                SetAttribute(attributes, "[Search]OpenIfOneResult", options.openIfOneResult.ToString());
                SetAttribute(attributes, "[Settings]ImageSearchHitColor", options.imageSearchHitColor);
                SetAttribute(attributes, "[Settings]RootId", options.rootId.ToString());
                SetAttribute(attributes, "[Settings]DownloadOption", options.downloadOption.ToString());
                // A single Save persists the collection after all eight keys are set.
                attributes.Save();      
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copies column settings from the trustee sidToCopy onto the public user, ignoring
        /// publicUserSid in cloud mode. Returns false after logging any exception.
        /// </summary>
        [WLWebMethod]
        public bool CopyColumnsFromTrustee(string vdirName, string repoName, string sidToCopy, string publicUserSid)
        {
            try
            {
                var conn = GetConnection(vdirName, repoName, -1);
                TrusteeAttributeCollection copyTo;
                if (WebLinkControls.WLConnectionManager.CloudMode)
                {
                    copyTo = Trustee.GetInfo("PublicPortalUser", conn.Session).GetAttributes();
                }
                else
                {
                    copyTo = Trustee.GetInfo(new SecurityIdentifier(publicUserSid), conn.Session).GetAttributes();
                }
                var copyFrom = Trustee.GetInfo(new SecurityIdentifier(sidToCopy), conn.Session).GetAttributes();
                // Either copies the UniqueFolderColumns value or removes it from the target, so
                // afterwards the target matches the source for this key.
                CopyAttribute(copyTo, copyFrom, "[Settings]UniqueFolderColumns");
                // Prefix copies visit only keys present in the source, so target keys with these
                // prefixes that the source lacks are kept.
                CopyAllAttributesWithPrefix(copyTo, copyFrom, "[XmlColumnDisplay]");
                CopyAllAttributesWithPrefix(copyTo, copyFrom, "[XmlColumnProfile]");
                copyTo.Save();
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns true for any arguments without opening a connection. The privilege-based check
        /// is GetCanManageTrusteesForRepo.
        /// </summary>
        [WLWebMethod]
        public bool GetCanManageTrustees(string vdirName, string repoName)
        {
            return true;
        }

        /// <summary>
        /// True only when a connected session holds the UserManagement privilege. A null or
        /// disconnected connection, or any logged exception, gives false.
        /// </summary>
        [WLWebMethod]
        bool GetCanManageTrusteesForRepo(string vdirName, string repoName)
        {
            try
            {
                var conn = GetConnection(vdirName, repoName, -1);
                if (conn == null || !conn.IsConnected())
                {
                    return false;
                }
                return conn.Session.HasAllPrivileges(Privileges.UserManagement);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            return false;
        }

        /// <summary>
        /// Unlisted trustee types fall back to ObnevioUser.
        /// </summary>
        WebTrusteeType TrusteeTypeToWebTrusteeType(TrusteeType t)
        {
            switch (t)
            {
                case TrusteeType.eObnevioGroup:
                    return WebTrusteeType.ObnevioGroup;
                case TrusteeType.eObnevioUser:
                    return WebTrusteeType.ObnevioUser;
                case TrusteeType.eLdapUser:
                    return WebTrusteeType.LdapUser;
                case TrusteeType.eLfdsUser:
                    return WebTrusteeType.LfdsUser;
                case TrusteeType.eWindowsUser:
                    return WebTrusteeType.WindowsUser;
                default:
                    return WebTrusteeType.ObnevioUser;
            }
        }

        /// <summary>
        /// Only Windows, LFDS and LDAP users get distinct icons; every other type, groups included,
        /// gets "lfUserIcon".
        /// </summary>
        string IconForTrusteeType(TrusteeType t)
        {
            if (t == TrusteeType.eWindowsUser)
            {
                return "windowsUserIcon";
            }
            else if (t == TrusteeType.eLfdsUser)
            {
                return "lfdsUserIcon";
            }
            else if (t == TrusteeType.eLdapUser)
            {
                return "ldapUserIcon";
            }
            else
            {
                return "lfUserIcon";
            }
        }

        /// <summary>
        /// Overwrites an existing key or adds a new one, so callers need not check first.
        /// </summary>
        void SetAttribute(TrusteeAttributeCollection collection, string key, string value)
        {
            if (collection.ContainsKey(key))
            {
                collection[key] = value;
            }
            else
            {
                collection.Add(key, value);
            }
        }

        /// <summary>
        /// Makes the target agree with the source for one key. For example, a source value "A"
        /// overwrites or adds "A" in the target, and a key the source lacks is removed from the
        /// target.
        /// </summary>
        void CopyAttribute(TrusteeAttributeCollection copyTo, TrusteeAttributeCollection copyFrom, string key)
        {
            if (copyFrom.ContainsKey(key))
            {
                if (copyTo.ContainsKey(key))
                {
                    copyTo[key] = copyFrom[key];
                }
                else
                {
                    copyTo.Add(key, copyFrom[key]);
                }
            }
            else
            {
                if (copyTo.ContainsKey(key))
                {
                    copyTo.Remove(key);
                }
            }
            
        }

        /// <summary>
        /// Matches keys by string StartsWith on the prefix held in key, e.g. "[XmlColumnDisplay]"
        /// matches "[XmlColumnDisplay]Name". Each matching key is delegated to CopyAttribute, and
        /// only copyTo is modified while copyFrom.Keys is enumerated.
        /// </summary>
        void CopyAllAttributesWithPrefix(TrusteeAttributeCollection copyTo, TrusteeAttributeCollection copyFrom, string key)
        {
            foreach (var copyFromKey in copyFrom.Keys)
            {
                if (copyFromKey.StartsWith(key))
                {
                    CopyAttribute(copyTo, copyFrom, copyFromKey);
                }
            }
        }

        /// <summary>
        /// Data object passed in and out of the web methods. rootFolderName is computed on read and
        /// is not written by SaveUserOptions.
        /// </summary>
        [Serializable]
        public class UserOptions
        {
            public bool enableStemming;
            public bool openEdocAsDoc;
            public bool openPdfAsDoc;
            public string imageSearchHitColor;
            public bool groupColumnsByEntryType;
            public bool openIfOneResult;
            public int rootId;
            public string rootFolderName;
            public WebTrustee publicUser;
            public string downloadOption;
        }
    }
}
