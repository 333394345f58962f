/*
 * Signals a non-OK, empty or null metadata service reply.
 */
using System;

namespace WebLinkControls
{
    [Serializable]
    public class MetadataServiceExeption : Exception
    {
        public MetadataServiceExeption(string msg) : base(msg)
        {

        }
    }
}
