/*
 * Collects analytics data about a web request: the client IP address, browser and device details
 * parsed from the user agent, and a geographic location. GetIPAddress picks the first usable
 * address from the server variables. GetLocation(ref string, ...) builds a lookup URL from a
 * configured template and fetches JSON through GetResult, which retries and can replace the IP
 * with one reported by the service. ExtractLatitudeAndLongitude and PopulateDeviceLogLocationData
 * map the differing key names of several response shapes onto AnalyticsDeviceLog fields. The
 * coordinate overload of GetLocation reverse-geocodes a position into the same snake_case keys
 * that PopulateDeviceLogLocationData reads.
 */
using System;
using System.Globalization;
using System.Net;
using System.Collections.Specialized;
using System.IO;
using System.Collections.Generic;
using System.Web;
using UAParser;
using Cybevex.Model;
using Newtonsoft.Json;
using Cybevex.Controller;

namespace Cybevex.Common.Web
{
    public static class AnalyticsHelper
    {
        /// <summary>
        /// Returns (null, null) unless the business unit has the location-tracking module, its
        /// store-location option is on and a client IP is found. The IP passed by ref may be
        /// rewritten by the lookup, but that new value is discarded here.
        /// </summary>
        public static (decimal?, decimal?) GetLocation(HttpContext context, Guid businessUnitGuid, string apiUrl)
        {
            decimal? latitude = null;
            decimal? longitude = null;

            if (LicenseController.HasModule(businessUnitGuid, CybevexModule.UsageTrackingLocation))
            {
                if (GlobalOptionsController.GetStoreLocation(businessUnitGuid, true))
                {
                    string ipAddress = GetIPAddress(context.Request.ServerVariables);
                    if (!string.IsNullOrEmpty(ipAddress))
                    {
                        var locationDictionary = AnalyticsHelper.GetLocation(ref ipAddress, businessUnitGuid, apiUrl);
                        ExtractLatitudeAndLongitude(locationDictionary, ref latitude, ref longitude);
                    }
                }
            }

            return (latitude, longitude);
        }

        /// <summary>
        /// Tries four response shapes in a fixed order and takes the first that matches: numeric
        /// latitude/longitude, lat/lon, a "loc" string "lat,lon", then string latitude/longitude.
        /// If none matches, or the dictionary is empty, the ref values are left unchanged.
        /// </summary>
        private static void ExtractLatitudeAndLongitude(IReadOnlyDictionary<string, dynamic> locationDictionary, ref decimal? latitude, ref decimal? longitude)
        {
            if (locationDictionary.Count == 0)
            {
                return;
            }

            // Json.NET gives a JSON number with a fractional part as a double inside dynamic, so
            // this branch catches responses such as "latitude": 51.5.
            if (locationDictionary.ContainsKey("latitude") && locationDictionary["latitude"] is double)
            {
                latitude = Convert.ToDecimal(locationDictionary["latitude"]);
                longitude = Convert.ToDecimal(locationDictionary["longitude"]);
            }
            else if (locationDictionary.ContainsKey("lat"))
            {
                latitude = Convert.ToDecimal(locationDictionary["lat"]);
                longitude = Convert.ToDecimal(locationDictionary["lon"]);
            }
            else if (locationDictionary.ContainsKey("loc"))
            {
                // The dynamic value is expected to be a string, so Split yields the string[] that
                // the next line casts.
                var loc = locationDictionary["loc"].Split(',');

                // Only an exact pair is parsed: "40.71,-74.00" gives 40.71 and -74.00, while
                // "1,2,3" leaves both coordinates unset.
                if (((string[])loc).Length == 2)
                {
                    decimal latValue;
                    // The invariant culture makes "." the decimal separator whatever the server
                    // culture is. Each half is parsed on its own, so one coordinate can be set
                    // without the other.
                    if (Decimal.TryParse(loc[0], NumberStyles.Any, CultureInfo.InvariantCulture, out latValue))
                    {
                        latitude = latValue;
                    }
                    decimal longValue;
                    if (Decimal.TryParse(loc[1], NumberStyles.Any, CultureInfo.InvariantCulture, out longValue))
                    {
                        longitude = longValue;
                    }
                }
            }
            else if (locationDictionary.ContainsKey("latitude") && locationDictionary["latitude"] is string)
            {
                // Covers services that send coordinates as JSON strings, for example "latitude":
                // "51.5".
                decimal latValue;
                if (Decimal.TryParse(locationDictionary["latitude"], NumberStyles.Any, CultureInfo.InvariantCulture, out latValue))
                {
                    latitude = latValue;
                }
                decimal longValue;
                if (Decimal.TryParse(locationDictionary["longitude"], NumberStyles.Any, CultureInfo.InvariantCulture, out longValue))
                {
                    longitude = longValue;
                }
            }
        }

        /// <summary>
        /// Builds a device log from the request's platform, IP, parsed user agent and languages,
        /// then adds location data when an IP was found and the store-location option is enabled.
        /// No module-licence check is made here, unlike in GetLocation(HttpContext, ...).
        /// </summary>
        public static AnalyticsDeviceLog GetDeviceLogWeb(HttpContext context, Guid businessUnitGuid, string apiUrl)
        {
            AnalyticsDeviceLog analyticsDeviceLog = new AnalyticsDeviceLog();
            // The accuracy starts as Simulated and is raised to High only when
            // PopulateDeviceLogLocationData receives a non-empty lookup result.
            analyticsDeviceLog.LocationAccuracy = LocationAccuracy.Simulated;

            if (context.Request.Browser != null)
            {
                analyticsDeviceLog.Platform = context.Request.Browser.Platform;
            }

            if (context.Request.ServerVariables != null)
            {
                analyticsDeviceLog.IPAddress = GetIPAddress(
                    context.Request.ServerVariables);
            }

            // The UAParser parser supplies the browser family and version, the device brand and
            // model, and the OS family and version.
            var parser = Parser.GetDefault();
            if ((parser != null) && (context.Request.UserAgent != null))
            {
                var client = parser.Parse(context.Request.UserAgent);

                analyticsDeviceLog.Browser = client.UA.Family;
                int majorVersion;
                // Version parts arrive as strings, so empty or non-numeric parts leave the
                // matching property unset.
                if (int.TryParse(client.UA.Major, out majorVersion))
                {
                    analyticsDeviceLog.BrowserVersionMajor = majorVersion;
                }

                decimal minorVersion;
                // The minor version is stored as a decimal and parsed with the current culture, so
                // "5" becomes 5.
                if (Decimal.TryParse(client.UA.Minor, out minorVersion))
                {
                    analyticsDeviceLog.BrowserVersionMinor = minorVersion;
                }
                analyticsDeviceLog.Device = client.Device.Brand;
                analyticsDeviceLog.Model = client.Device.Model;
                analyticsDeviceLog.OS = client.OS.Family;

                int majorVersionOS;
                if (int.TryParse(client.OS.Major, out majorVersionOS))
                {
                    analyticsDeviceLog.OSVersionMajor = majorVersionOS;
                }

                decimal minorVersionOS;
                if (Decimal.TryParse(client.OS.Minor, out minorVersionOS))
                {
                    analyticsDeviceLog.OSVersionMinor = minorVersionOS;
                }
            }

            // A missing Accept-Language header gives an empty array instead of null.
            analyticsDeviceLog.Languages = (context.Request.UserLanguages == null ? new string[0] : context.Request.UserLanguages);

            // When no IP was resolved, the remote lookup is skipped entirely.
            if (!string.IsNullOrEmpty(analyticsDeviceLog.IPAddress))
            {
                if (GlobalOptionsController.GetStoreLocation(businessUnitGuid, true))
                {
                    PopulateDeviceLogLocationData(businessUnitGuid, apiUrl, analyticsDeviceLog);
                }
            }

            return analyticsDeviceLog;
        }

        /// <summary>
        /// The log's IP property cannot be passed by ref, so a copy is passed and written back.
        /// After the lookup the log holds whatever GetLocation and GetResult left: the original
        /// address, an address with its zone suffix removed, an address reported by the service, or
        /// an empty string or "check" for local addresses when the service reports none.
        /// </summary>
        public static void PopulateDeviceLogLocationData(Guid businessUnitGuid, string apiUrl, AnalyticsDeviceLog analyticsDeviceLog)
        {
            var ipAddressCopy = analyticsDeviceLog.IPAddress;
            var dictionary = GetLocation(ref ipAddressCopy, businessUnitGuid, apiUrl);
            analyticsDeviceLog.IPAddress = ipAddressCopy;

            // An empty dictionary means the lookup failed, so accuracy stays Simulated and no
            // location field is changed.
            if (dictionary.Count > 0)
            {
                analyticsDeviceLog.LocationAccuracy = LocationAccuracy.High;

                decimal? latitude = null;
                decimal? longitude = null;
                ExtractLatitudeAndLongitude(dictionary, ref latitude, ref longitude);

                // Each field checks alternative key names in priority order and takes the first
                // one present. This covers the snake_case keys (also produced by the coordinate
                // overload) and camelCase variants from other services.
                if (dictionary.ContainsKey("country_name"))
                {
                    analyticsDeviceLog.Country = dictionary["country_name"];
                }
                else if (dictionary.ContainsKey("countryName"))
                {
                    analyticsDeviceLog.Country = dictionary["countryName"];
                }

                if (dictionary.ContainsKey("country_code"))
                {
                    analyticsDeviceLog.CountryCode = dictionary["country_code"];
                }
                else if (dictionary.ContainsKey("countryCode"))
                {
                    analyticsDeviceLog.CountryCode = dictionary["countryCode"];
                }
                else if (dictionary.ContainsKey("country"))
                {
                    analyticsDeviceLog.CountryCode = dictionary["country"];
                }

                if (dictionary.ContainsKey("city"))
                {
                    analyticsDeviceLog.City = dictionary["city"];
                }
                else if (dictionary.ContainsKey("cityName"))
                {
                    analyticsDeviceLog.City = dictionary["cityName"];
                }

                if (dictionary.ContainsKey("region_name"))
                {
                    analyticsDeviceLog.Region = dictionary["region_name"];
                }
                else if (dictionary.ContainsKey("regionName"))
                {
                    // When "regionName" supplies the name, "region" is taken as the code. Without
                    // "regionName", "region" becomes the name instead.
                    analyticsDeviceLog.Region = dictionary["regionName"];
                    if (dictionary.ContainsKey("region"))
                    {
                        analyticsDeviceLog.RegionCode = dictionary["region"];
                    }
                }
                else if (dictionary.ContainsKey("region"))
                {
                    analyticsDeviceLog.Region = dictionary["region"];
                }

                // If present, "region_code" overrides any code set from "region" above.
                if (dictionary.ContainsKey("region_code"))
                {
                    analyticsDeviceLog.RegionCode = dictionary["region_code"];
                }

                if (dictionary.ContainsKey("zip_code"))
                {
                    analyticsDeviceLog.PostalCode = dictionary["zip_code"];
                }
                else if (dictionary.ContainsKey("zip"))
                {
                    analyticsDeviceLog.PostalCode = dictionary["zip"];
                }
                else if (dictionary.ContainsKey("zipCode"))
                {
                    analyticsDeviceLog.PostalCode = dictionary["zipCode"];
                }
                else if (dictionary.ContainsKey("postal"))
                {
                    analyticsDeviceLog.PostalCode = dictionary["postal"];
                }

                // Both coordinates are assigned even when null, so they replace any earlier values
                // on the log.
                analyticsDeviceLog.Latitude = latitude;
                analyticsDeviceLog.Longitude = longitude;

                if (dictionary.ContainsKey("time_zone"))
                {
                    analyticsDeviceLog.TimeZone = dictionary["time_zone"];
                }
                else if (dictionary.ContainsKey("timezone"))
                {
                    analyticsDeviceLog.TimeZone = dictionary["timezone"];
                }
                else if (dictionary.ContainsKey("timeZone"))
                {
                    analyticsDeviceLog.TimeZone = dictionary["timeZone"];
                }
            }
        }

        /// <summary>
        /// Checks forwarding headers before REMOTE_ADDR and returns the first value that parses as
        /// an IP. The result is normalised by IPAddress.ToString().
        /// </summary>
        public static string GetIPAddress(NameValueCollection serverVariables)
        {
            string[] ipHeaderOrder = new string[]{
             "HTTP_CLIENT_IP",
            "HTTP_X_FORWARDED_FOR", "HTTP_X_FORWARDED",
            "HTTP_X_CLUSTER_CLIENT_IP", "HTTP_FORWARDED_FOR",
            "HTTP_FORWARDED", "REMOTE_ADDR"
            };

            foreach (var headerName in ipHeaderOrder)
            {
                // Values are URL-decoded first, so an encoded colon such as "%3A" can be parsed.
                var ipString = WebUtility.UrlDecode(serverVariables.Get(headerName));
                if (String.IsNullOrEmpty(ipString))
                    continue;

                var reportedIp = ipString.Split(',')[0];

                IPAddress externalIp;
                if (IPAddress.TryParse(reportedIp, out externalIp))
                {
                    return externalIp.ToString();
                }

                var endsWith = reportedIp.Split(':');
                var lastOrDefault = endsWith[endsWith.Length - 1];
                // The first condition requires at least one colon; otherwise the whole string
                // equals its last segment.
                if (reportedIp != lastOrDefault && reportedIp.Length > lastOrDefault.Length)
                {
                    reportedIp = reportedIp.Substring(0, (reportedIp.Length - lastOrDefault.Length) - 1);

                    IPAddress strippedIp;
                    if (IPAddress.TryParse(reportedIp, out strippedIp))
                    {
                        return strippedIp.ToString();
                    }
                }
            }

            // An empty string is returned when no header yields an address, and callers check for
            // it.
            return String.Empty;
        }

        private static bool IsInternal(IPAddress toTest)
        {
            if (toTest.ToString().StartsWith("fd") ||
                toTest.ToString().StartsWith("fc00") ||
                toTest.ToString().StartsWith("fe80"))
            {
                return true;
            }

            byte[] bytes = toTest.GetAddressBytes();
            switch (bytes[0])
            {
                case 10:
                    return true;
                case 172:
                    return bytes[1] < 32 && bytes[1] >= 16;
                case 192:
                    return bytes[1] == 168;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Builds and sends the lookup request. Unparseable, private and loopback addresses are
        /// cleared so that the service reports on the caller's own public address; for ipstack URLs
        /// the literal "check" is sent instead. The ref parameter ends up holding the address that
        /// was sent, or the one the service reports back.
        /// </summary>
        public static Dictionary<string, dynamic> GetLocation(ref string ipAddress, Guid businessUnitGuid, string apiUrl)
        {
            IPAddress ip;
            if (!IPAddress.TryParse(ipAddress, out ip)
                || IsInternal(ip)
                || ipAddress == "::1"
                || ipAddress == "127.0.0.1"
                || ipAddress.ToLower().StartsWith("fe80::"))
            {
                //localhost
                ipAddress = "";

                //Check me ip if using this service
                if (apiUrl.ToLower().Contains("api.ipstack.com"))
                {
                    ipAddress = "check";
                }
            }

            // Drops an IPv6 zone suffix, so "2001:db8::1%3" becomes "2001:db8::1".
            if (ipAddress.Contains("%"))
            {
                ipAddress = ipAddress.Split('%')[0];
            }

            if (apiUrl.Contains("<ipaddress>"))
            {
                apiUrl = apiUrl.Replace("<ipaddress>", ipAddress);
            }
            else
            {
                apiUrl = apiUrl.EndsWith("/") ? apiUrl : apiUrl + "/";
                apiUrl += ipAddress;
            }

            if (apiUrl.EndsWith("&ip=") || apiUrl.Contains("&ip=&"))
            {
                //If you want to check your current ip address, you must not submit any IP address
                apiUrl = apiUrl.Replace("&ip=", "");
            }

            //Double slash in the address returns 400 bad request
            apiUrl = apiUrl.Replace("//json", "/json");

            // This empty dictionary is what a failed HTTPS attempt returns, which tells callers
            // that the lookup failed.
            var result = new Dictionary<string, dynamic>();
            WebRequest request = WebRequest.Create(apiUrl);
            // Plain-HTTP URLs are given a WebProxy built from the same URL, with bypass for local
            // addresses enabled.
            if (apiUrl.Contains("http://"))
            {
                var proxy = new WebProxy(apiUrl, true);
                request.Proxy = proxy;
            }
            // Each attempt is limited to two seconds.
            request.Timeout = 2000;
            return GetResult(ref ipAddress, request, result);
        }

        /// <summary>
        /// Reads the response body and deserializes it into a dictionary. An empty result or
        /// statusCode "ERROR" triggers up to five retries, 800 ms apart, each on a new request to
        /// the same URI. Afterwards, a blank or "check" address is replaced from the response. An
        /// exception on HTTPS is logged and returns the incoming result; on HTTP the request is
        /// re-sent once over HTTPS.
        /// </summary>
        private static Dictionary<string, dynamic> GetResult(ref string ipAddress, WebRequest varWebRequest, Dictionary<string, dynamic> result, int loop = 0)
        {
            try
            {
                var varResponse = varWebRequest.GetResponse();
                var json = default(string);
                using (var stream = varResponse.GetResponseStream())
                {
                    if (stream != null)
                    {
                        using (var dataStream = new StreamReader(stream))
                        {
                            json = dataStream.ReadToEnd();
                        }
                    }
                }

                if (json != null)
                {
                    result = JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(json);
                }

                // The loop value counts retries, so at most six requests are made per scheme. The
                // nested call's result replaces this one.
                if (loop < 5 && (result.Count == 0 || (result.ContainsKey("statusCode") && result["statusCode"] == "ERROR")))
                {
                    loop += 1;
                    System.Threading.Thread.Sleep(800);
                    WebRequest request = WebRequest.Create(varWebRequest.RequestUri);
                    if (varWebRequest.RequestUri.ToString().Contains("http://"))
                    {
                        var proxy = new WebProxy(varWebRequest.RequestUri, true);
                        request.Proxy = proxy;
                    }
                    request.Timeout = 2000;
                    result = GetResult(ref ipAddress, request, new Dictionary<string, dynamic>(), loop);
                }

                //Check api site for my address
                if (String.IsNullOrEmpty(ipAddress) || ipAddress == "check")
                {
                    // Services name the echoed address differently; "ip" is preferred, then
                    // "query", then "ipAddress".
                    if (result.ContainsKey("ip"))
                    {
                        ipAddress = result["ip"];
                    }
                    else if (result.ContainsKey("query"))
                    {
                        ipAddress = result["query"];
                    }
                    else if (result.ContainsKey("ipAddress"))
                    {
                        ipAddress = result["ipAddress"];
                    }
                }

                return result;
            }
            catch (Exception ex)
            {
                // An HTTPS failure ends the attempts. The error message, inner message and stack
                // trace go to the event log as a warning.
                if (varWebRequest.RequestUri.ToString().Contains("https://"))
                {
                    var errorMessage = ex.Message;
                    if (ex.InnerException != null)
                    {
                        errorMessage += "; " + ex.InnerException.Message;
                    }
                    errorMessage += "; " + ex.StackTrace;

                    EventLogController.Log("Unable to access ip location api: " + errorMessage, Cybevex.Model.EventLevel.Warning);

                    return result;
                }

                // An HTTP failure is re-sent as HTTPS with a new two-second timeout and the retry
                // count restarted at zero. Because HTTPS failures return at once, the scheme
                // switch happens at most once per chain.
                varWebRequest = WebRequest.Create(varWebRequest.RequestUri.ToString().Replace("http://", "https://"));
                varWebRequest.Timeout = 2000;
                return GetResult(ref ipAddress, varWebRequest, result);
            }
        }

        /// <summary>
        /// Reverse-geocodes coordinates with the geocode JSON endpoint. It maps the first result's
        /// address components onto country_name, country_code, region_name, region_code, city and
        /// zip_code, plus latitude and longitude. It returns an empty dictionary for a missing
        /// coordinate, an empty body, zero results on both tries or a non-OK status; after a logged
        /// exception it returns whatever entries were already added.
        /// </summary>
        public static Dictionary<string, string> GetLocation(decimal? latitude, decimal? longitude, string apiKey)
        {
            var output = new Dictionary<string, string>();

            //no values?  return an empty dictionary
            if (!(latitude.HasValue && longitude.HasValue)) return output;

            // The key is appended as a query parameter only when it is not blank. A null key
            // concatenates as nothing.
            if (!string.IsNullOrWhiteSpace(apiKey))
                apiKey = "&api=" + apiKey;

            // Invariant formatting keeps "." in the URL, so 51.5 is sent as "51.5" on any server
            // culture.
            var lat = Convert.ToString(latitude, System.Globalization.CultureInfo.InvariantCulture);
            var lon = Convert.ToString(longitude, System.Globalization.CultureInfo.InvariantCulture);

            var apiUrl = "https://maps.googleapis.com/maps/api/geocode/json?latlng="
                + lat + "," + lon + apiKey;

            try
            {
                string json;
                using (var wc = new System.Net.WebClient())
                    json = wc.DownloadString(apiUrl);

                if (string.IsNullOrEmpty(json))
                    return output;

                var geoCodeInfo = JsonConvert.DeserializeObject<dynamic>(json);

                // Zero results get one more attempt after a 1.1 second pause before giving up.
                if (geoCodeInfo.results.Count == 0)
                {
                    //The geocode API has a limit of 10 queries per second. If we hit the limit, sleep for a second and then try again.
                    System.Threading.Thread.Sleep(1100);
                    using (var wc = new System.Net.WebClient())
                        json = wc.DownloadString(apiUrl);

                    geoCodeInfo = JsonConvert.DeserializeObject<dynamic>(json);

                    if (geoCodeInfo.results.Count == 0)
                    {
                        return output;
                    }
                }
                // A non-OK status is logged together with the coordinates and yields an empty
                // dictionary.
                if (geoCodeInfo.status.ToString() != "OK")
                { 
                    EventLogController.Log(string.Format("Unable to locate {0},{1}: {2}", latitude, longitude, geoCodeInfo.status.ToString()), Cybevex.Model.EventLevel.Warning);
                    return output; 
                }

                //Go through results
                //We need:
                // City, Region, Country, Postal, Lat and Lon

                var best = new Dictionary<string, string>();

                // Walks the first result's components from last to second and classifies each by
                // its first type. Postal code and country go straight to the output; the others go
                // into best for the city and region choice below.
                for (var i = geoCodeInfo.results[0].address_components.Count - 1; i > 0; i--)
                {
                    var currentType = geoCodeInfo.results[0].address_components[i].types[0].ToString();

                    switch(currentType)
                    {
                        case "postal_code":
                            {
                                output.Add("zip_code", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                continue;
                            }
                        case "country":
                            {
                                output.Add("country_name", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                output.Add("country_code", geoCodeInfo.results[0].address_components[i].short_name.ToString());
                                continue;
                            }
                        case "administrative_area_level_1":
                            {
                                best.Add("admin1_name", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                best.Add("admin1_code", geoCodeInfo.results[0].address_components[i].short_name.ToString());
                                continue;
                            }
                        case "administrative_area_level_3":
                            {
                                best.Add("admin3", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                continue;
                            }
                        case "locality":
                            {
                                best.Add("locality_name", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                best.Add("locality_code", geoCodeInfo.results[0].address_components[i].short_name.ToString());
                                continue;
                            }
                        // A component whose first type is "political" counts only when its third
                        // type is "sublocality_level_1".
                        case "political":
                            {
                                if (geoCodeInfo.results[0].address_components[i].types.Count > 2
                                        && geoCodeInfo.results[0].address_components[i].types[2].ToString() == "sublocality_level_1")
                                {
                                    best.Add("sublocality", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                }
                                continue;
                            }
                        case "neighborhood":
                            {
                                best.Add("neighborhood", geoCodeInfo.results[0].address_components[i].long_name.ToString());
                                continue;
                            }
                    }
                }

                // Records when the city came from the locality, so the locality is not reused as
                // the region.
                string optionalCityComponent = null;

                // The city uses the most specific component available: neighborhood, then
                // sublocality, then locality, then administrative level 3.
                if (best.ContainsKey("neighborhood"))
                {
                    output.Add("city", best["neighborhood"]);
                }
                else if (best.ContainsKey("sublocality"))
                {
                    output.Add("city", best["sublocality"]);
                }
                else if (best.ContainsKey("locality_name"))
                {
                    output.Add("city", best["locality_name"]);
                    optionalCityComponent = "locality";
                }
                else if (best.ContainsKey("admin3"))
                {
                    output.Add("city", best["admin3"]);
                }

                // When a locality exists but was not used as the city, it becomes the region if
                // there is no level-1 area or that area's long and short names are equal. For
                // example, admin1 "Illinois"/"IL" gives the region Illinois/IL, while admin1
                // "Tokyo"/"Tokyo" gives the locality instead.
                if (best.ContainsKey("locality_name") && optionalCityComponent != "locality")
                {
                    if (!best.ContainsKey("admin1_name") || 
                        best.ContainsKey("admin1_name") && best["admin1_name"] == best["admin1_code"])
                    {
                        output.Add("region_name", best["locality_name"]);
                        output.Add("region_code", best["locality_code"]);
                    }
                    else if (best.ContainsKey("admin1_name"))
                    {
                        output.Add("region_name", best["admin1_name"]);
                        output.Add("region_code", best["admin1_code"]);
                    }
                }
                else if (best.ContainsKey("admin1_name"))
                {
                    output.Add("region_name", best["admin1_name"]);
                    output.Add("region_code", best["admin1_code"]);
                }

                // Whenever any field was found, zip_code is present, as an empty string if there
                // was no postal code.
                if (output.Count > 0)
                {
                    if (!output.ContainsKey("zip_code")) output.Add("zip_code", "");
                }

                // The coordinates are added on every successful path, formatted with the current
                // culture, unlike the invariant values in the URL.
                output.Add("latitude", latitude.ToString());
                output.Add("longitude", longitude.ToString());
            }
            catch(Exception ex)
            {
                // The inner message and stack trace are appended before the warning is logged, and
                // the partly filled output is returned.
                string errorMessage = ex.Message;
                if (ex.InnerException != null)
                {
                    errorMessage += "; " + ex.InnerException.Message;
                }
                errorMessage += "; " + ex.StackTrace;

                EventLogController.Log("Unable to access geocode api: " + errorMessage, Cybevex.Model.EventLevel.Warning);
            }

            return output;
        }
    }
}
