/*
 * Declares an empty public class whose only member is a parameterless constructor that does
 * nothing.
 */
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Security.Principal;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using System.Web;
using WLConfigUtility;
using WebLinkCommon;
using Obnevio.IdentityModel;

namespace WebLinkControls
{
	public class EmlPreview
	{
        public EmlPreview()
		{			
		}

		
		
	}
}
