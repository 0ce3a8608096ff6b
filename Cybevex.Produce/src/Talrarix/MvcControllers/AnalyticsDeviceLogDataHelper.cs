using System;
using System.Globalization;
using System.Security.Claims;
using System.Web;
using Cybevex.Common.Web;

namespace Talrarix.MvcControllers
{
    public static class AnalyticsDeviceLogDataHelper
    {
        /// <summary>
        /// The signed-in user's location for the usage logs (latitude, longitude; null when location
        /// tracking is off or unknown) and, in loginTimeUtc, the sign-in time ("Timestamp" claim).
        /// </summary>
        public static (decimal?, decimal?) GetAnalyticsDeviceLogData(ref DateTime? loginTimeUtc)
        {
            return GetAnalyticsDeviceLogData(ref loginTimeUtc, (decimal?)null, null);
        }

        /// <summary>
        /// As above, but a location the browser reported (latitude and longitude both given) is used as it is.
        /// </summary>
        public static (decimal?, decimal?) GetAnalyticsDeviceLogData(ref DateTime? loginTimeUtc, decimal? latitude, decimal? longitude)
        {
            string timestamp = ((HttpContext.Current?.User as ClaimsPrincipal) ?? ClaimsPrincipal.Current)?.FindFirst("Timestamp")?.Value;
            if (DateTime.TryParse(timestamp, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out DateTime login))
            {
                loginTimeUtc = login;
            }

            if (latitude.HasValue && longitude.HasValue)
            {
                return (latitude, longitude);
            }

            return AnalyticsHelper.GetLocation(HttpContext.Current, UserSettings.BusinessUnit, ApplicationSettings.LocationApiUrl);
        }

        /// <summary>
        /// As above, with the location as the text the callers hold (invariant culture; empty when unknown).
        /// </summary>
        public static (decimal?, decimal?) GetAnalyticsDeviceLogData(ref DateTime? loginTimeUtc, string latitude, string longitude)
        {
            return GetAnalyticsDeviceLogData(ref loginTimeUtc, ToDecimal(latitude), ToDecimal(longitude));
        }

        private static decimal? ToDecimal(string value)
        {
            return decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out decimal result) ? result : (decimal?)null;
        }
    }
}
