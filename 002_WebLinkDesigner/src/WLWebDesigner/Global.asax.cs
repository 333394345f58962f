/*
 * Hooks the ASP.NET application and session events to set the logging source, pick each request's
 * culture, gate access, harden the session cookie and clean up when a session ends. Session_Start
 * stores the request culture in the session under "lang", and PreRequestHandlerExecute later
 * prefers that stored value over the request headers. Access is checked in two stages.
 * AuthenticateRequest applies only in cloud mode and requires an administrator role claim.
 * PostAuthenticateRequest applies only to self-hosted, non-local requests and requires membership
 * in the local admin group or in built-in Administrators. Session_End runs four independent
 * cleanups for the ending session ID.
 */
using Obnevio.WebAccess.WebStorage;
using Obnevio.WebLink.Resources;
using System;
using System.Configuration;
using System.IdentityModel.Services;
using System.Linq;
using System.Security.Principal;
using System.Web;
using System.Web.Configuration;
using System.Web.Security;
using WebLinkCommon;
using WebLinkControls;
using WLConfigUtility;

namespace WLWebDesigner
{
	public class Global : System.Web.HttpApplication
	{
		protected void Application_Start(object sender, EventArgs e)
		{
			// SourceName must be set at startup
			Logger.SourceName = Logger.DESIGNER_SOURCE_NAME;
		}

		/// <summary>
		/// Read from session-state configuration in Session_Start. It is an instance field, so on
		/// an application instance where no session has started yet it stays null and EndRequest
		/// matches no cookie.
		/// </summary>
		private string AspNetSessionCookieName;

		protected void Session_Start(object sender, EventArgs e)
		{
			Language.SetThreadCulture(Request);
			// Stores the culture just chosen from the request, so later requests in this session
			// reuse it in PreRequestHandlerExecute instead of re-reading headers.
			Session["lang"] = System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag;

			AspNetSessionCookieName = ((SessionStateSection)ConfigurationManager.GetSection("system.web/sessionState")).CookieName;
		}

		protected void Application_BeginRequest(object sender, EventArgs e)
		{
			// Check the supported browsers
			if (UnsupportedBrowser.RedirectToBrowserUnsupportedPage(Request))
			{
				Response.ContentType = "text/html";
				// Transfers on the server with preserveForm true, so the client keeps its original
				// URL and the query string and form values carry over to the unsupported-browser
				// page.
				Server.Transfer("~/BrowserUnsupported.aspx", true);
			}
		}

		protected void Application_EndRequest(object sender, EventArgs e)
		{
			// Apply additional cookie security settings: "secure" and "httpOnly"
			// This method targets ASP.NET Session cookies
			foreach (string allKey in Response.Cookies.AllKeys)
			{
				// The cookie name is compared case-insensitively with the configured session
				// cookie name; other cookies pass through this loop unchanged.
				if (string.Equals(allKey, AspNetSessionCookieName, StringComparison.InvariantCultureIgnoreCase))
				{
					// SetSecure is given the request as well as the cookie, while HttpOnly is
					// applied without any request input.
					CookieUtil.SetSecure(Response.Cookies[allKey], Request);
					CookieUtil.SetHttpOnly(Response.Cookies[allKey]);
				}
			}
		}

		protected void Application_PreRequestHandlerExecute(object sender, EventArgs e)
		{
			// Session can be null here for handlers without session state. In that case, or before
			// a language was stored, the culture is taken from the request again.
			if (Context.Session != null && Context.Session["lang"] != null)
			{
				Language.SetThreadCulture(Context.Session["lang"] as string, "");
			}
			else
			{
				Language.SetThreadCulture(Request);
			}
		}

		protected void Application_AuthenticateRequest(object sender, EventArgs e)
		{
			var isForbidden = false;
			try
			{
				if (WLConfigHelper.CloudMode && HttpContext.Current != null && HttpContext.Current.User != null)
				{
					// Set before the claim lookup, so any exception below (for example a
					// non-claims identity making the cast yield null) leaves the request forbidden
					// and answered with 403.
					isForbidden = true;
					// Passes only with a claim of this roles type whose value contains the
					// administrator role text as a substring; with no such claim admin_role is
					// null.
					var admin_role = (HttpContext.Current.User.Identity as System.Security.Claims.ClaimsIdentity).Claims.Where(claim => claim.Type == "http://obnevio.com/identity/claims/catalyst/roles"
																			   && claim.Value.Contains("PublicPortalAdministrator")).FirstOrDefault();
					isForbidden = (admin_role == null);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			if (isForbidden)
			{
				Response.StatusCode = 403;
				Response.End();
			}
		}

		protected void Application_PostAuthenticateRequest(object sender, EventArgs e)
		{
			try
			{
				// Runs only for self-hosted installs, and requests from the local machine skip the
				// group check entirely.
				if (!WLConfigHelper.CloudMode && HttpContext.Current != null && HttpContext.Current.User != null && !HttpContext.Current.Request.IsLocal)
				{
					var isAuthorized = false;
					try
					{
						// Reads the authentication mode from the web.config at the application
						// root on each request.
						var section = WebConfigurationManager.OpenWebConfiguration("~").GetSectionGroup("system.web") as SystemWebSectionGroup;
						var authenticationMode = section.Authentication;
						WindowsIdentity userIdentity = null;
						if (authenticationMode.Mode == AuthenticationMode.Windows)
						{
							userIdentity = HttpContext.Current.User.Identity as WindowsIdentity;
							// An anonymous Windows user gets 401, which asks for credentials,
							// rather than 403.
							if (userIdentity.IsAnonymous)
							{
								Response.StatusCode = 401;
								Response.End();
							}
						}
						else if (authenticationMode.Mode == AuthenticationMode.None)
						{
							// In mode None the user arrives as claims, so the UPN claim is turned
							// into a WindowsIdentity and the same group checks below can run.
							var upn = (HttpContext.Current.User.Identity as System.Security.Claims.ClaimsIdentity).Claims.Where(claim => claim.Type == "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/upn").FirstOrDefault();
							if (upn != null)
							{
								userIdentity = new WindowsIdentity(upn.Value);
							}
						}

						if (userIdentity != null)
						{
							var userPrincipal = new WindowsPrincipal(userIdentity);

							// check if the user is in WLAdmin group
							using (System.DirectoryServices.AccountManagement.PrincipalContext context = new System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Machine))
							{
								// Looks up the admin group by SAM account name on the local
								// machine. If that group does not exist, only the Administrators
								// check below can grant access.
								using (System.DirectoryServices.AccountManagement.GroupPrincipal group = System.DirectoryServices.AccountManagement.GroupPrincipal.FindByIdentity(context, System.DirectoryServices.AccountManagement.IdentityType.SamAccountName, WLConfigHelper.ADMIN_GROUP_NAME))
								{
									if (group != null)
									{
										// Membership is tested by the group's SID. The built-in
										// Administrators check after this block is OR-ed in, so
										// either one grants access.
										isAuthorized = userPrincipal.IsInRole(group.Sid);
									}
								}
							}

							// check if the user is an administrator
							isAuthorized |= userPrincipal.IsInRole(WindowsBuiltInRole.Administrator);
						}
					}
					catch (Exception ex)
					{
						Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
					}

					// Also reached when the mode is neither Windows nor None, when no UPN claim
					// exists, or when any lookup threw; each of these leaves isAuthorized false
					// and yields 403.
					if (!isAuthorized)
					{
						Response.StatusCode = 403;
						Response.End();
					}
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}
		}

		protected void Application_Error(object sender, EventArgs e)
		{
		}

		protected void Session_End(object sender, EventArgs e)
		{
			try
			{
				// Each cleanup has its own try, so a failure in one, such as a missing session
				// object, still lets the remaining three run for this session ID.
				WLSession.GetSessionObject(Session).ConnectionManager.DisconnectAll();
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			try
			{
				WLSession.SessionEnded(Session.SessionID);
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			try
			{
				WLConnectionManager.ClearLoggedinRepositoryCache(Session.SessionID);
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			try
			{
				WebStorageUtil.ClearSessionInProcStorage(Session.SessionID);
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}
		}

		protected void Application_End(object sender, EventArgs e)
		{
		}
	}
}
