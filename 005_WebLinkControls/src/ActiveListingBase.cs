/*
 * Gives the active listing holders one place to dispose objects without letting failures escape. A
 * null argument does nothing, NoConnectionException is ignored, and any other exception is logged
 * as a warning. The Listing setters depend on this, so replacing a listing never throws from
 * disposal.
 */
using System;
using Obnevio.RepositoryAccess;
using WLConfigUtility;

namespace WebLinkControls
{
    [Serializable]
    public class ActiveListingBase
    {

        public void DisposeListingObject(EntryListingBase theListing)
        {
            if (theListing != null)
            {
                try
                {


                    // The listing is disposed only while its session is authenticated; otherwise
                    // it is left as is. An exception thrown while reading Session is caught by the
                    // same handlers.
                    if (theListing.Session.IsAuthenticated)
                    {
                        theListing.Dispose();
                    }
                }
                catch (NoConnectionException)
                {
                    // This is expected when doing DisposeObject
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.Warning);
                }
            }
        }

        /// <summary>
        /// Static and typed on IDisposable, so it skips the session check that DisposeListingObject
        /// makes.
        /// </summary>
        public static void DisposeObject(IDisposable theObj)
        {
            if (theObj != null)
            {
                try
                {
                    theObj.Dispose();
                }
                catch (NoConnectionException)
                {
                    // This is expected when doing DisposeObject
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.Warning);
                }
            }
        }
    }
}
