/*
 * Records where a device was when a user logged in, for business units licensed for analytics
 * reports. It finds the analytics device log for the user and login time, resolves the posted
 * latitude and longitude through AnalyticsHelper.GetLocation, and copies any returned place fields
 * onto the log. It then saves the log and sets a cookie marking the location accuracy as high.
 * Every path that completes returns 204.
 */
namespace Cybevex.ApiControllers
{
    using Cybevex.Common.Web;
    using Cybevex.Controller;
    using Cybevex.Model;
    using Newtonsoft.Json.Linq;
    using System;
    using System.Globalization;
    using System.Web;
    using System.Web.Http;

    /// <summary>
    /// Device location logging
    /// </summary>
    /// <example>POST /api/v1/log</example>
    [Common.BearerTokenAuthorize]
    [RoutePrefix("api/v1/log")]
    public class LogController : ApiController
    {
        /// <summary>
        /// Logging analytics device log
        /// </summary>
        /// <param name="postInProgress">JSON containing businessUnitGuid, userGuid, loginTimeUtc, latitude, longitude</param>
        /// <response code="200">Success</response>
        /// <response code="400">Bad Request</response>
        public IHttpActionResult Post([FromBody] JObject postInProgress)
        {
            Guid businessUnitGuid = Common.UserSettings.BusinessUnit;
            // Without the analytics module the body is not read and the request still returns 204.
            if (LicenseController.HasModule(businessUnitGuid, CybevexModule.AnalyticsReports))
            {
                Guid userGuid = Common.UserSettings.UserGuid;
                // Parsed with the current culture, while latitude and longitude below use the
                // invariant culture.
                DateTime loginTimeUtc = DateTime.Parse((string)postInProgress["loginTimeUtc"]);

                // Analytics
                AnalyticsDeviceLog deviceLog = AnalyticsController.GetAnalyticsDeviceLog(userGuid, loginTimeUtc, true);

                // When no device log matches the user and login time, nothing is stored.
                if (deviceLog != null)
                {
                    decimal latitude = decimal.Parse((string)postInProgress["latitude"], CultureInfo.InvariantCulture);
                    decimal longitude = decimal.Parse((string)postInProgress["longitude"], CultureInfo.InvariantCulture);
                    // The key comes from the business unit's global options. When none is set, a
                    // fixed literal is passed to the lookup instead.
                    string googleMapsApiKey = GlobalOptionsController.GetGoogleMapsApiKey(businessUnitGuid, false);
                    if (string.IsNullOrWhiteSpace(googleMapsApiKey))
                    {
                        googleMapsApiKey = "YOUR_GOOGLE_MAPS_API_KEY";
                    }

                    var locationData = AnalyticsHelper.GetLocation(
                        latitude,
                        longitude,
                        googleMapsApiKey);

                    // An empty result leaves the device log unchanged, including its coordinates
                    // and accuracy.
                    if (locationData.Count > 0)
                    {
                        // Only keys present in the result are copied, so fields the lookup does
                        // not return keep their earlier values.
                        if (locationData.ContainsKey("city"))
                        {
                            deviceLog.City = locationData["city"];
                        }
                        if (locationData.ContainsKey("region_name"))
                        {
                            deviceLog.Region = locationData["region_name"];
                        }
                        if (locationData.ContainsKey("region_code"))
                        {
                            deviceLog.RegionCode = locationData["region_code"];
                        }
                        if (locationData.ContainsKey("country_name"))
                        {
                            deviceLog.Country = locationData["country_name"];
                        }
                        if (locationData.ContainsKey("country_code"))
                        {
                            deviceLog.CountryCode = locationData["country_code"];
                        }
                        if (locationData.ContainsKey("zip_code"))
                        {
                            deviceLog.PostalCode = locationData["zip_code"];
                        }

                        deviceLog.Latitude = latitude;
                        deviceLog.Longitude = longitude;
                        deviceLog.LocationAccuracy = LocationAccuracy.High;
                        // The update is keyed by the same user and login time used to fetch the
                        // log.
                        AnalyticsController.UpdateAnalyticsDeviceLog(userGuid, deviceLog, loginTimeUtc);
                        // The cookie name includes the user guid, so each user on a browser gets a
                        // separate flag; it lasts one day and is not readable from script.
                        var cookieLocationAccuracy = new HttpCookie(userGuid.ToString() + "_locationAccuracy", "High")
                        {
                            Path = "/",
                            Expires = DateTime.UtcNow.AddDays(1),
                            HttpOnly = true
                        };
                        HttpContext.Current.Response.Cookies.Add(cookieLocationAccuracy);
                    }
                }
            }
            return StatusCode(System.Net.HttpStatusCode.NoContent);
        }
    }
}
