using System;

namespace WebLinkControls
{
    /// <summary>
    /// Type that contains information about an AD trustee
    /// </summary>
    [Serializable]
    public class ADTrustee
    {
        /// <summary>
        /// Fields are readonly, so a trustee cannot change after construction.
        /// </summary>
        public readonly string DisplayName;
        public readonly string TrusteeSid;

        /// <summary>
        /// .ctor
        /// </summary>
        /// <param name="dispName">The display name of the trustee</param>
        /// <param name="sid">The SID of the trustee</param>
        public ADTrustee(string dispName, string sid)
        {
            this.DisplayName = dispName;
            this.TrusteeSid = sid;
        }
    }

}
