/*
 * Moves device and location login analytics between AnalyticsDeviceLog objects and the data
 * service. RecordLogin and UpdateAnalyticsDeviceLog flatten a log into the same field list,
 * replacing null strings with "" and joining Languages with commas. GetAnalyticsDeviceLog reads
 * one stored row for a user and login time, and FillLog rebuilds the object from it: it splits
 * Languages back apart and turns blank numeric columns into null. Each call opens its own
 * connection through DbUtils.Conn(), and nothing is kept between calls.
 */
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Data.Common;
using System.Threading.Tasks;

namespace Cybevex.Controller
{
    public class AnalyticsController
	{
        /// <summary>
        /// Returns the data service task without awaiting it, so the caller must await it to see a
        /// failed insert. analyticsDeviceLog must not be null, because its members are read
        /// directly.
        /// </summary>
        public static Task RecordLogin(Guid userGuid, AnalyticsDeviceLog analyticsDeviceLog, DateTime loginTimeUtc)
        {
            // The first time argument is the moment of recording (DateTime.UtcNow), separate from
            // loginTimeUtc. LocationAccuracy is sent as its enum name text, which FillLog parses
            // back case-insensitively.
            return DataService.Instance().AnalyticsDeviceLogAsync(DbUtils.Conn(),
                DateTime.UtcNow,
                analyticsDeviceLog.IPAddress ?? "",
                analyticsDeviceLog.OS ?? "",
                analyticsDeviceLog.OSVersionMajor,
                analyticsDeviceLog.OSVersionMinor,
                analyticsDeviceLog.City ?? "",
                analyticsDeviceLog.Country ?? "",
                analyticsDeviceLog.CountryCode ?? "",
                analyticsDeviceLog.Region ?? "",
                analyticsDeviceLog.RegionCode ?? "",
                analyticsDeviceLog.PostalCode ?? "",
                analyticsDeviceLog.TimeZone ?? "",
                analyticsDeviceLog.Browser ?? "",
                analyticsDeviceLog.BrowserVersionMajor,
                analyticsDeviceLog.BrowserVersionMinor,
                analyticsDeviceLog.Device ?? "",
                analyticsDeviceLog.Model ?? "",
                analyticsDeviceLog.Platform ?? "",
                analyticsDeviceLog.Latitude,
                analyticsDeviceLog.Longitude,
                analyticsDeviceLog.Languages != null ? string.Join(",", analyticsDeviceLog.Languages) : "",
                userGuid,
                loginTimeUtc,
                 analyticsDeviceLog.LocationAccuracy.ToString()
                );
        }

        /// <summary>
        /// Passes the same fields in the same order as RecordLogin, but without the leading
        /// current-time value, and runs synchronously. It sends userGuid and loginTimeUtc, the same
        /// pair that GetAnalyticsDeviceLog looks rows up by.
        /// </summary>
        public static void UpdateAnalyticsDeviceLog(Guid userGuid, AnalyticsDeviceLog analyticsDeviceLog, DateTime loginTimeUtc)
        {
            DataService.Instance().UpdateAnalyticsDeviceLog(DbUtils.Conn(),
                analyticsDeviceLog.IPAddress ?? "",
                analyticsDeviceLog.OS ?? "",
                analyticsDeviceLog.OSVersionMajor,
                analyticsDeviceLog.OSVersionMinor,
                analyticsDeviceLog.City ?? "",
                analyticsDeviceLog.Country ?? "",
                analyticsDeviceLog.CountryCode ?? "",
                analyticsDeviceLog.Region ?? "",
                analyticsDeviceLog.RegionCode ?? "",
                analyticsDeviceLog.PostalCode ?? "",
                analyticsDeviceLog.TimeZone ?? "",
                analyticsDeviceLog.Browser ?? "",
                analyticsDeviceLog.BrowserVersionMajor,
                analyticsDeviceLog.BrowserVersionMinor,
                analyticsDeviceLog.Device ?? "",
                analyticsDeviceLog.Model ?? "",
                analyticsDeviceLog.Platform ?? "",
                analyticsDeviceLog.Latitude,
                analyticsDeviceLog.Longitude,
                analyticsDeviceLog.Languages != null ? string.Join(",", analyticsDeviceLog.Languages) : "",
                userGuid,
                loginTimeUtc,
                analyticsDeviceLog.LocationAccuracy.ToString()
                );
        }

        /// <summary>
        /// Only the first row is read, and null comes back when there is none. With
        /// onLowAccuracyOnly true, a stored "low" or "Low" also gives null, while "High" or an
        /// unparseable value still returns the filled log.
        /// </summary>
        public static AnalyticsDeviceLog GetAnalyticsDeviceLog(Guid userGuid, DateTime loginTimeUtc, bool onLowAccuracyOnly)
        {
            AnalyticsDeviceLog analyticsDeviceLog = null;
            using (DbDataReader dr = DataService.Instance().GetAnalyticsDeviceLogRecord(
                 DbUtils.Conn(), userGuid, loginTimeUtc))
            {
                if (dr.Read())
                {
                    LocationAccuracy locationAccuracy;
                    if ((onLowAccuracyOnly)
                        && (Enum.TryParse(dr["LocationAccuracy"].ToString(), true, out locationAccuracy))
                        && (locationAccuracy == LocationAccuracy.Low))
                    {
                        // Low accuracy browser GPS coordinates should not overwrite any higher accuracy IPv4 long/lat
                        return null;
                    }

                    analyticsDeviceLog = new AnalyticsDeviceLog();
                    FillLog(analyticsDeviceLog, dr);
                }
            }
            return analyticsDeviceLog;
        }

        /// <summary>
        /// Always passes false, so a stored row is returned whatever its accuracy.
        /// </summary>
        public static AnalyticsDeviceLog GetAnalyticsDeviceLog(Guid userGuid, DateTime loginTimeUtc)
        {
            return GetAnalyticsDeviceLog(userGuid, loginTimeUtc, false);
        }

        /// <summary>
        /// Each nullable numeric column is tested through ToString, and DBNull gives "", so a
        /// database null becomes a C# null instead of a Convert failure. For example, a null
        /// Latitude column becomes null, while 51.5 becomes 51.5m.
        /// </summary>
        private static void FillLog(AnalyticsDeviceLog analyticsDeviceLog, DbDataReader dr)
        {
            analyticsDeviceLog.BrowserVersionMajor = string.IsNullOrWhiteSpace(dr["BrowserVersionMajor"].ToString()) ? (int?)null : Convert.ToInt32(dr["BrowserVersionMajor"]);
            analyticsDeviceLog.BrowserVersionMinor = string.IsNullOrWhiteSpace(dr["BrowserVersionMinor"].ToString()) ? (decimal?)null : Convert.ToDecimal(dr["BrowserVersionMinor"]);
            analyticsDeviceLog.Browser = dr["Browser"].ToString();
            analyticsDeviceLog.City = dr["City"].ToString();
            analyticsDeviceLog.Country = dr["Country"].ToString();
            analyticsDeviceLog.CountryCode = dr["CountryCode"].ToString();
            analyticsDeviceLog.Device = dr["Device"].ToString();
            analyticsDeviceLog.IPAddress = dr["IPAddress"].ToString();
            // Reverses the comma join used when saving: "en,fr" becomes ["en","fr"]. An empty
            // column yields a one-element array holding "", not an empty array.
            analyticsDeviceLog.Languages = dr["Languages"].ToString().Split(new char[] { ',' });
            analyticsDeviceLog.Latitude = string.IsNullOrWhiteSpace(dr["Latitude"].ToString()) ? (decimal?)null : Convert.ToDecimal(dr["Latitude"]);
            analyticsDeviceLog.Longitude = string.IsNullOrWhiteSpace(dr["Longitude"].ToString()) ? (decimal?)null : Convert.ToDecimal(dr["Longitude"]);
            // Any text that does not name a LocationAccuracy member, including an empty column,
            // falls back to Unknown.
            var locationAccuracyFound = Enum.TryParse(dr["LocationAccuracy"].ToString(), true, out LocationAccuracy locationAccuracy);
            analyticsDeviceLog.LocationAccuracy = locationAccuracyFound ? locationAccuracy : LocationAccuracy.Unknown;
            // The login time goes through text and back with DateTime.Parse, so parsing depends on
            // the current culture reading the same format that ToString produced.
            analyticsDeviceLog.LoginTimeUtc = DateTime.Parse(dr["LoginTimeUtc"].ToString());
            analyticsDeviceLog.Model = dr["Model"].ToString();
            analyticsDeviceLog.OS = dr["OS"].ToString();
            analyticsDeviceLog.OSVersionMajor = string.IsNullOrWhiteSpace(dr["OSVersionMajor"].ToString()) ? (int?)null : Convert.ToInt32(dr["OSVersionMajor"]);
            analyticsDeviceLog.OSVersionMinor = string.IsNullOrWhiteSpace(dr["OSVersionMinor"].ToString()) ? (decimal?)null : Convert.ToDecimal(dr["OSVersionMinor"]);
            analyticsDeviceLog.Platform = dr["Platform"].ToString();
            analyticsDeviceLog.Region = dr["Region"].ToString();
            analyticsDeviceLog.RegionCode = dr["RegionCode"].ToString();
            analyticsDeviceLog.TimeZone = dr["TimeZone"].ToString();
            analyticsDeviceLog.PostalCode = dr["PostalCode"].ToString();
        }
    }
}
