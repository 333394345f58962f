/*
 * Exposes a web method that builds a customization helper from the repository's account ID and the
 * web-storage setting, then returns the main logo source that helper reports.
 */
using System.Web;
using System.Web.SessionState;

using Obnevio.IdentityModel;

using WLConfigUtility;
using WebLinkControls.HttpHandlers;

namespace WebLinkControls
{
    class CustomizationService : BaseIHttpHandlerClass
    {
        [WLWebMethod]
        public string GetMainLogoSrc(string repoName)
        {
            var customizationHelper = new CustomizationHelper(WLConnectionManager.GetAccountId(repoName), WLConfigHelper.UseWebStorage, "");
            return customizationHelper.GetMainLogoSrc();
        }
    }
}
