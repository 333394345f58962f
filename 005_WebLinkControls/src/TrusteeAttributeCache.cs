using System;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Holds the attributes of a trustee for one prefix, both as the repository
    /// collection and as a local lookup.
    /// </summary>
    [Serializable]
    public class TrusteeAttributeCache
    {
        public TrusteeAttributeCollection trusteeAttrObj;
        public Dictionary<string, string> cachedAttributes;
    }
}
