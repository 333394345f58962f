' Switches the application between Windows authentication and WS-Federation sign-in through the
' LFDS issuer. Enabling sets web.config authentication to None, trusts the RSA signing key carried
' in the license, and points the federation module and the federation configuration at the issuer
' and realm. Disabling restores Windows authentication and expires the federation cookie.
' Application_Start calls the enabling steps in that order. The identity service that receives the
' key is a shared default instance whose alternative-service flag comes from app settings.
Imports Obnevio.IdentityModel
Imports System
Imports System.IdentityModel.Services
Imports System.Net.Mail
Imports System.Security.Principal
Imports System.Security.Claims
Imports System.Configuration
Imports WLConfigUtility
Imports WebLinkControls
Imports System.Web
Imports Obnevio.RepositoryAccess
Imports System.Net
Imports Web.Util.FederatedAuthentication
Imports System.Web.Configuration
Imports WebLinkCommon.License
Imports System.Security.Cryptography

Public Class LFDSHelper
    Public Shared Sub SetLFDSConfigurations(ByVal realm As String)
        Dim issuer As String = String.Empty
        Dim wlVirtualDirectory As WLVirtualDirectory = Nothing
        ' The issuer comes from this virtual directory's settings and the realm from the caller.
        ' If either is empty or not an absolute URL, a debug line is logged and nothing is
        ' changed.
        If WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName, wlVirtualDirectory) Then
            issuer = wlVirtualDirectory.LFDSIssuerURL
        End If
        Dim uriResult As Uri = Nothing
        If String.IsNullOrEmpty(issuer) Or Not Uri.TryCreate(issuer, UriKind.Absolute, uriResult) Then
            Logger.WriteLogEntry("Federated Authentication Issuer not a valid URL.", WLLogLevel.Debug)
            Return
        End If

        'Latest version of ACS issuers have a slash that resource managers don't have
        If Not issuer.EndsWith("/") Then
            ' Both issuer and realm get a trailing slash, so a realm ending in /WebLink ends in
            ' /WebLink/; a value that already ends in / is kept as it is.
            issuer = issuer + "/"
        End If

        If String.IsNullOrEmpty(realm) Or Not Uri.TryCreate(realm, UriKind.Absolute, uriResult) Then
            Logger.WriteLogEntry("Federated Authentication Realm not a valid URL.", WLLogLevel.Debug)
            Return
        End If

        'Realm is used to create request URL in WSFederationAuthenticationModule. 
        If Not realm.EndsWith("/") Then
            realm += "/"
        End If

        Dim fedModule = TryCast(System.IdentityModel.Services.FederatedAuthentication.WSFederationAuthenticationModule, WSFederationAuthenticationModule)
        ' Nothing is configured when the application has no WS-Federation module.
        If Not fedModule Is Nothing Then
            Try
                ' An LFDSLicenseDatabase app setting overrides the realm from the license. For
                ' example, the value "db1" gives the home realm "urn:obnevio:lfdsdb:db1".
                Dim homeRealmValue As String = WebConfigurationManager.AppSettings("LFDSLicenseDatabase")
                If String.IsNullOrEmpty(homeRealmValue) Then
                    homeRealmValue = LicenseInfo.LFDSRealm
                End If

                fedModule.Issuer = issuer
                fedModule.Realm = realm
                fedModule.PassiveRedirectEnabled = True
                ' The home realm is the fixed urn prefix followed by the setting or license value.
                fedModule.HomeRealm = "urn:obnevio:lfdsdb:" & homeRealmValue

                ' Setting the values in both the config objects
                Dim wsFederationConfiguration As System.IdentityModel.Services.Configuration.WsFederationConfiguration = System.IdentityModel.Services.FederatedAuthentication.FederationConfiguration.WsFederationConfiguration
                ' The module and the federation configuration get the same four values, so they
                ' agree.
                If Not wsFederationConfiguration Is Nothing Then
                    wsFederationConfiguration.Issuer = issuer
                    wsFederationConfiguration.Realm = realm
                    wsFederationConfiguration.PassiveRedirectEnabled = True
                    wsFederationConfiguration.HomeRealm = "urn:obnevio:lfdsdb:" & homeRealmValue
                End If
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Fatal)
            End Try
        End If
    End Sub

    Public Shared Sub AddLFDSSigningKeyFromLicenseFile()
        Dim fedModule = TryCast(System.IdentityModel.Services.FederatedAuthentication.WSFederationAuthenticationModule, WSFederationAuthenticationModule)

        If Not fedModule Is Nothing Then
            Try
                ' The license bytes are read as a CSP key blob into an RSA provider, which is then
                ' added as a trusted signing key. A bad or missing blob is logged at Fatal level,
                ' and no key is added.
                Dim signingKeyBytes() As Byte = WebLinkCommon.License.LicenseInfo.TokenSigningKey
                Dim signingKeyProvider = New RSACryptoServiceProvider()
                signingKeyProvider.ImportCspBlob(signingKeyBytes)
                LFDSHelper.GetIdentityService().AddTrustedSigningKey(signingKeyProvider)
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Fatal)
            End Try
        End If
    End Sub

    Public Shared Sub DisableLFDSConfigurations()
        Try
            Dim config As System.Configuration.Configuration = WebConfigurationManager.OpenWebConfiguration("~")
            Dim authSection As AuthenticationSection = CType(config.GetSectionGroup("system.web"), SystemWebSectionGroup).Authentication
            ' Saving web.config makes ASP.NET restart the application, so the file is only written
            ' when the mode differs, which avoids a restart on every start.
            If authSection.Mode <> AuthenticationMode.Windows Then
                authSection.Mode = AuthenticationMode.Windows
                config.Save()
            End If

            ' Clear the WSFederationAuthenticationModuleCookie cookie.
            Dim cookieHandler As CookieHandler = System.IdentityModel.Services.FederatedAuthentication.FederationConfiguration.CookieHandler
            If Not cookieHandler Is Nothing Then
                Dim wsFederationCookieName As String = cookieHandler.Name
                Dim wsFederationCookie = HttpContext.Current.Request.Cookies(wsFederationCookieName)
                If Not wsFederationCookie Is Nothing Then
                    ' The cookie is removed from the response first, so the expired copy set below
                    ' replaces any already queued; a date ten days back and an empty value make
                    ' the browser delete it.
                    HttpContext.Current.Response.Cookies.Remove(wsFederationCookieName)
                    wsFederationCookie.Expires = DateTime.Now.AddDays(-10)
                    wsFederationCookie.Value = Nothing
                    HttpContext.Current.Response.SetCookie(wsFederationCookie)
                End If
            End If
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try
    End Sub

    Public Shared Sub EnableLFDSConfigurations()
        Try
            Dim config As System.Configuration.Configuration = WebConfigurationManager.OpenWebConfiguration("~")
            Dim authSection As AuthenticationSection = CType(config.GetSectionGroup("system.web"), SystemWebSectionGroup).Authentication
            ' As with disabling, web.config is only saved when the mode actually changes.
            If authSection.Mode <> AuthenticationMode.None Then
                authSection.Mode = AuthenticationMode.None
                config.Save()
            End If
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default LFDS identity service instance
    ''' </summary>
    ''' <returns>the default LFDS identity service</returns>
    Public Shared Function GetIdentityService() As LFIdentityService
        Dim service As LFDSIdentityService = LFDSIdentityService.DefaultInstance
        ' The setting is read on each call, defaults to False, and is written to the shared
        ' default instance, so it applies to every user of that instance.
        CType(service, LFIdentityService).UseAltService = WLConfigHelper.GetBooleanValue(ConfigurationManager.AppSettings("UseAlternativeLicenseManagerService"), False)
        Return service
    End Function
End Class
