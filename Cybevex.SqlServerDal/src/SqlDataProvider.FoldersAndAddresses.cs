/*
 * Maps data-access operations onto SQL Server stored procedures for project logs, user sessions,
 * usage reports, role permissions, project and content folders, display fields, licences, global
 * options and address book entries. Nearly every method builds SqlParameter objects from its
 * arguments, turning nulls or empty GUIDs into DBNull where needed, and hands them to SqlHelper
 * with a procedure name. Reads come back as DbDataReader, DataTable or a converted scalar, and
 * writes return nothing. A few methods read values back from the call: a return value for
 * placeholder indexing and an output id for addresses. The one exception is the bulk insert of
 * interaction logs, which writes a DataTable straight to a table with SqlBulkCopy.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Xml;
using Cybevex.Dal;

namespace Cybevex.SqlServerDal
{
    public partial class SqlDataProvider : DataProvider
    {
        /// <summary>
        /// Returns the SqlHelper task directly rather than awaiting it, so any database exception
        /// surfaces when the caller awaits the returned task. Latitude and longitude are optional
        /// and are sent as SQL NULL when absent.
        /// </summary>
        public override System.Threading.Tasks.Task UpdateProjectLogAsync(string connectionString, Guid logGuid, XmlReader unencryptedAnswerFile, Guid lastPageGuid, Guid actionListStateId, System.IO.Stream encryptedAnswerFile, decimal? latitude, decimal? longitude)
        {
            // A size of -1 makes this an xml(max) parameter, so the answer file is not truncated.
            // An XmlReader can be assigned as the value of an Xml-typed parameter.
            SqlParameter ansFileParam = new SqlParameter("@AnswerFile", SqlDbType.Xml, -1);
            // The cast to object gives both sides of ?? a common type, and a null reader becomes
            // DBNull so the procedure receives NULL rather than an omitted parameter.
            ansFileParam.Value = unencryptedAnswerFile ?? (object)DBNull.Value;

            // A size of -1 makes this varbinary(max), so a Stream value of any length can be sent.
            // Like the plain answer file, it is sent as NULL when no stream is given.
            SqlParameter encryptedAnsFileParam = new SqlParameter("@EncryptedAnswerFile", SqlDbType.VarBinary, -1);
            encryptedAnsFileParam.Value = encryptedAnswerFile ?? (object)DBNull.Value;

            return SqlHelper.ExecuteNonQueryAsync(connectionString, "spLog_UpdateTemplateLog",
                new SqlParameter("@LogGuid", logGuid),
                new SqlParameter("@LastGroupGuid", lastPageGuid),
                ansFileParam,
                encryptedAnsFileParam,
                new SqlParameter("@ActionListStateId", actionListStateId),
                new SqlParameter("@Latitude", latitude ?? (object)DBNull.Value),
                new SqlParameter("@Longitude", longitude ?? (object)DBNull.Value));
        }

        /// <summary>
        /// Convert.ToBoolean turns the scalar into a bool. A null result yields false, while a
        /// DBNull result would throw InvalidCastException.
        /// </summary>
        public override bool HasTaskCompleted(string connectionString, Guid actionListStateId)
        {
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spLog_HasTaskCompleted",
                new SqlParameter("@ActionListStateId", actionListStateId)));
        }

        /// <summary>
        /// Hands back the raw scalar without conversion, so the caller must check for null or
        /// DBNull itself.
        /// </summary>
        public override object GetLastUnfinishedProjectLog(string connectionString, Guid userGuid)
        {
            return SqlHelper.ExecuteScalar(connectionString, "spLog_LastUnfinished",
                new SqlParameter("@UserGuid", userGuid));
        }

        public override void ClearUnfinishedProjectLog(string connectionString, Guid userGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spLog_ClearUnfinished",
                new SqlParameter("@UserGuid", userGuid));
        }

        /// <summary>
        /// The reader comes from SqlHelper, and the caller must read and dispose it.
        /// </summary>
        public override DbDataReader GetAllProjectLogs(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spLog_GetAllProjectLogs",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// ControlID is passed as given. EventType and PageTitle become SQL NULL when null.
        /// </summary>
        public override void InsertAnalyticsInteractionLog(string connectionString, Guid logGuid, string controlID, string eventType, DateTime focusTimeUtc, DateTime blurTimeUtc, string pageTitle)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spLog_InsertAnalyticsInteractionLog",
                                    new SqlParameter("@LogGuid", logGuid),
                                    new SqlParameter("@ControlID", controlID),
                                    new SqlParameter("@EventType", eventType ?? (object)DBNull.Value),
                                    new SqlParameter("@FocusTimeUTC", focusTimeUtc),
                                    new SqlParameter("@BlurTimeUTC", blurTimeUtc),
                                    new SqlParameter("@PageTitle", pageTitle ?? (object)DBNull.Value));
        }

        /// <summary>
        /// Sends every row of the table in one bulk operation instead of one procedure call per row
        /// as in InsertAnalyticsInteractionLog.
        /// </summary>
        public override void InsertBulkAnalyticsInteractionLog(string connectionString, DataTable table)
        {
            // The using block disposes the bulk copy object and the connection it opened from the
            // connection string, even if WriteToServer throws.
            using (SqlBulkCopy bulk = new SqlBulkCopy(connectionString))
            {
                // The timeout is in seconds, so large batches get up to ten minutes before the
                // copy is aborted.
                bulk.BulkCopyTimeout = 600;
                bulk.DestinationTableName = "Analytics_InteractionLog";
                // No ColumnMappings are added, so source columns map to the destination by ordinal
                // position. The DataTable's column order must therefore match the
                // Analytics_InteractionLog table.
                bulk.WriteToServer(table);
            }
        }

        public override void DeleteUserSession(string connectionString, Guid sessionGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSession_RemoveUserSession",
                new SqlParameter("@SessionGuid", sessionGuid));
        }

        public override void UpdateUserSession(string connectionString, int answerFileId, Guid logGuid, DateTime modifiedDate, Guid sessionGuid, Guid userGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSession_UpdateUserSession",
                new SqlParameter("@SessionGuid", sessionGuid),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@ModifiedDate", modifiedDate),
                new SqlParameter("@AnswerFileId", answerFileId),
                new SqlParameter("@LogGuid", logGuid));
        }

        /// <summary>
        /// Logout and SessionLoggedOut key the session by the authentication cookie value rather
        /// than by a session GUID.
        /// </summary>
        public override void Logout(string connectionString, string authCookieValue)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSession_LogoutWebSession",
                new SqlParameter("@AuthCookieValue", authCookieValue));
        }

        public override bool SessionLoggedOut(string connectionString, string authCookieValue)
        {
            // As in HasTaskCompleted, a null scalar converts to false.
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spSession_SessionLoggedOut",
                new SqlParameter("@AuthCookieValue", authCookieValue)));
        }

        /// <summary>
        /// The three usage-data methods differ only in the procedure they call. Each filters by a
        /// start date, a finish date and a business unit.
        /// </summary>
        public override DataTable GetUsageDataMostRunTemplates(string connectionString, DateTime startDate, DateTime finishDate, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spReport_UsageDataMostRunTemplates",
                new SqlParameter("@StartDate", startDate),
                new SqlParameter("@FinishDate", finishDate),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override DataTable GetUsageDataTimeTaken(string connectionString, DateTime startDate, DateTime finishDate, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spReport_UsageDataTimeTaken",
                new SqlParameter("@StartDate", startDate),
                new SqlParameter("@FinishDate", finishDate),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override DataTable GetUsageDataTopUsers(string connectionString, DateTime startDate, DateTime finishDate, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spReport_UsageDataTopUsers",
                new SqlParameter("@StartDate", startDate),
                new SqlParameter("@FinishDate", finishDate),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override DataTable GetResponses(string connectionString, DateTime startDate, DateTime finishDate, int projectId, bool includeText)
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spReport_LogicResponses", 0,
                new SqlParameter("@StartDate", startDate),
                new SqlParameter("@FinishDate", finishDate),
                new SqlParameter("@TemplateId", projectId),
                new SqlParameter("@DisplayText", includeText));
        }

        /// <summary>
        /// Uses the same date window and template id as GetResponses, without the text flag.
        /// </summary>
        public override DataTable GetResults(string connectionString, DateTime startDate, DateTime finishDate, int projectId)        
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spReport_ResultsCSV", 0,
                new SqlParameter("@StartDate", startDate),
                new SqlParameter("@FinishDate", finishDate),
                new SqlParameter("@TemplateId", projectId));
        }

        public override DbDataReader GetPermissions(string connectionString)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSecurity_PermissionList",
                new SqlParameter("@PermissionGuid", DBNull.Value),
                new SqlParameter("@ErrorCode", (object)0));
        }

        /// <summary>
        /// GetRolePermissions and GetRolePermissionList send identical parameters and differ only
        /// in the procedure they call.
        /// </summary>
        public override DbDataReader GetRolePermissions(string connectionString, Guid roleGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSecurity_RolePermissions",
                new SqlParameter("@RoleGuid", roleGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override DbDataReader GetRolePermissionList(string connectionString, Guid roleGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSecurity_RolePermissionList",
                new SqlParameter("@RoleGuid", roleGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        /// <summary>
        /// The remove and update calls for a role permission take the same pair of GUIDs. Here the
        /// permission is listed before the role, but the parameters are matched by name.
        /// </summary>
        public override void DeleteRolePermission(string connectionString, Guid roleGuid, Guid permissionGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSecurity_RemoveRolePermission",
                new SqlParameter("@PermissionGuid", permissionGuid), 
                new SqlParameter("@RoleGuid", roleGuid), 
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void UpdateRolePermission(string connectionString, Guid roleGuid, Guid permissionGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSecurity_UpdateRolePermission",
                new SqlParameter("@PermissionGuid", permissionGuid), 
                new SqlParameter("@RoleGuid", roleGuid), 
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void DeleteFolder(string connectionString, Guid folderGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_RemoveFolder",
                new SqlParameter("@FolderGuid", folderGuid));
        }

        /// <summary>
        /// GetFolder and GetFolders share one procedure. Each sends exactly one of the two filters
        /// and passes NULL for the other: here a folder GUID and no business unit.
        /// </summary>
        public override DbDataReader GetFolder(string connectionString, Guid folderGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGrp_FolderList",
                new SqlParameter("@FolderGuid", folderGuid), 
                new SqlParameter("@BusinessUnitGuid", DBNull.Value));
        }

        /// <summary>
        /// This is the business-unit variant of the shared folder-list call, with the folder filter
        /// set to NULL.
        /// </summary>
        public override DbDataReader GetFolders(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGrp_FolderList", 
                new SqlParameter("@FolderGuid", DBNull.Value),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// The folder GUID, name and business unit are passed in as they are. The same procedure
        /// name is used whether or not the folder already exists.
        /// </summary>
        public override void UpdateFolder(string connectionString, ref Guid folderGuid, string name, Guid businessUnitGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_UpdateFolder",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@Name", name),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// Folder-group links are read and changed through the spFolder_ procedures. The
        /// content-folder equivalents further down use spContent_ procedures with the same
        /// parameter shape.
        /// </summary>
        public override DbDataReader GetFolderGroups(string connectionString, Guid folderGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spFolder_FolderGroupList",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void DeleteFolderGroup(string connectionString, Guid folderGuid, Guid groupGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spFolder_RemoveFolderGroup",
                new SqlParameter("@FolderGuid", folderGuid), 
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void UpdateFolderGroup(string connectionString, ref Guid folderGuid, Guid groupGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spFolder_UpdateFolderGroup",
                new SqlParameter("@FolderGuid", folderGuid), 
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override DbDataReader GetContentFolderGroups(string connectionString, Guid folderGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_FolderGroupList",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        /// <summary>
        /// Fills a DataTable first and only then builds a reader from it. A command's return value
        /// is set only once its results have been fully read, so reading into a table lets
        /// isIndexed be updated before the method returns.
        /// </summary>
        public override DbDataReader GetContentItemPlaceholders(string connectionString, Guid contentItemGuid, ref bool isIndexed)
        {
            DataTable returnTable;

            // Although named @IsIndexed, the ParameterDirection.ReturnValue direction below makes
            // this receive the procedure's integer RETURN value. The initial isIndexed value given
            // here is not what the procedure reads.
            SqlParameter returnParameter = new SqlParameter("@IsIndexed", isIndexed);
            returnParameter.Direction = ParameterDirection.ReturnValue;

            returnTable = SqlHelper.ExecuteDatatable(connectionString, "spContent_ContentItemPlaceholderList",
                new SqlParameter("@ContentItemGuid", contentItemGuid),
                returnParameter);

            // If no value came back, isIndexed keeps whatever the caller passed in. Otherwise any
            // nonzero return value becomes true, so a return of 1 sets it to true and 0 sets it to
            // false.
            if (returnParameter.Value != DBNull.Value)
                isIndexed = Convert.ToBoolean(returnParameter.Value);

            // The reader is built over the in-memory table, so no database connection is held
            // while the caller reads it.
            return returnTable.CreateDataReader();
        }

        public override void UpdateContentItemPlaceholder(string connectionString, Guid contentItemGuid, string placeholder, int typeId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_UpdatePlaceholder",
                new SqlParameter("@ContentItemGuid", contentItemGuid),
                new SqlParameter("@PlaceHolder", placeholder), new SqlParameter("@TypeId", typeId));
        }

        /// <summary>
        /// GetContentFolders and GetContentFolder share spContent_ContentFolderList in the same way
        /// as the project folder methods: one filter is set and the other is sent as NULL.
        /// </summary>
        public override DbDataReader GetContentFolders(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_ContentFolderList",
                new SqlParameter("@FolderGuid", DBNull.Value),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// This per-user listing uses its own procedure and takes both the business unit and the
        /// user. The other content-folder listings filter by only one of these.
        /// </summary>
        public override DbDataReader GetContentFoldersByUser(string connectionString, System.Guid businessUnitGuid, System.Guid userGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_ContentFolderListByUser",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@UserGuid", userGuid));
        }

        public override DbDataReader GetContentFolder(string connectionString, Guid folderGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_ContentFolderList",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@BusinessUnitGuid", DBNull.Value));
        }

        public override DbDataReader GetContentFolderByName(string connectionString, string folderName, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_ContentFolderByName",
                new SqlParameter("@FolderName", folderName),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// Guid.Empty is treated as having no parent and is sent as NULL. The object cast lets the
        /// conditional expression return either DBNull or the boxed GUID.
        /// </summary>
        public override void UpdateContentFolder(string connectionString, ref Guid folderGuid, string name, Guid businessUnitGuid, Guid parentFolderGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_UpdateContentFolder",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@Name", name),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@ParentFolderGuid", parentFolderGuid == Guid.Empty ? DBNull.Value : (object)parentFolderGuid));
        }

        public override void DeleteContentFolderGroup(string connectionString, Guid folderGuid, Guid groupGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_RemoveFolderGroup",
                new SqlParameter("@FolderGuid", folderGuid), 
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void UpdateContentFolderGroup(string connectionString, ref Guid folderGuid, Guid groupGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_UpdateFolderGroup",
                new SqlParameter("@FolderGuid", folderGuid), 
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void DeleteContentFolder(string connectionString, Guid folderGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_RemoveContentFolder",
                new SqlParameter("@FolderGuid", folderGuid));
        }
                
        /// <summary>
        /// The two count methods convert the scalar with Convert.ToInt32. A null result becomes 0,
        /// while DBNull would throw.
        /// </summary>
        public override int ContentFolderContentItemCount(string connectionString, Guid folderGuid)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spContent_ContentFolderContentItemCount",
                new SqlParameter("@FolderGuid", folderGuid)));
        }

        public override int ContentFolderProjectCount(string connectionString, Guid folderGuid)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spContent_ContentFolderProjectCount",
                new SqlParameter("@FolderGuid", folderGuid)));
        }

        /// <summary>
        /// A folder GUID of null stands for having no folder and grants access without a database
        /// call. Only a folder with a value is checked by the procedure.
        /// </summary>
        public override bool ContentFolderUserHasAccess(string connectionString, Guid? folderGuid, Guid userGuid)
        {
            if (!folderGuid.HasValue)
                return true;

            // The user GUID is sent under the name @UserId, so that is the parameter name the
            // procedure must declare.
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spContent_UserHasAccess",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@UserId", userGuid)));
        }

        public override void DeleteDisplayField(string connectionString, Guid dataObjectGuid, string name)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_RemoveDisplayField",
                new SqlParameter("@FieldName", name), 
                new SqlParameter("@DataObjectGuid", dataObjectGuid));
        }

        public override DbDataReader GetDisplayField(string connectionString, Guid dataObjectGuid, string name)
        {
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DisplayFieldList",
                new SqlParameter("@DataObjectGuid", dataObjectGuid),
                new SqlParameter("@Name", name));
        }

        public override DbDataReader GetDisplayFields(string connectionString, Guid dataObject)
        {
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DisplayFieldList",
                new SqlParameter("@DataObjectGuid", dataObject));
        }

        /// <summary>
        /// Updates or sets the display name for one field of a data object, identified by the same
        /// pair as DeleteDisplayField.
        /// </summary>
        public override void UpdateDisplayField(string connectionString, Guid dataObjectGuid, string name, string displayName)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateDisplayField",
                new SqlParameter("@FieldName", name),
                new SqlParameter("@DisplayName", displayName),
                new SqlParameter("@DataObjectGuid", dataObjectGuid));

        }

        /// <summary>
        /// The licence holder count is read as a scalar and converted to int, with the same null
        /// and DBNull handling as the folder counts.
        /// </summary>
        public override int GetLicenseHolderCount(string connectionString, Guid businessUnitGuid, string licenseHolder)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spLicense_GetLicenseHolderCount",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@LicenseHolder", licenseHolder)));
        }

        /// <summary>
        /// The raw bytes are passed as the parameter value, with the SQL type inferred from the
        /// byte array.
        /// </summary>
        public override void SaveLicenseFile(string connectionString, Guid businessUnitGuid, byte[] licenseFile)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spLicense_UpdateLicenseFile",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@LicenseFile", licenseFile));
        }

        public override byte[] GetLicenseFile(string connectionString, Guid businessUnitGuid)
        {
            // A DBNull scalar means there is no stored licence and maps to null. A null scalar
            // also comes back as null through the cast.
            object val = SqlHelper.ExecuteScalar(connectionString, "spLicense_GetLicenseFile",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
            if (val == DBNull.Value)
                return null;

            return (byte[])val;
        }

        /// <summary>
        /// Options are keyed by option code within a business unit. Reads use spOptions_LoadOptions
        /// and writes use spOptions_UpdateOptionValue with the same pair of keys.
        /// </summary>
        public override DbDataReader GetGlobalOption(string connectionString, string optionCode, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spOptions_LoadOptions",
                new SqlParameter("@Code", optionCode), 
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override void UpdateGlobalOption(string connectionString, string optionCode, string value, Guid businessUnitGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spOptions_UpdateOptionValue",
                new SqlParameter("@Code", optionCode), 
                new SqlParameter("@Value", value), 
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// This overload reads one address by its id. The three-argument overload looks addresses
        /// up by owner instead.
        /// </summary>
        public override DbDataReader GetAddress(string connectionString, int addressId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spAddBk_AddressList",
                new SqlParameter("@AddressId", addressId),
                new SqlParameter("@ErrorCode", (object)0));
        }

        /// <summary>
        /// A nonzero userId picks the user's address and userGroupId is ignored. Only when userId
        /// is 0 does the group lookup run: for example, (0, 12) reads group 12, while (5, 12) reads
        /// user 5.
        /// </summary>
        public override DbDataReader GetAddress(string connectionString, int userId, int userGroupId)
        {
            if (userId != 0)
                return SqlHelper.ExecuteReader(connectionString, "spAddBk_UserAddress",
                    new SqlParameter("@UserId", userId),
                    new SqlParameter("@ErrorCode", (object)0));
            return SqlHelper.ExecuteReader(connectionString, "spAddBk_UserGroupAddress",
                new SqlParameter("@UserGroupId", userGroupId),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override DbDataReader GetAddressBook(string connectionString, int userId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spAddBk_UserAddressList",
                new SqlParameter("@UserId", userId),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override DbDataReader GetAddressCustomFields(string connectionString, int addressId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spCustomField_AddressBookCustomFieldList",
                new SqlParameter("@AddressBookCustomFieldID", (object)0),
                new SqlParameter("@AddressId", addressId),
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void UpdateAddress(string connectionString, int subscribeUserId, ref int addressId, string emailAddress, string faxNumber, string firstName, string fullName, string lastName, string organisation, string phoneNumber, string prefix, string reference, string salutation, string title, int typeId, string postalAddress1, string postalAddress2, string postalCountry, string postalPostcode, string postalState, string postalSuburb, string streetAddress1, string streetAddress2, string streetCountry, string streetPostcode, string streetState, string streetSuburb, Boolean emailIndividualMembers)
        {
            // Sending 0 as the initial value gives the output parameter an int type, which the
            // (int) cast below relies on.
            SqlParameter outPut = new SqlParameter("@NewId", (object)0);
            outPut.Direction = ParameterDirection.Output;

            // Parameters are matched by name, so their order here does not need to follow the
            // procedure's declaration. Null strings are passed as the parameter value unchanged.
            SqlHelper.ExecuteNonQuery(connectionString, "spAddBk_UpdateAddress",
                new SqlParameter("@AddressId", addressId),
                new SqlParameter("@AddressTypeId", typeId),
                new SqlParameter("@Reference", reference),
                new SqlParameter("@Prefix", prefix),
                new SqlParameter("@Title", title),
                new SqlParameter("@FullName", fullName),
                new SqlParameter("@FirstName", firstName),
                new SqlParameter("@LastName", lastName),
                new SqlParameter("@Salutation", salutation),
                new SqlParameter("@Organisation", organisation),
                new SqlParameter("@EmailAddress", emailAddress),
                new SqlParameter("@FaxNumber", faxNumber),
                new SqlParameter("@PhoneNumber", phoneNumber),
                new SqlParameter("@StreetAddress1", streetAddress1),
                new SqlParameter("@StreetAddress2", streetAddress2),
                new SqlParameter("@StreetSuburb", streetSuburb),
                new SqlParameter("@StreetState", streetState),
                new SqlParameter("@StreetPostcode", streetPostcode),
                new SqlParameter("@StreetCountry", streetCountry),
                new SqlParameter("@PostalAddress1", postalAddress1),
                new SqlParameter("@PostalAddress2", postalAddress2),
                new SqlParameter("@PostalSuburb", postalSuburb),
                new SqlParameter("@PostalState", postalState),
                new SqlParameter("@PostalPostcode", postalPostcode),
                new SqlParameter("@PostalCountry", postalCountry),
                new SqlParameter("@SubscribeUser", subscribeUserId),
                new SqlParameter("@EmailIndividualMembers", emailIndividualMembers),
                outPut,
                new SqlParameter("@ErrorCode", (object)0));

            // The id is overwritten only when a positive id came back. For example, saving with
            // addressId 0 and receiving @NewId 57 leaves addressId at 57, while a returned 0 or
            // NULL keeps the id the caller passed.
            if (outPut.Value != DBNull.Value && (int)outPut.Value > 0)
                addressId = (int)outPut.Value;
        }

        public override void UpdateAddressCustomField(string connectionString, int addressCustomFieldId, int addressId, int customFieldId, string value)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spCustomField_UpdateAddressBookCustomField",
                new SqlParameter("@AddressBookCustomFieldId", addressCustomFieldId), 
                new SqlParameter("@AddressId", addressId), 
                new SqlParameter("@customfieldid", customFieldId),
                new SqlParameter("@CustomValue", value), 
                new SqlParameter("@ErrorCode", (object)0));
        }

        public override void DeleteAddress(string connectionString, int addressId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spAddBk_RemoveAddress",
                new SqlParameter("@AddressId", addressId),
                new SqlParameter("@ErrorCode", (object)0));
        }
    }
}
