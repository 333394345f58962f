/*
 * Code-behind for the designer's main page. It prepares values the markup reads and sets the
 * content security policy header. Those values are the page title, a per-instance nonce, the app
 * picker script tag and a JSON login hint. The constructor creates the nonce first, so Page_Init
 * can embed it in the script tag and Page_Load can pass the same value to the CSP generator.
 * Page_Init also sets text direction from the browser language, and Page_Load serializes the first
 * configured virtual directory name for the client.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Web;
using System.Web.Configuration;
using System.Web.Script.Serialization;
using System.Web.UI.HtmlControls;
using WebLinkControls;
using WLConfigUtility;
using WLWebDesigner.HttpHandlers;

namespace WLWebDesigner
{
	public class Index : System.Web.UI.Page
	{
		public const string DesignerTitleCloud = "Public Portal Designer";
		public const string DesignerTitleSelfHosted = "WebLink Designer";
		private string loginInfosJson;
		protected System.Web.UI.HtmlControls.HtmlGenericControl designerPage;

		public string CdnHostPath = "";
		public string NavBarPath = "";
		public string NavBarVersion = "";
		public string AppPickerScriptDeclaration = "";
		/// <summary>
		/// Chosen once per page instance from the cloud-mode setting.
		/// </summary>
		public string PageTitle = WLConfigHelper.CloudMode ? DesignerTitleCloud : DesignerTitleSelfHosted;

		protected readonly string PageNonce = "";

		protected Index()
		{
			// Generate a nonce and add it to the PageNonce
			var buf = new byte[20];
			using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create())
			{
				rng.GetBytes(buf);
				// 20 random bytes encode to a 28-character Base64 string, which can contain '+',
				// '/' and '='. That is why it is attribute-encoded before being written into
				// markup and the header.
				PageNonce = System.Web.HttpUtility.HtmlAttributeEncode(Convert.ToBase64String(buf));
			}
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			StoreLoginInfo();

			// For Arabic cultures the current culture is replaced by a new CultureInfo built from
			// the same IETF tag.
			if (System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag.StartsWith("ar", StringComparison.InvariantCultureIgnoreCase))
			{
				var farsiNum = new System.Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag);
				System.Threading.Thread.CurrentThread.CurrentCulture = farsiNum;
			}

			// Removing first ensures the response carries one CSP header, built from the
			// UseSecurityHeaders setting and this page's nonce.
			Response.Headers.Remove("Content-Security-Policy");
			Response.Headers.Add("Content-Security-Policy", WebLinkCommon.ContentSecurityPolicy.GenerateCSPHeaders(((IConfigurationData)ConfigurationData.LocalConfiguration).GlobalSettings.UseSecurityHeaders, PageNonce));
		}

		private void StoreLoginInfo()
		{
			// Takes the first configured virtual directory; an empty list makes the indexer throw.
			string vdirName = new ConfigurationService().GetVirtualDirectoryNames()[0];
			var loginInfoObj = new LoginParams
			{
				vdirName = vdirName
			};
			JavaScriptSerializer serializer = new JavaScriptSerializer();
			LoginInfosJson = serializer.Serialize(loginInfoObj);
		}

		protected void Page_Init(object sender, EventArgs e)
		{
			var langDir = "ltr";
			try
			{
				// Only the first Accept-Language entry decides the direction, and any exception
				// leaves the page left-to-right.
				if (Request.UserLanguages != null && Request.UserLanguages.Length > 0
					&& Request.UserLanguages.FirstOrDefault().StartsWith("ar"))
				{
					langDir = "rtl";
				}
			}
			catch (Exception)
			{
			}

			this.designerPage.Attributes.Add("dir", langDir);
			// Appending keeps classes already set in markup; for example, class "designer" becomes
			// "designer rtl".
			if (!string.IsNullOrEmpty(this.designerPage.Attributes["class"]))
			{
				// Use a space before the new key value pair
				this.designerPage.Attributes["class"] += " " + langDir;
			}
			else
			{
				this.designerPage.Attributes.Add("class", langDir);
			}

			CdnHostPath = ConfigurationManager.AppSettings["CdnHostPath"];
			NavBarPath = ConfigurationManager.AppSettings["NavBarPath"];
			NavBarVersion = ConfigurationManager.AppSettings["NavBarVersion"];
			// The three settings are concatenated without separators, so they must supply their
			// own slashes. If any of them is empty, no script tag is emitted.
			if (!string.IsNullOrEmpty(CdnHostPath) && !string.IsNullOrEmpty(NavBarPath) && !string.IsNullOrEmpty(NavBarVersion))
			{
				AppPickerScriptDeclaration = "<script src=\"" + CdnHostPath + NavBarPath + NavBarVersion + "/app-picker/appPicker.js\" nonce=\"" + PageNonce + "\"></script>";
			}
		}

		private static void  ParseLanguageCookieString(string cookieString, out string langCode, out string cultureCode)
		{
			// cookieString = 'c=NL-NL|f=Arial|uic=NL|b=14px|t=1530831880363'
			string[] cookieContent = cookieString.Split('|');
			langCode = "";
			cultureCode = "";
			foreach (var content in cookieContent)
			{
				if (content.StartsWith("c="))
				{
					// Replace removes every "c=" occurrence. The sample cookie yields "NL-NL" here
					// and "NL" from the uic entry, and missing keys leave empty strings.
					cultureCode = content.Replace("c=", "");
				}
				else if (content.StartsWith("uic="))
				{
					langCode = content.Replace("uic=", "");
				}
			}
		}

		public String LoginInfosJson
		{
			get { return loginInfosJson; }
			set { loginInfosJson = value; }
		}

        public string GetStaticResourceURL(string path)
        {
            return WebLinkCommon.WLVersion.GetStaticResourceURL(path);
        }

		/// <summary>
		/// Serialized by StoreLoginInfo into LoginInfosJson.
		/// </summary>
		public class LoginParams
		{
			public string vdirName;
		}
	}
}
