using System;
using System.Security.Cryptography;
using TimeZoneConverter;
using WLConfigUtility;

namespace WebLinkCommon
{
    [Serializable]
    public class ConnectionLocale
    {
        public string windowsTimeZoneName;
        public int currentTimeZoneOffset;
        public string timeZoneId;

        /// <summary>
        /// timeZoneName is an IANA id. On a failed conversion only the offset is kept, and the
        /// exception is logged at debug level.
        /// </summary>
        public void SetTimeZoneInfo(string timeZoneName, int currentTimeZoneOffset)
        {
            // Nail down Offset as negative of the native value, since in .NET
            // (and W3 standard for GMT values), negative numbers indicate
            // locations East of Greenwich.
            this.currentTimeZoneOffset = 0 - currentTimeZoneOffset;
            try
            {
                windowsTimeZoneName = TZConvert.IanaToWindows(timeZoneName);

                TimeZoneInfo tzInfo;
                if (TZConvert.TryGetTimeZoneInfo(timeZoneName, out tzInfo))
                {
                    timeZoneId = tzInfo.Id;
                }
            }
            catch (Exception ex) // debug because no user does anything with this property and not exposed in UI
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Debug);
            }
        }

        /// <summary>
        /// Get offset at particular date. Different timezones have different offsets for different dates. 
        /// For example, "PST" is -480min for most dates but -420min during daylight savings.
        /// 
        /// If there is no timezone set OR if there's an unexpected issue, return currentTimeZoneOffset
        /// </summary>
        public double GetTimeZoneOffsetForDate(DateTime dt)
        {
            // timeZoneId is tried first, then the Windows name. If neither is set, or lookup
            // fails, the stored currentTimeZoneOffset is returned.
            try
            {
                TimeZoneInfo timeZone = null;
                if (!string.IsNullOrEmpty(timeZoneId))
                {
                    //preferred method - use native id
                    timeZone = TZConvert.GetTimeZoneInfo(timeZoneId);
                }
                else if (!string.IsNullOrEmpty(windowsTimeZoneName))
                {
                    timeZone = TZConvert.GetTimeZoneInfo(windowsTimeZoneName);
                }

                //get offset for specific date
                if(timeZone != null)
                {
                    // The offset depends on the given date, so daylight saving time is applied.
                    var dtOffset = timeZone.GetUtcOffset(dt);
                    double dtOffsetMinutes = dtOffset.TotalMinutes;
                    return dtOffsetMinutes;
                }
            }
            catch (Exception ex) //debug because no user interface exposes this and few requests use this
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Debug);
            }

            return currentTimeZoneOffset;
        }
    }
}
