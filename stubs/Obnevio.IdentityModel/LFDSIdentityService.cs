// Stand-in for the identity-service client's LFDSIdentityService: one shared instance, no identity service behind it.
namespace Obnevio.IdentityModel
{
    /// <summary>
    /// The directory server's identity service.
    /// </summary>
    public class LFDSIdentityService : LFIdentityService
    {
        private static readonly LFDSIdentityService s_defaultInstance = new LFDSIdentityService();

        /// <summary>
        /// The shared instance; every caller gets the same object.
        /// </summary>
        public static LFDSIdentityService DefaultInstance
        {
            get { return s_defaultInstance; }
        }
    }
}
