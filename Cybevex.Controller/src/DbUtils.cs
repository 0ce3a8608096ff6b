/*
 * Holds the connection string choice used by the controllers, plus small converters from raw
 * DbDataReader values to .NET types. Conn reads the default connection string through the service
 * locator on first use. While IsSyncing is set, Conn swaps in the source or destination string,
 * chosen by IsSource. This state is static, so changing these properties redirects every later
 * Conn call in the process. The other helpers map DBNull to a default, build a full-text search
 * condition from user text, and copy a binary column into a stream in fixed-size chunks.
 */
using Cybevex.Dal;
using System;
using System.Data.SqlTypes;
using System.IO;
using System.Text.RegularExpressions;
using Cybevex.Common;
using Microsoft.Practices.ServiceLocation;
using Microsoft.Extensions.Configuration;

namespace Cybevex.Controller
{
    public class DbUtils
    {
        /// <summary>
        /// Loaded once, on the first Conn call, and reused from then on.
        /// </summary>
        static string m_Conn;
        static string m_SourceDB;
        static string m_DestinationDB;
        static bool m_IsSource = false;

        public static string Conn()
        {
            if (m_Conn == null)
            {
                m_Conn = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");
            }

            // While syncing, an empty or unset source or destination string falls back to the
            // default connection.
            if (IsSyncing)
            {
                if (m_IsSource && !string.IsNullOrEmpty(SourceDB))
                    return SourceDB;
                else if (!m_IsSource && !string.IsNullOrEmpty(DestinationDB))
                    return DestinationDB;
            }

            return m_Conn;
        }

        /// <summary>
        /// Unlike Conn, this reads the configuration on every call and ignores the sync settings.
        /// </summary>
        public static string DboConn()
        {
            return ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DboConnection");
        }

        public static bool IsSyncing { get; set; }
        public static string SourceDB
        {
            set 
            {
                // Stores the result of Functions.GetProviderlessConnectionString rather than the
                // raw value, so the getter returns the converted string.
                m_SourceDB = Functions.GetProviderlessConnectionString(value);
            }

            get { return m_SourceDB; }
        }
        public static string DestinationDB
        {
            set 
            { 
                m_DestinationDB = Functions.GetProviderlessConnectionString(value);
            }
            get { return m_DestinationDB; }
        }
        public static bool IsSource 
        {
            set { m_IsSource = value; }
            get { return m_IsSource; }
        }

        /// <summary>
        /// Both DBNull and null give Guid.Empty. Any other value is unboxed, so a value that is not
        /// a boxed Guid throws InvalidCastException.
        /// </summary>
        public static Guid ToGuid(Object value)
        {
            if (value == DBNull.Value || value == null)
            {
                return Guid.Empty;
            }
            else
            {
                return (Guid)value;
            }
        }

        public static Guid? ToNullableGuid(Object value)
        {
            if (value == DBNull.Value || value == null)
            {
                return null;
            }
            else
            {
                return (Guid)value;
            }
        }

        /// <summary>
        /// Only DBNull is mapped to 0. The unboxing cast needs an exact boxed int, so a boxed long
        /// or short throws InvalidCastException.
        /// </summary>
        public static int ToInt(Object value)
        {
            if (value == DBNull.Value)
            {
                return 0;
            }
            else
            {
                return (int)value;
            }
        }

        public static double ToDouble(Object value)
        {
            if (value == DBNull.Value)
            {
                return 0;
            }
            else
            {
                return Convert.ToDouble(value);
            }
        }

        /// <summary>
        /// Convert.ToBoolean treats any non-zero number as true and also accepts the strings "True"
        /// and "False".
        /// </summary>
        public static bool ToBool(Object value)
        {
            if (value == DBNull.Value)
            {
                return false;
            }
            else
            {
                return Convert.ToBoolean(value);
            }
        }

        public static DateTime ToDate(Object value)
        {
            if (value == DBNull.Value)
            {
                return DateTime.MinValue;
            }
            else
            {
                return (DateTime)value;
            }
        }

        public static DateTime? ToNullableDate(Object value)
        {
            if (value == DBNull.Value)
            {
                return null;
            }
            else
            {
                return (DateTime)value;
            }
        }

        public static DateTime? ToNullableUtcDate(Object value)
        {
            if (value == DBNull.Value)
            {
                return null;
            }
            else
            {
                return DateTime.SpecifyKind((DateTime)value, DateTimeKind.Utc);
            }
        }

        /// <summary>
        /// SpecifyKind relabels the value as UTC without shifting its clock time. DBNull gives
        /// DateTime.MinValue.
        /// </summary>
        public static DateTime ToUtcDate(Object value)
        {
            if (value == DBNull.Value)
            {
                return DateTime.MinValue;
            }
            else
            {
                return DateTime.SpecifyKind((DateTime)value, DateTimeKind.Utc);
            }
        }

        public static byte[] ToBytes(Object value)
        {
            if (value == DBNull.Value)
            {
                return null;
            }
            else
            {
                return (byte[])value;
            }
        }

        /// <summary>
        /// Splits the input into words and double-quoted phrases, quotes each one, joins them with
        /// AND and turns a leading minus into NOT. For example, cat -dog "big fish" gives "cat" AND
        /// NOT "dog" AND "big fish". Empty input gives an empty string, and so does a result that
        /// would begin with NOT.
        /// </summary>
        public static string PrepareFullTextString(string value)
        {
            if (String.IsNullOrEmpty(value))
            {
                return "";
            }

            // Both alternatives are capture groups, so Regex.Split returns the captured words and
            // phrases. The gaps between adjacent matches come back as empty strings, which the
            // loop skips.
            string[] tokens = Regex.Split(value, "([^\"^\\s]+)\\s*|\"([^\"]+)\"\\s*");

            string sql = "";

            foreach (string token in tokens)
            {
                string match = token;

                if (string.IsNullOrEmpty(match))
                    continue;
                
                if (match.StartsWith("-"))
                {
                    sql += "NOT ";
                    match = match.Remove(0, 1);
                }

                // A bare "-" token leaves nothing once its minus is removed, so only NOT is added
                // for it.
                if (!string.IsNullOrEmpty(match))
                    sql += "\"" + match.Trim('"') + "\" AND ";
            }

            // Drops the "AND " left after the last token.
            if (sql.EndsWith("AND "))
            {
                sql = sql.Remove(sql.Length - 4);
            }

            if (sql.StartsWith("NOT "))
                return "";

            return sql.Trim();
        }

        /// <summary>
        /// Fills a new SlicedMemoryStream from the column and rewinds it, so the caller reads from
        /// the start.
        /// </summary>
        public static Stream ReadStream(System.Data.Common.DbDataReader dr, int columnIndex)
        {
            SlicedMemoryStream ms = new SlicedMemoryStream();
            ReadStream(dr, columnIndex, ms);
            ms.Position = 0;

            return ms;
        }

        /// <summary>
        /// Copies the column in reads of up to 8192 bytes at increasing offsets until GetBytes
        /// returns 0. A 20000-byte value takes reads of 8192, 8192 and 3616 bytes. The output
        /// stream is written from its current position and is not rewound here.
        /// </summary>
        public static void ReadStream(System.Data.Common.DbDataReader dr, int columnIndex, Stream outputStream)
        {
            byte[] buffer = new byte[8192];
            long dataIndex = 0;
            long bytesRead = 0;

            bytesRead = dr.GetBytes(columnIndex, dataIndex, buffer, 0, 8192);
            while (bytesRead > 0)
            {
                outputStream.Write(buffer, 0, Convert.ToInt32(bytesRead));
                dataIndex += bytesRead;
                bytesRead = dr.GetBytes(columnIndex, dataIndex, buffer, 0, 8192);
            }
        }
    }
}
