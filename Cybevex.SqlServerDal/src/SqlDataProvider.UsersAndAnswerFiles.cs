/*
 * Maps each data-access call onto one SQL Server stored procedure, or for database management onto
 * plain SQL text, through SqlHelper. The connection string arrives with every call and no state is
 * kept between calls. Most methods hand back a reader, scalar or DataTable as it comes. Shared
 * private helpers do the repeated work: DbValue turns null into DBNull, ScalarToGuid reads Guid
 * scalars, UserSearch builds the common user filters, and AnswerFile and SaveAnswerFile sit behind
 * the public answer-file overloads. Readers are returned undisposed, except in GetAddressFields,
 * IsBlankDb, ConfirmDboPermissions and AssignExecutorReaderWriter, which read and dispose their
 * own.
 */
using Cybevex.Dal;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

namespace Cybevex.SqlServerDal
{
    /// <summary>
    /// The DataProvider members the other SqlDataProvider files leave out. Each calls a stored
    /// procedure named after its neighbours' convention and passes every value as a parameter.
    /// </summary>
    public partial class SqlDataProvider : DataProvider
    {
        /// <summary>
        /// A SqlParameter whose Value is null counts as not supplied rather than as SQL NULL, so
        /// nulls are swapped for DBNull.Value. Boxed nullables land here too: DbValue((int?)null)
        /// gives DBNull.Value, while DbValue((int?)5) gives a boxed 5.
        /// </summary>
        private static object DbValue(object value)
        {
            return value ?? DBNull.Value;
        }

        /// <summary>
        /// A null or DBNull scalar becomes Guid.Empty, so callers test against Guid.Empty rather
        /// than null. Any other value is unboxed, which throws InvalidCastException if it is not a
        /// Guid.
        /// </summary>
        private static Guid ScalarToGuid(object value)
        {
            return value == null || value == DBNull.Value ? Guid.Empty : (Guid)value;
        }

        #region Workflow and actions
        /// <summary>
        /// Looks up one Guid for a task list state and assigned type. If the procedure yields
        /// nothing or NULL, the caller gets Guid.Empty through ScalarToGuid.
        /// </summary>
        public override Guid WorkflowAssignedGuidByTaskListStateGuid(string connectionString, Guid taskListStateId, int assignedType)
        {
            return ScalarToGuid(SqlHelper.ExecuteScalar(connectionString, "spWorkflow_WorkflowAssignedGuidByTaskListStateGuid",
                new SqlParameter("@taskListStateGuid", taskListStateId),
                new SqlParameter("@AssignedType", assignedType)));
        }

        public override void RegisterActionAvailableDocument(string connectionString, Guid actionTypeId, Guid actionOutputId, string name, int format)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spRouting_RegisterActionAvailableDocument",
                new SqlParameter("@ActionTypeId", actionTypeId),
                new SqlParameter("@ActionDocumentGuid", actionOutputId),
                new SqlParameter("@Name", name),
                new SqlParameter("@Format", format));
        }

        /// <summary>
        /// The reader is returned without a using block, so the caller owns it and must dispose it.
        /// </summary>
        public override DbDataReader GetActionAvailableDocuments(string connectionString, Guid actionTypeId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spRouting_ActionAvailableDocumentList",
                new SqlParameter("@ActionTypeId", actionTypeId));
        }
        #endregion

        #region Groups and roles
        public override DbDataReader GetWindowsGroups(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_GroupList",
                new SqlParameter("@UserGroupGuid", DBNull.Value),
                new SqlParameter("@BusinessUnitGUID", businessUnitGuid),
                new SqlParameter("@WindowsGroups", true));
        }

        /// <summary>
        /// GetRole and GetRoles call one procedure with opposite filters. Here the role Guid is set
        /// and the business unit is NULL; GetRoles sends the reverse.
        /// </summary>
        public override DbDataReader GetRole(string connectionString, Guid id)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_AdminLevelList",
                new SqlParameter("@RoleGuid", id),
                new SqlParameter("@BusinessUnitGuid", DBNull.Value));
        }

        public override DbDataReader GetRoles(string connectionString, Guid businessUnit)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_AdminLevelList",
                new SqlParameter("@RoleGuid", DBNull.Value),
                new SqlParameter("@BusinessUnitGuid", businessUnit));
        }
        #endregion

        #region Projects
        /// <summary>
        /// Convert.ToInt32 accepts whichever numeric type the scalar comes back as, and turns a
        /// null scalar into 0.
        /// </summary>
        public override int GetProjectCount(string connectionString, Guid folderGuid, Guid groupGuid, bool chkAnonymous)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spProjectGrp_ProjectCount",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@ProjectGroupGuid", groupGuid),
                new SqlParameter("@Anonymous", chkAnonymous)));
        }

        /// <summary>
        /// Both ref arguments are overwritten from the procedure's outputs. Their incoming values
        /// are never read.
        /// </summary>
        public override void GetInUseProjectLicenseCount(string connectionString, Guid businessUnitGuid, ref int namedCount, ref int anonymousCount)
        {
            // These Int parameters are output-only, so they send no value in. Their Value is read
            // back once the call returns.
            var named = new SqlParameter("@NamedCount", SqlDbType.Int) { Direction = ParameterDirection.Output };
            var anonymous = new SqlParameter("@AnonymousCount", SqlDbType.Int) { Direction = ParameterDirection.Output };
            SqlHelper.ExecuteNonQuery(connectionString, "spLicense_InUseProjectCount",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid), named, anonymous);
            // A NULL output is reported as 0 instead of failing the int unbox. Any other value
            // must be an int.
            namedCount = named.Value == DBNull.Value ? 0 : (int)named.Value;
            anonymousCount = anonymous.Value == DBNull.Value ? 0 : (int)anonymous.Value;
        }

        public override DbDataReader GetProjects(string connectionString, Guid userGuid, int projectTypeId, string searchString, string fullText, string purpose)
        {
            return GetProjectsByFolder(connectionString, userGuid, projectTypeId, searchString, fullText, purpose, Guid.Empty);
        }

        public override DbDataReader GetProjectsByFolder(string connectionString, Guid userGuid, int projectTypeId, string searchString, string fullText, string purpose, Guid folderGuid)
        {
            // The three optional strings become NULL when null. Guid.Empty as folder is also sent
            // as NULL. The (object) cast gives both branches of that conditional the common type
            // object.
            return SqlHelper.ExecuteReader(connectionString, "spProject_ProjectList",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@TemplateTypeId", projectTypeId),
                new SqlParameter("@SearchString", DbValue(searchString)),
                new SqlParameter("@FullText", DbValue(fullText)),
                new SqlParameter("@Purpose", DbValue(purpose)),
                new SqlParameter("@FolderGuid", folderGuid == Guid.Empty ? DBNull.Value : (object)folderGuid));
        }

        public override void UpdateBinary(string connectionString, byte[] bytes, Guid templateGuid, Guid fileGuid, string formatType)
        {
            // Setting VarBinary explicitly keeps the parameter typed when bytes is null. The value
            // is then DBNull, which carries no type to infer from.
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateBinary",
                new SqlParameter("@Bytes", DbValue(bytes)) { SqlDbType = SqlDbType.VarBinary },
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@FileGuid", fileGuid),
                new SqlParameter("@FormatType", formatType));
        }

        /// <summary>
        /// Targets the same template and file as UpdateBinary. The bytes are named by a template
        /// edit Guid instead of being passed in as an array.
        /// </summary>
        public override void UpdateBinaryFromEdit(string connectionString, Guid templateEditGuid, Guid templateGuid, Guid fileGuid, string formatType)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spTemplateEdit_UpdateBinaryFromEdit",
                new SqlParameter("@TemplateEditGuid", templateEditGuid),
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@FileGuid", fileGuid),
                new SqlParameter("@FormatType", formatType));
        }

        /// <summary>
        /// contentGuid is a string, not a Guid, and is bound as a string.
        /// </summary>
        public override DbDataReader GetProjectsByContentItem(string connectionString, string contentGuid, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProject_ProjectsByContentItem",
                new SqlParameter("@ContentGuid", contentGuid),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// Returns a filled DataTable rather than a reader, so the caller has nothing to dispose
        /// and needs no open reader.
        /// </summary>
        public override DataTable GetFoldersByProject(string connectionString, Guid projectGuid)
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spProjectGrp_FoldersByProject",
                new SqlParameter("@ProjectGuid", projectGuid));
        }

        /// <summary>
        /// Also a DataTable, usable after the call without further database access.
        /// </summary>
        public override DataTable GetProjectVersions(string connectionString, Guid projectGuid)
        {
            return SqlHelper.ExecuteDatatable(connectionString, "spProject_VersionList",
                new SqlParameter("@ProjectGuid", projectGuid));
        }

        /// <summary>
        /// versionNumber and nextVersion travel as strings sent as given. Only the comment goes
        /// through DbValue and becomes NULL when null.
        /// </summary>
        public override void RestoreVersion(string connectionString, Guid projectGuid, string versionNumber, Guid userGuid, string restoreVersionComment, string nextVersion)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_RestoreVersion",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@VersionNumber", versionNumber),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@Comment", DbValue(restoreVersionComment)),
                new SqlParameter("@NextVersion", nextVersion));
        }
        #endregion

        #region Users
        /// <summary>
        /// Gathers the first column of every row as a string. An empty result gives an empty list,
        /// never null.
        /// </summary>
        public override List<string> GetAddressFields(string connectionString, Guid businessUnitGuid)
        {
            var fields = new List<string>();
            // Unlike the reader-returning methods, this one consumes the reader itself. The using
            // block disposes it even if reading throws.
            using (DbDataReader dr = SqlHelper.ExecuteReader(connectionString, "spAddBk_AddressFieldList",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid)))
            {
                while (dr.Read())
                {
                    // ToString on a DBNull cell yields an empty string, so a NULL value appears as
                    // "" in the list.
                    fields.Add(dr[0].ToString());
                }
            }
            return fields;
        }

        public override DbDataReader GetUserSession(string connectionString, Guid userSessionGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSession_UserSession",
                new SqlParameter("@SessionGuid", userSessionGuid));
        }

        public override DbDataReader GetUser(string connectionString, Guid userGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserByGuid",
                new SqlParameter("@UserGuid", userGuid));
        }

        /// <summary>
        /// The int overload calls a different procedure from the Guid overload above. The compiler
        /// picks between them by argument type.
        /// </summary>
        public override DbDataReader GetUser(string connectionString, int userId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserById",
                new SqlParameter("@UserId", userId));
        }

        /// <summary>
        /// A single text parameter carries either a user name or an email. The matching is left to
        /// the procedure.
        /// </summary>
        public override DbDataReader GetUsers(string connectionString, Guid businessUnitGuid, string usernameOrEmail)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserByUsernameOrEmail",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@UsernameOrEmail", usernameOrEmail));
        }

        /// <summary>
        /// A plain list using the six shared filters from UserSearch.
        /// </summary>
        public override DbDataReader GetUsers(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserList", UserSearch(businessUnitGuid, searchGroup, searchUserName, searchFirstName, searchLastName, showActive));
        }

        /// <summary>
        /// Uses the same filters as GetUsers plus a row window: startRow 20 and maximumRows 10 ask
        /// for ten rows from position 20. Whether positions count from zero or one is up to the
        /// procedure.
        /// </summary>
        public override DbDataReader GetUsersPaging(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive, int startRow, int maximumRows)
        {
            // UserSearch returns a fixed-size array. It is copied into a list so the two paging
            // parameters can be appended.
            var parameters = new List<SqlParameter>(UserSearch(businessUnitGuid, searchGroup, searchUserName, searchFirstName, searchLastName, showActive));
            parameters.Add(new SqlParameter("@StartRow", startRow));
            parameters.Add(new SqlParameter("@MaximumRows", maximumRows));
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserListPaging", parameters.ToArray());
        }

        /// <summary>
        /// Counts with the same filters as GetUsers and GetUsersPaging, so the total matches the
        /// paged rows. A null scalar becomes 0.
        /// </summary>
        public override int GetUsersCount(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spUsers_UserListCount", UserSearch(businessUnitGuid, searchGroup, searchUserName, searchFirstName, searchLastName, showActive)));
        }

        /// <summary>
        /// Builds a fresh array on each call, so no SqlParameter object is shared between two
        /// commands; ADO.NET refuses a parameter already held by another collection. The three name
        /// filters become NULL when null. The group id and the active flag are always sent as ints.
        /// </summary>
        private static SqlParameter[] UserSearch(Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive)
        {
            return new[]
            {
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@UserGroupId", searchGroup),
                new SqlParameter("@UserName", DbValue(searchUserName)),
                new SqlParameter("@FirstName", DbValue(searchFirstName)),
                new SqlParameter("@LastName", DbValue(searchLastName)),
                new SqlParameter("@ShowActive", showActive)
            };
        }

        public override DbDataReader GetDeletedUser(string connectionString, Guid userGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_DeletedUser",
                new SqlParameter("@UserGuid", userGuid));
        }

        /// <summary>
        /// The hash is sent as given. The salt may be null and then goes as NULL.
        /// </summary>
        public override void UpdatePassword(string connectionString, Guid userGuid, string passwordHash, string passwordSalt, int passwordFormat)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spUsers_UpdatePassword",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@PasswordHash", passwordHash),
                new SqlParameter("@PasswordSalt", DbValue(passwordSalt)),
                new SqlParameter("@PasswordFormat", passwordFormat));
        }

        public override DbDataReader GetGuestUser(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_GuestUser",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// The parameters are listed in a different order from the signature. Each is bound by its
        /// name, so the listing order does not change the values.
        /// </summary>
        public override DbDataReader FindUserByUsername(string connectionString, Guid businessUnitGuid, string username)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserByUsername",
                new SqlParameter("@UserName", username),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// The signature takes showActiveUsers before the name filters, but UserSearch takes it
        /// last, so the arguments are reordered here. Swapping an int and a string by mistake would
        /// not compile.
        /// </summary>
        public override DbDataReader GetUserData(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, int showActiveUsers, string searchFirstName, string searchLastName)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserDataList", UserSearch(businessUnitGuid, searchGroup, searchUserName, searchFirstName, searchLastName, showActiveUsers));
        }

        public override void UpdateResetPwdRequest(string connectionString, Guid userGuid, string token, DateTime tokenExpiresOn)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spUser_UpdateResetPwdRequest",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@Token", DbValue(token)),
                new SqlParameter("@TokenExpiresOnUtc", tokenExpiresOn));
        }

        public override DbDataReader GetUserByResetPwdToken(string connectionString, string token)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUser_UserByResetPwdToken",
                new SqlParameter("@Token", token));
        }
        #endregion

        #region Categories and group outputs
        public override DbDataReader GetCategory(string connectionString, Guid businessUnitGuid, int categoryId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_CategoryList",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CategoryId", categoryId));
        }

        public override DbDataReader GetCategories(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spContent_CategoryList",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CategoryId", DBNull.Value));
        }

        public override void UpdateCategory(string connectionString, Guid businessUnitGuid, int categoryId, string name)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_UpdateCategory",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CategoryId", categoryId),
                new SqlParameter("@Name", name));
        }

        /// <summary>
        /// Sends only the category id, with no business unit, unlike UpdateCategory.
        /// </summary>
        public override void DeleteCategory(string connectionString, int categoryId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_RemoveCategory",
                new SqlParameter("@CategoryId", categoryId));
        }

        public override DbDataReader GetGroupOutputs(string connectionString, Guid groupGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGrp_GroupOutputList",
                new SqlParameter("@GroupGuid", groupGuid));
        }

        public override void UpdateGroupOutput(string connectionString, Guid groupGuid, int formatTypeId, bool @lock, bool embedFullFonts, bool createOutline)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_UpdateGroupOutput",
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@FormatTypeId", formatTypeId),
                new SqlParameter("@LockOutput", @lock),
                new SqlParameter("@EmbedFullFonts", embedFullFonts),
                new SqlParameter("@CreateOutline", createOutline));
        }

        /// <summary>
        /// Removes by the same group and format pair that UpdateGroupOutput writes.
        /// </summary>
        public override void DeleteGroupOutput(string connectionString, Guid groupGuid, int formatTypeId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_RemoveGroupOutput",
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@FormatTypeId", formatTypeId));
        }
        #endregion

        #region Answer files
        /// <summary>
        /// The four public getters differ only in which key is set and whether XML is requested.
        /// The unused key is passed as null, which AnswerFile sends as NULL.
        /// </summary>
        public override DbDataReader GetAnswerFile(string connectionString, int answerFileId)
        {
            return AnswerFile(connectionString, answerFileId, null, true);
        }

        public override DbDataReader GetAnswerFile(string connectionString, Guid answerFileGuid)
        {
            return AnswerFile(connectionString, null, answerFileGuid, true);
        }

        public override DbDataReader GetAnswerFileNoXml(string connectionString, int answerFileId)
        {
            return AnswerFile(connectionString, answerFileId, null, false);
        }

        public override DbDataReader GetAnswerFileNoXml(string connectionString, Guid answerFileGuid)
        {
            return AnswerFile(connectionString, null, answerFileGuid, false);
        }

        private static DbDataReader AnswerFile(string connectionString, int? answerFileId, Guid? answerFileGuid, bool includeXml)
        {
            return SqlHelper.ExecuteReader(connectionString, "spAnswer_AnswerFile",
                new SqlParameter("@AnswerFile_ID", DbValue(answerFileId)),
                new SqlParameter("@AnswerFile_Guid", DbValue(answerFileGuid)),
                new SqlParameter("@IncludeXml", includeXml));
        }

        public override DbDataReader GetAnswerFiles(string connectionString, Guid userGuid, Guid templateGroupGuid, bool includeInProgress)
        {
            return SqlHelper.ExecuteReader(connectionString, "spAnswer_AnswerFileList",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@TemplateGroupGuid", templateGroupGuid),
                new SqlParameter("@IncludeInProgress", includeInProgress));
        }

        public override DbDataReader GetAllAnswerFiles(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spAnswer_AllAnswerFiles",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// Saves through the shared helper without extra parameters, so its params array is empty.
        /// answerFileId is replaced with the id the helper returns.
        /// </summary>
        public override void UpdateAnswerFile08050012(string connectionString, ref int answerFileId, Guid answerFile_Guid, string unencryptedAnswerString, string description, bool inProgress, DateTime runDate, Guid templateGroupGuid, Guid userGuid, byte[] encryptedAnswerString)
        {
            answerFileId = SaveAnswerFile(connectionString, answerFileId, answerFile_Guid, unencryptedAnswerString, description, inProgress, runDate, templateGroupGuid, userGuid, encryptedAnswerString);
        }

        /// <summary>
        /// Adds five parameters to the shared save. loginTimeUtc, latitude and longitude become
        /// NULL when they have no value; firstLaunchTimeUtc and RunID are always sent.
        /// </summary>
        public override void UpdateAnswerFile(string connectionString, ref int answerFileId, Guid answerFile_Guid, string unencryptedAnswerString, string description, bool inProgress, DateTime runDate, Guid templateGroupGuid, Guid userGuid, byte[] encryptedAnswerString, DateTime firstLaunchTimeUtc, Guid RunID, DateTime? loginTimeUtc, decimal? latitude, decimal? longitude)
        {
            answerFileId = SaveAnswerFile(connectionString, answerFileId, answerFile_Guid, unencryptedAnswerString, description, inProgress, runDate, templateGroupGuid, userGuid, encryptedAnswerString,
                new SqlParameter("@FirstLaunchTimeUtc", firstLaunchTimeUtc),
                new SqlParameter("@RunID", RunID),
                new SqlParameter("@LoginTimeUtc", DbValue(loginTimeUtc)),
                new SqlParameter("@Latitude", DbValue(latitude)),
                new SqlParameter("@Longitude", DbValue(longitude)));
        }

        /// <summary>
        /// Saves the answer file and gives back its id, the new one when the row was added.
        /// </summary>
        private static int SaveAnswerFile(string connectionString, int answerFileId, Guid answerFileGuid, string unencryptedAnswerString, string description, bool inProgress, DateTime runDate, Guid templateGroupGuid, Guid userGuid, byte[] encryptedAnswerString, params SqlParameter[] more)
        {
            // InputOutput sends the caller's id in and lets the procedure write one back. For
            // example, with 0 sent in and 42 written back, the method returns 42.
            var id = new SqlParameter("@AnswerFile_ID", SqlDbType.Int) { Direction = ParameterDirection.InputOutput, Value = answerFileId };
            // The base set is the same for both public save methods. Extra parameters are added
            // after it.
            var parameters = new List<SqlParameter>
            {
                id,
                new SqlParameter("@AnswerFile_Guid", answerFileGuid),
                new SqlParameter("@AnswerString", DbValue(unencryptedAnswerString)),
                new SqlParameter("@Description", DbValue(description)),
                new SqlParameter("@InProgress", inProgress),
                new SqlParameter("@RunDate", runDate),
                new SqlParameter("@TemplateGroupGuid", templateGroupGuid),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@EncryptedAnswerString", DbValue(encryptedAnswerString)) { SqlDbType = SqlDbType.VarBinary }
            };
            // Extra parameters from UpdateAnswerFile go after the base set. An empty array adds
            // nothing.
            parameters.AddRange(more);
            SqlHelper.ExecuteNonQuery(connectionString, "spAnswer_UpdateAnswerFile", parameters.ToArray());
            // If the output is NULL, the id sent in comes back unchanged. Any other value must be
            // an int or the unbox throws.
            return id.Value == DBNull.Value ? answerFileId : (int)id.Value;
        }

        public override void DeleteAnswerFile(string connectionString, Guid answerFileGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spAnswer_RemoveAnswerFile",
                new SqlParameter("@AnswerFile_Guid", answerFileGuid));
        }
        #endregion

        #region Business units
        public override DbDataReader GetTenancy(string connectionString, Guid id)
        {
            return SqlHelper.ExecuteReader(connectionString, "spTenant_Tenancy",
                new SqlParameter("@BusinessUnitGuid", id));
        }

        /// <summary>
        /// The url is sent as given; matching it to a business unit is left to the procedure.
        /// </summary>
        public override DbDataReader IdentifyBusinessUnit(string connectionString, string url)
        {
            return SqlHelper.ExecuteReader(connectionString, "spTenant_IdentifyBusinessUnit",
                new SqlParameter("@Url", url));
        }

        public override void ResetTenancyKeyDateTime(string connectionString, Guid businessUnitGuid, DateTime tenancyKeyDateTimeUtc)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spTenant_ResetTenancyKeyDateTime",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@TenancyKeyDateTimeUtc", tenancyKeyDateTimeUtc));
        }
        #endregion

        #region Database management
        /// <summary>
        /// A database holding no user tables is blank. Plain SQL, as a blank database has no
        /// procedures yet.
        /// </summary>
        public override bool IsBlankDb(string connectionString)
        {
            // COUNT(*) always yields one row. is_ms_shipped = 0 excludes tables shipped with SQL
            // Server, so a count of 0 gives true and a count of 3 gives false.
            using (DbDataReader dr = SqlHelper.ExecuteReaderText(connectionString, "SELECT COUNT(*) FROM sys.tables WHERE is_ms_shipped = 0"))
            {
                // If no row is read, the method reports false.
                return dr.Read() && Convert.ToInt32(dr[0]) == 0;
            }
        }

        /// <summary>
        /// Throws unless the connection's user owns the database.
        /// </summary>
        public override void ConfirmDboPermissions(string connectionString)
        {
            // IS_MEMBER returns 1 for a member, 0 for a non-member, and NULL when membership
            // cannot be determined.
            using (DbDataReader dr = SqlHelper.ExecuteReaderText(connectionString, "SELECT IS_MEMBER('db_owner')"))
            {
                // Only an exact 1 passes. No row, NULL or 0 all lead to the exception.
                if (!dr.Read() || dr[0] == DBNull.Value || Convert.ToInt32(dr[0]) != 1)
                {
                    throw new UnauthorizedAccessException("The database connection needs db_owner rights.");
                }
            }
        }

        /// <summary>
        /// Gives the user of connectionString read, write and execute rights, working through the
        /// dbo connection. The user name goes in as a parameter and is quoted by the server.
        /// </summary>
        public override void AssignExecutorReaderWriter(string dboConnectionString, string connectionString)
        {
            // Parsing throws ArgumentException on a malformed connection string, before any SQL
            // runs.
            var builder = new SqlConnectionStringBuilder(connectionString);
            // With Windows authentication or no user id there is no SQL login name to map, so the
            // method does nothing.
            if (builder.IntegratedSecurity || string.IsNullOrEmpty(builder.UserID))
            {
                return;
            }

            // The batch runs in order: the role is created before anyone is added to it, and the
            // database user before sp_addrolemember names it. CREATE USER takes no variable for
            // its name, so the statement is built from QUOTENAME'd values and run with EXEC. Each
            // IF lets a rerun skip a role or user that already exists. The user takes the login's
            // name.
            const string sql =
                "IF DATABASE_PRINCIPAL_ID('db_executor') IS NULL BEGIN CREATE ROLE db_executor; GRANT EXECUTE TO db_executor; END; " +
                "IF DATABASE_PRINCIPAL_ID(@User) IS NULL BEGIN DECLARE @create nvarchar(400) = N'CREATE USER ' + QUOTENAME(@User) + N' FOR LOGIN ' + QUOTENAME(@User); EXEC (@create); END; " +
                "EXEC sp_addrolemember N'db_datareader', @User; EXEC sp_addrolemember N'db_datawriter', @User; EXEC sp_addrolemember N'db_executor', @User;";
            // The reader is opened only to run the batch. The empty using block disposes it
            // straight away.
            using (DbDataReader dr = SqlHelper.ExecuteReaderText(dboConnectionString, sql, new SqlParameter("@User", builder.UserID)))
            {
            }
        }

        /// <summary>
        /// messages and runID may be null and are then sent as NULL. All other values are always
        /// sent.
        /// </summary>
        public override void InsertSyncLog(string connectionString, DateTime dateTimeUtc, Guid receivedGuid, int receivedType, Guid userGuid, string messages, Guid? runID)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSync_InsertSyncLog",
                new SqlParameter("@DateTimeUtc", dateTimeUtc),
                new SqlParameter("@ReceivedGuid", receivedGuid),
                new SqlParameter("@ReceivedType", receivedType),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@Messages", DbValue(messages)),
                new SqlParameter("@RunID", DbValue(runID)));
        }
        #endregion

        #region Sign-offs and data service credentials
        /// <summary>
        /// GetSignOff and GetSignOffs share one procedure. One sets the sign-off id, the other the
        /// user id, and each sends the other filter as NULL.
        /// </summary>
        public override DbDataReader GetSignOff(string connectionString, int signOffId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSignOff_SignOffList",
                new SqlParameter("@SignOffId", signOffId),
                new SqlParameter("@UserId", DBNull.Value));
        }

        public override DbDataReader GetSignOffs(string connectionString, int userId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSignOff_SignOffList",
                new SqlParameter("@SignOffId", DBNull.Value),
                new SqlParameter("@UserId", userId));
        }

        /// <summary>
        /// name and otherDetail may be null and are then sent as NULL.
        /// </summary>
        public override void UpdateSignOff(string connectionString, int signOffId, int userId, string name, string otherDetail)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSignOff_UpdateSignOff",
                new SqlParameter("@SignOffId", signOffId),
                new SqlParameter("@UserId", userId),
                new SqlParameter("@Name", DbValue(name)),
                new SqlParameter("@OtherDetail", DbValue(otherDetail)));
        }

        public override void DeleteSignOff(string connectionString, int signOffId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSignOff_RemoveSignOff",
                new SqlParameter("@SignOffId", signOffId));
        }

        public override DbDataReader GetDataServiceCredentials(string connectionString, int userId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_CredentialList",
                new SqlParameter("@UserId", userId));
        }
        #endregion
    }
}
