using System;
using System.Globalization;

namespace Cybevex.Common
{
    /// <summary>
    /// Date parsing and time zone conversion. A null time zone means the server's own.
    /// </summary>
    public static class DateHelper
    {
        /// <summary>
        /// The ISO 8601 form JavaScript's Date writes and reads, always in UTC.
        /// </summary>
        private const string JsDateFormat = "yyyy-MM-ddTHH:mm:ss.fffZ";

        /// <summary>
        /// Reads the text in the given culture. Text naming its own zone ("Z" or an offset) is a
        /// moment in time and is given in the time zone; other text is already local to it and is
        /// kept as written. On failure result is left alone and false is returned.
        /// </summary>
        public static bool TryParseDate(string value, ref DateTime result, TimeZoneInfo timezone, IFormatProvider formatProvider)
        {
            DateTime parsed;
            if (!DateTime.TryParse(value, formatProvider, DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.RoundtripKind, out parsed))
                return false;

            result = parsed.Kind == DateTimeKind.Unspecified ? parsed : UtcToTimezone(parsed.ToUniversalTime(), timezone);
            return true;
        }

        public static DateTime UtcToTimezone(DateTime utcDateTime, TimeZoneInfo timezone)
        {
            return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utcDateTime, DateTimeKind.Utc), timezone ?? TimeZoneInfo.Local);
        }

        public static DateTime TimezoneToUtc(DateTime dateTime, TimeZoneInfo timezone)
        {
            return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dateTime, DateTimeKind.Unspecified), timezone ?? TimeZoneInfo.Local);
        }

        public static DateTime UtcNowToTimezone(TimeZoneInfo timezone)
        {
            return UtcToTimezone(DateTime.UtcNow, timezone);
        }

        public static string UtcDateTimeToJsString(DateTime utcDateTime)
        {
            return utcDateTime.ToString(JsDateFormat, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Reads the JavaScript form back as a UTC DateTime; text without a zone is taken as UTC.
        /// </summary>
        public static DateTime UtcJsStringToDateTime(string value)
        {
            return DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
        }
    }
}
