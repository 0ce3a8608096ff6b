/*
 * Plain serializable record of the client a login came from: network address, operating system,
 * browser, device, location and languages, stamped with the UTC login time. It only holds values
 * and has no behaviour of its own.
 */
using System;

namespace Cybevex.Model
{
    /// <summary>
    /// The device, browser and location details recorded for one login.
    /// </summary>
    [Serializable]
    public class AnalyticsDeviceLog
    {
        public string IPAddress { get; set; }
        public string OS { get; set; }
        /// <summary>
        /// Versions are split in two, an optional whole major number and an optional decimal minor
        /// part, so either can be absent rather than reading as zero.
        /// </summary>
        public int? OSVersionMajor { get; set; }
        public decimal? OSVersionMinor { get; set; }
        public string City { get; set; }
        public string Country { get; set; }
        public string CountryCode { get; set; }
        public string Region { get; set; }
        public string RegionCode { get; set; }
        public string PostalCode { get; set; }
        public string TimeZone { get; set; }
        public string Browser { get; set; }
        public int? BrowserVersionMajor { get; set; }
        public decimal? BrowserVersionMinor { get; set; }
        public string Device { get; set; }
        public string Model { get; set; }
        public string Platform { get; set; }
        /// <summary>
        /// Nullable, so an unknown position stays null instead of reading as 0,0.
        /// </summary>
        public decimal? Latitude { get; set; }
        public decimal? Longitude { get; set; }
        public string[] Languages { get; set; }
        public LocationAccuracy LocationAccuracy { get; set; }
        /// <summary>
        /// Not nullable, so a log whose time was never set reads DateTime.MinValue.
        /// </summary>
        public DateTime LoginTimeUtc { get; set; }
    }
}
