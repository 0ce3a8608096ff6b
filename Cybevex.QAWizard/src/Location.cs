using System;
using System.Globalization;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Represents a location item (latitude/longitude)
    /// </summary>
    [Serializable]
    public class Location
    {
        /// <summary>
        /// Latitude of this location.
        /// </summary>
        public decimal Latitude { get; set; }

        /// <summary>
        /// Longitude of this location.
        /// </summary>
        public decimal Longitude { get; set; }

        /// <summary>
        /// Returns a friendly format of this location.
        /// </summary>
        /// <returns>Formatted string of latitude and longitude.</returns>
        public override string ToString()
        {
            // Invariant culture keeps the decimal separator as '.', leaving ',' free as the
            // separator that FromString splits on. At least one and at most 15 decimals are
            // written. Latitude 10 and Longitude -0.125 give "10.0,-0.125". Extra digits are
            // rounded, so the string may not round-trip exactly.
            return string.Format(CultureInfo.InvariantCulture, "{0:0.0##############},{1:0.0##############}", Latitude, Longitude);
        }

        /// <summary>
        /// Determines if the location is not set.
        /// </summary>
        /// <returns>True if both latitude and longitude are zero, false otherwise.</returns>
        public bool IsBlank()
        {
            // A real point at 0,0 counts as blank.
            return Latitude == decimal.Zero && Longitude == decimal.Zero;
        }

        /// <summary>
        /// Determines if two locations are equal.
        /// </summary>
        /// <param name="a">First location to compare.</param>
        /// <param name="b">Second location to compare.</param>
        /// <returns>True if both locations are the same, false otherwise.</returns>
        public static bool operator ==(Location a, Location b)
        {
            // This also covers both sides being null, which compare equal.
            if (ReferenceEquals(a, b))
            {
                return true;
            }
            if (ReferenceEquals(a, null) || ReferenceEquals(b, null))
            {
                return false;
            }
            return a.Latitude == b.Latitude && a.Longitude == b.Longitude;
        }

        /// <summary>
        /// Determines if two locations are not equal.
        /// </summary>
        /// <param name="a">First location to compare.</param>
        /// <param name="b">Second location to compare.</param>
        /// <returns>True if the locations are different, false otherwise.</returns>
        public static bool operator !=(Location a, Location b)
        {
            return !(a == b);
        }

        /// <summary>
        /// Determines if this location equals the object.
        /// </summary>
        /// <param name="obj">The object to compare to.</param>
        /// <returns>True if obj is a location instance that equal the current location, false otherwise.</returns>
        public override bool Equals(object obj)
        {
            if (obj is Location)
            {
                return this == (Location)obj;
            }
            else
            {
                // For a non-Location, including null, this falls back to reference equality and so
                // returns false.
                return base.Equals(obj);
            }
        }

        /// <summary>
        /// Gets the hash code for this object.
        /// </summary>
        /// <returns>A 32-bit hash code of the current object.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                return (Latitude.GetHashCode() * 397) ^ Longitude.GetHashCode();
            }
        }

        /// <summary>
        /// Attempts to create a location from a string representation of the lat,long.
        /// </summary>
        /// <param name="value">A string of lat,long</param>
        /// <returns>A new instance of a location.</returns>
        public static Location FromString(string value)
        {
            // Bad input yields a blank 0,0 location, never null or an exception. "abc", "" and
            // null all give 0,0.
            Location loc = new Location();
            if (!string.IsNullOrEmpty(value))
            {
                // Exactly two parts are required. Input written with comma decimals, such as
                // "1,5,2,5", splits into four parts and stays blank.
                string[] latlon = value.Split(',');
                if (latlon.Length == 2 && Common.Functions.IsNumeric(latlon[0]) && Common.Functions.IsNumeric(latlon[1]))
                {
                    // Parse errors are swallowed. If the longitude fails after the latitude
                    // parsed, the latitude value is kept.
                    try
                    {
                        loc.Latitude = decimal.Parse(latlon[0], CultureInfo.InvariantCulture);
                        loc.Longitude = decimal.Parse(latlon[1], CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                    }
                }
            }

            return loc;
        }
    }
}
