using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Cybevex.Common;
using Cybevex.Dal;
using System.IO;
using System.Threading.Tasks;

namespace Cybevex.Library
{
    /// <summary>
    /// Database implementation of the Library.
    /// </summary>
    public class CybevexLibraryProvider : LibraryProvider
    {
        #region Public methods

        /// <summary>
        /// Retrieves the binary content for a specific version of an item.
        /// </summary>
        /// <param name="connectionString">Connection String</param>
        /// <param name="uniqueId">The id associated with the item</param>
        /// <param name="referenceId">The id associated with the underlying datasource</param>
        /// <param name="publishedBy">Date item should publish to.</param>
        /// <returns>Item content as array of bytes or null for empty item</returns>
        public override byte[] GetBinary(string connectionString, string uniqueId, string referenceId, DateTime publishedBy)
        {
            // Version "0" is passed as a string to the stored procedure; whatever it selects is
            // decided there, not in this class.
            return GetBinary(connectionString, uniqueId, referenceId, "0", publishedBy);
        }

        /// <summary>
        /// Retrieves item content for a specific version of an item.
        /// </summary>
        /// <param name="connectionString">Connection String</param>
        /// <param name="uniqueId">The id associated with the item</param>
        /// <param name="version">The version number</param>
        /// <param name="publishedBy">Date item should publish to.</param>
        /// <returns>Item content as array of bytes or null for empty item</returns>
        public override byte[] GetBinary (string connectionString, string uniqueId, string referenceId, string version, DateTime publishedBy)
        {
            // Each call opens and disposes its own connection, so no connection is shared between
            // calls or threads.
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {
                object returnResult = null;
                SqlCommand cmd = new SqlCommand("spLibrary_GetBinary", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                // new Guid throws FormatException for a null or malformed uniqueId before any
                // connection is opened.
                cmd.Parameters.AddWithValue("@UniqueId", new Guid(uniqueId));
                cmd.Parameters.AddWithValue("@VersionNumber", version);

                // DateTime.MaxValue is the "no publish cutoff" marker and is sent as SQL NULL; SQL
                // datetime cannot hold year 9999's last tick anyway.
                if (publishedBy == DateTime.MaxValue) {
                    cmd.Parameters.Add("@PublishedBy", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else {
                    cmd.Parameters.Add("@PublishedBy", SqlDbType.DateTime).Value = publishedBy;
                }

                conn.Open();
                returnResult = cmd.ExecuteScalar();

                // ExecuteScalar returns null when no row comes back and DBNull for a NULL column;
                // only DBNull maps to null here, so an empty result set also returns null through
                // the cast.
                if (returnResult == DBNull.Value) {
                    return null;
                }

                // The cast throws InvalidCastException if the procedure's first column is not
                // varbinary.
                return (byte[])returnResult;
            }
        }

        /// <summary>
        /// Retrieves binary content for a specific item
        /// </summary>
        /// <param name="connectionString">Connection String</param>
        /// <param name="dataGuid">The id of the content row</param>
        /// <returns>Item content as array of bytes or null for empty item</returns>
        public override byte[] GetBinary(string connectionString, Guid dataGuid)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {
                object returnResult = null;
                SqlCommand cmd = new SqlCommand("spLibrary_GetBinaryByDataGuid", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                // Looks up the content row directly by its data id, bypassing version and publish
                // filtering.
                cmd.Parameters.AddWithValue("@DataGuid", dataGuid);

                conn.Open();
                returnResult = cmd.ExecuteScalar();

                if (returnResult == DBNull.Value) {
                    return null;
                }

                return (byte[])returnResult;
            }
        }

        /// <summary>
        /// Retrieves binary content for a specific custom field item
        /// </summary>
        /// <param name="connectionString">Connection String</param>
        /// <param name="userGuid">Global user id</param>
        /// <param name="dataGuid">The id of the content row</param>
        /// <returns>Item content as array of bytes or null for empty item</returns>
        public byte[] GetCustomFieldBinary(string connectionString, Guid userGuid, Guid dataGuid)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {

                SqlCommand cmd = new SqlCommand("spLibrary_GetCustomFieldBinary", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@UserGuid", userGuid);
                cmd.Parameters.AddWithValue("@DataGuid", dataGuid);

                conn.Open();

                object returnResult = cmd.ExecuteScalar();

                if (returnResult == DBNull.Value) {
                    return null;
                }

                return (byte[])returnResult;
            }
        }

        /// <summary>
        /// Delegates with version "0", matching the synchronous GetBinary overload.
        /// </summary>
        public override Task<Stream> GetBinaryStreamAsync(string connectionString, string uniqueId, string referenceId, DateTime publishedBy)
        {
            return GetBinaryStreamAsync(connectionString, uniqueId, referenceId, "0", publishedBy);
        }

        public override async Task<Stream> GetBinaryStreamAsync(string connectionString, string uniqueId, string referenceId, string version, DateTime publishedBy)
        {
            // The connection is disposed only after ReadStream has copied the whole value into
            // memory, so the returned stream stays usable after the reader closes.
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString)))
            {
                SqlCommand cmd = new SqlCommand("spLibrary_GetBinary", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@UniqueId", new Guid(uniqueId));
                cmd.Parameters.AddWithValue("@VersionNumber", version);

                if (publishedBy == DateTime.MaxValue)
                {
                    cmd.Parameters.Add("@PublishedBy", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    cmd.Parameters.Add("@PublishedBy", SqlDbType.DateTime).Value = publishedBy;
                }

                await conn.OpenAsync();

                // SequentialAccess streams the column in chunks instead of buffering the whole
                // row, which keeps large binaries from being loaded twice.
                using (var dr = await cmd.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                {
                    if (await dr.ReadAsync())
                    {
                        // A NULL column and a missing row both fall through to the null return
                        // below.
                        if (!await dr.IsDBNullAsync(0))
                        {
                            return ReadStream(dr, 0);
                        }
                    }
                }
            }

            // Reached for no row or a NULL value, mirroring GetBinary returning null for an empty
            // item.
            return null;
        }

        public override async Task<Stream> GetBinaryStreamAsync(string connectionString, Guid dataGuid)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString)))
            {
                SqlCommand cmd = new SqlCommand("spLibrary_GetBinaryByDataGuid", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@DataGuid", dataGuid);

                await conn.OpenAsync();

                using (var dr = await cmd.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                {
                    if (await dr.ReadAsync())
                    {
                        if (!await dr.IsDBNullAsync(0))
                        {
                            return ReadStream(dr, 0);
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Copies a column into a SlicedMemoryStream in 8192-byte chunks; under SequentialAccess
        /// the offset must only move forward, so it is advanced by exactly the bytes read. A
        /// 20000-byte value reads as 8192, 8192, 3616, then 0 ends the loop.
        /// </summary>
        static Stream ReadStream(System.Data.Common.DbDataReader dr, int columnIndex)
        {
            byte[] buffer = new byte[8192];
            long bytesRead = 0;
            long fieldOffset = 0;
            var stream = new SlicedMemoryStream();

            bytesRead = dr.GetBytes(columnIndex, fieldOffset, buffer, 0, 8192);

            while (bytesRead > 0)
            {
                // bytesRead is at most 8192, so the conversion to int cannot overflow.
                stream.Write(buffer, 0, Convert.ToInt32(bytesRead));
                fieldOffset += bytesRead;

                bytesRead = dr.GetBytes(columnIndex, fieldOffset, buffer, 0, 8192);
            }

            // Rewind so the caller reads from the start rather than from the end left by the
            // writes.
            stream.Position = 0;
            return stream;
        }

        /// <summary>
        /// Updates the existing content for an item
        /// </summary>
        /// <param name="connectionString">Connection string</param>
        /// <param name="uniqueId">The unique id of the item</param>
        /// <param name="itemData">Binary item content</param>
        /// <param name="extension">Extension for binary item content</param>
        public override void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension)
        {
            // Guid.Empty and an empty comment mean no user and no comment; the empty comment
            // becomes SQL NULL further down.
            this.UpdateBinary(connectionString, uniqueId, itemData, extension, Guid.Empty, string.Empty);
        }

        /// <summary>
        /// Updates the existing content for a specific item
        /// </summary>
        /// <param name="connectionString">Connection string</param>
        /// <param name="uniqueId">The unique id of the item</param>
        /// <param name="itemData">Binary item content</param>
        /// <param name="extension">Extension for binary item content</param>
        /// <param name="userGuid">Global user id</param>
        /// <param name="versionComment">Leave blank for first version</param>
        public override void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension, Guid userGuid, string versionComment)
        {
            // The connection string is stripped of its provider part here, because the static
            // overload passes it straight to SqlConnection.
            UpdateBinary(SqlConn(connectionString), uniqueId, itemData, extension, userGuid, versionComment, null, null);
        }

        /// <summary>
        /// Updates the existing content for an item
        /// </summary>
        /// <param name="connectionString">Connection string</param>
        /// <param name="dataId">The id of the content row</param>
        /// <param name="itemData">Binary item content</param>
        /// <param name="extension">Extension for binary item content</param>
        public void UpdateDataBinary(string connectionString, string dataId, byte[] itemData, string extension)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString)))
            {
                try {
                    SqlCommand cmd = new SqlCommand("spLibrary_UpdateBinaryByDataGuid", conn);
                    cmd.CommandType = CommandType.StoredProcedure;

                    // dataId is passed as a string, so SQL Server does the conversion to the data
                    // guid.
                    cmd.Parameters.AddWithValue("@DataGuid", dataId);
                    cmd.Parameters.AddWithValue("@ContentData", itemData);
                    cmd.Parameters.AddWithValue("@Extension", extension);

                    conn.Open();
                    cmd.ExecuteNonQuery();
                }
                //Errors propagate to the caller.
                catch { throw; }
            }
        }
        /// <summary>
        /// Retrieves item content for a specific item if it is published.
        /// </summary>
        /// <param name="uniqueId">The id associated with the item</param>
        /// <param name="connectionString">Connection String</param>
        /// <param name="publishedBy">Date item should publish to.</param>
        /// <returns>Item content as string or empty for empty item</returns>
        public override string GetText(string connectionString, string uniqueId, DateTime publishedBy)
        {
            // Version "0" as in GetBinary.
            return GetText(connectionString, uniqueId, "0", publishedBy);
        }

        /// <summary>
        /// Retrieves item content for a specific version of an item.
        /// </summary>
        /// <param name="uniqueId">The id associated with the item</param>
        /// <param name="connectionString">Connection String</param>
        /// <param name="version">The version number</param>
        /// <param name="publishedBy">Date item should publish to.</param>
        /// <returns>Item content as string or empty for empty item</returns>
        public override string GetText(string connectionString, string uniqueId, string version, DateTime publishedBy)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {
                object returnResult = null;
                SqlCommand cmd = new SqlCommand("spLibrary_GetText", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@UniqueId", new Guid(uniqueId));
                cmd.Parameters.AddWithValue("@VersionNumber", version);
                if (publishedBy == DateTime.MaxValue)
                {
                    cmd.Parameters.Add("@PublishedBy", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    cmd.Parameters.Add("@PublishedBy", SqlDbType.DateTime).Value = publishedBy;
                }

                conn.Open();
                returnResult = cmd.ExecuteScalar();

                // Unlike GetBinary, a NULL column yields an empty string; an empty result set
                // gives null to Convert.ToString, which returns an empty string too.
                if (returnResult == DBNull.Value) {
                    return  "";
                }
                return Convert.ToString(returnResult);
            }
        }

        /// <summary>
        /// Updates the text content of an item.
        /// </summary>
        /// <param name="uniqueId">The unique id of the item to update</param>
        /// <param name="itemData">The text to put into the item.</param>
        public override void UpdateText(string connectionString, string uniqueId, string itemData)
        {
            // Same defaults as the binary overload: no user and a comment that becomes NULL.
            this.UpdateText(connectionString, uniqueId, itemData, Guid.Empty, string.Empty);
        }

        /// <summary>
        /// Updates the text content of an item.
        /// </summary>
        public override void UpdateText(string connectionString, string uniqueId, string itemData, Guid userGuid, string comment)
        {
            UpdateText(SqlConn(connectionString), uniqueId, itemData, userGuid, comment, null, null);
        }
        #endregion

        #region Public properties
        /// <summary>
        /// Determines if the item is pointing at a linked resource
        /// </summary>
        public override bool IsLink
        {
            get
            {
                // Content lives in the database itself, not behind a link.
                return false;
            }
        }
        #endregion

        #region Versioning methods

        /// <summary>
        /// Restore a version
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="contentItemGuid">Global Content Item Id</param>
        /// <param name="versionNumber">Version number to restore</param>
        /// <param name="userGuid">User restoring version</param>
        /// <param name="restoreVersionComment">Version comment for new version created by restore</param>
        public override void RestoreVersion(string connectionString, Guid contentItemGuid, int versionNumber, Guid userGuid, string restoreVersionComment)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {
                SqlCommand cmd = new SqlCommand("spLibrary_RestoreVersion", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@ContentItemGuid", contentItemGuid);
                cmd.Parameters.AddWithValue("@VersionNumber", versionNumber);
                cmd.Parameters.AddWithValue("@UserGuid", userGuid);
                // The stored procedure creates a new version from the old one, and this comment is
                // attached to that new version.
                cmd.Parameters.AddWithValue("@RestoreVersionComment", restoreVersionComment);

                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Get the version history of an item
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="contentItemGuid">Global Content Item Id</param>
        /// <returns>Version history</returns>
        public override List<ContentVersion> GetContentVersions(string connectionString, Guid contentItemGuid)
        {
            List<ContentVersion> data = new List<ContentVersion>();

            DataSet ds = new DataSet();
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {
                SqlDataAdapter da = null;
                SqlCommand cmd = new SqlCommand("spLibrary_GetContentVersions", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@ContentItemGuid", contentItemGuid);

                // The DataSet is filled while the connection is open and then read after the
                // connection is disposed.
                conn.Open();
                da = new SqlDataAdapter(cmd);
                da.Fill(ds);
            }
            
            // Assumes the procedure returns at least one result set; Tables[0] throws otherwise.
            foreach (DataRow thisRow in ds.Tables[0].Rows) {
                var obj = new ContentVersion();

                obj.ModifiedBy = thisRow["Username"].ToString();

                if (thisRow["Modified_Date"] == DBNull.Value) {
                    obj.ModifiedDateUtc = DateTime.MinValue;
                }
                else {
                    // Stored values carry no kind, so they are marked as UTC here; the underlying
                    // value is not converted.
                    obj.ModifiedDateUtc = DateTime.SpecifyKind((DateTime)thisRow["Modified_Date"], DateTimeKind.Utc);
                }

                // A NULL modifier leaves ModifiedByGuid as Guid.Empty.
                if (thisRow["Modified_By"] != DBNull.Value)
                {
                    obj.ModifiedByGuid = (Guid)thisRow["Modified_By"];
                }
                obj.Version = thisRow["ContentData_Version"].ToString();

                // An unboxing cast, so the Approved column must come back as the enum's underlying
                // integer type or the cast throws.
                obj.Approved = (ApprovedState)thisRow["Approved"];

                if (thisRow["ExpiryDate"] == DBNull.Value) {
                    // NULL means no expiry and is mapped to DateTime.MaxValue, the same sentinel
                    // ApproveVersion turns back into NULL.
                    obj.ExpiryDate = DateTime.MaxValue;
                }
                else {
                    obj.ExpiryDate = (DateTime)thisRow["ExpiryDate"];
                }

                // NULL is normalised to an empty string, so callers never see a null comment from
                // this method.
                if (thisRow["VersionComment"] == DBNull.Value) {
                    obj.VersionComment = string.Empty;
                }
                else {
                    obj.VersionComment = thisRow["VersionComment"].ToString();
                }

                if (thisRow["Import_Date"] == DBNull.Value)
                {
                    obj.ImportModifiedDateUtc = null;
                }
                else
                {
                    obj.ImportModifiedDateUtc = DateTime.SpecifyKind((DateTime)thisRow["Import_Date"], DateTimeKind.Utc);
                }

                data.Add(obj);
            }

            return data;
        }

        /// <summary>
        /// Determines if the proviser supports versioning
        /// </summary>
        public override bool SupportsVersioning
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Approves a version
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="contentItemGuid">Global Content Item Id</param>
        /// <param name="versionNumber">Version Number</param>
        /// <param name="userGuid">User approving version</param>
        /// <param name="expiryDate">Expiry date to set</param>
        public override void ApproveVersion(string connectionString, Guid contentItemGuid, int versionNumber, Guid userGuid, DateTime expiryDate)
        {
            using (SqlConnection conn = new SqlConnection(SqlConn(connectionString))) {
                SqlCommand cmd = new SqlCommand("spLibrary_ApproveVersion", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@ContentItemGuid", contentItemGuid);
                cmd.Parameters.AddWithValue("@VersionNumber", versionNumber);
                cmd.Parameters.AddWithValue("@UserGuid", userGuid);
                // DateTime.MaxValue round-trips as SQL NULL, meaning no expiry.
                cmd.Parameters.AddWithValue("@ExpiryDate", expiryDate == DateTime.MaxValue ? (object)DBNull.Value : expiryDate);

                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        #endregion

        #region "Private methods"
        /// <summary>
        /// Retrieve Connection String
        /// </summary>
        /// <param name="connectionString">DAL Connection string</param>
        private static string SqlConn(string connectionString)
        {
            // SqlConnection rejects a provider keyword, so the DAL connection string has it
            // removed first.
            return Functions.GetProviderlessConnectionString(connectionString);
        }

        /// <summary>
        /// Updates the existing content for an item
        /// </summary>
        /// <param name="connectionString">Connection string</param>
        /// <param name="uniqueId">The unique id of the item</param>
        /// <param name="itemData">Binary item content</param>
        /// <param name="extension">Extension for binary item content</param>
        /// <param name="userGuid">User Global Id</param>
        /// <param name="versionComment">Leave blank for first version</param>
        /// <param name="version">Version number to update. Normally leave blank for system generated item</param>
        /// <param name="importModifiedDate">date of modification. Used by import only</param>
        public static void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension, Guid userGuid, string versionComment, int? version, DateTime? importModifiedDate)
        {
            // Unlike the instance overloads, this expects a connection string already in SqlClient
            // form.
            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                try {
                    SqlCommand cmd = new SqlCommand("spLibrary_UpdateBinary", conn);
                    cmd.CommandType = CommandType.StoredProcedure;

                    cmd.Parameters.AddWithValue("@UniqueId", uniqueId);
                    cmd.Parameters.AddWithValue("@ContentData", itemData);
                    cmd.Parameters.AddWithValue("@Extension", extension);
                    cmd.Parameters.AddWithValue("@UserGuid", userGuid);
                    // An empty or null comment is sent as NULL rather than as an empty string.
                    cmd.Parameters.AddWithValue("@VersionComment", !(string.IsNullOrEmpty(versionComment)) ? versionComment : (object)DBNull.Value);
                    // NULL version lets the procedure pick the next number; import passes an
                    // explicit one.
                    cmd.Parameters.AddWithValue("@Version", !version.HasValue ? (object)DBNull.Value : (object)version);
                    cmd.Parameters.AddWithValue("@ImportDate", !importModifiedDate.HasValue ? (object)DBNull.Value : (object)importModifiedDate);

                    conn.Open();
                    cmd.ExecuteNonQuery();
                }
                //Errors propagate to the caller.
                catch { throw; }
            }
        }
        /// <summary>
        /// Text counterpart of the static UpdateBinary, with the same NULL mappings; exceptions
        /// propagate to the caller here too.
        /// </summary>
        public static void UpdateText(string connectionString, string uniqueId, string itemData, Guid userGuid, string comment, int? version, DateTime? importModifiedDate)
        {
            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                SqlCommand cmd = new SqlCommand("spLibrary_UpdateText", conn);
                cmd.CommandType = CommandType.StoredProcedure;

                cmd.Parameters.AddWithValue("@UniqueId", uniqueId);
                cmd.Parameters.AddWithValue("@ContentData", itemData);
                cmd.Parameters.AddWithValue("@UserGuid", userGuid);
                cmd.Parameters.AddWithValue("@VersionComment", !(string.IsNullOrEmpty(comment)) ? comment : (object)DBNull.Value);
                cmd.Parameters.AddWithValue("@Version", !version.HasValue ? (object)DBNull.Value : (object)version);
                cmd.Parameters.AddWithValue("@ImportDate", !importModifiedDate.HasValue ? (object)DBNull.Value : (object)importModifiedDate);

                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }
        #endregion
    }
}
