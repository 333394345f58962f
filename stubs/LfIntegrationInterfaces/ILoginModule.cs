// Stand-in for the integration plug-in interface ILoginModule, read from the config section obnevio.integrations/loginModule.
using System.Web;

namespace LfIntegrationInterfaces
{
    /// <summary>
    /// A login plug-in that is called before and after a repository sign-in.
    /// </summary>
    public interface ILoginModule
    {
        /// <summary>
        /// Called before the sign-in; may change the user name and password and keep data for
        /// OnAfterLogin. Returning false refuses the sign-in.
        /// </summary>
        bool OnBeforeLogin(string serverName, string repositoryName, HttpRequest request, ref string username, ref string password, ref object pluginData);

        /// <summary>
        /// Called after a successful sign-in with the data OnBeforeLogin kept.
        /// </summary>
        void OnAfterLogin(string serverName, string repositoryName, string username, object pluginData);
    }
}
