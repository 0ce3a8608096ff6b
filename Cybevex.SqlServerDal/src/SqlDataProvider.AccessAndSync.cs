/*
 * Implements DataProvider operations against SQL Server through SqlHelper. Nearly every method
 * turns its arguments into SqlParameter objects, runs one stored procedure on the connection
 * string it is given, and then returns a reader, converts a single scalar, or discards the result.
 * The methods share no instance state, so they can be called in any order, and any reader handed
 * back stays with the caller to read and dispose. Some rules recur across the file:
 * DateTime.MinValue, null and sometimes empty strings are sent as DBNull, and scalars are turned
 * into bool, int, DateTime, Guid or string with Convert, a cast or ToString. GetXmlReader is the
 * one method that works on a reader already obtained instead of querying.
 */
using Cybevex.Dal;
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Xml;

namespace Cybevex.SqlServerDal
{
    public partial class SqlDataProvider: DataProvider
    {
        /// <summary>
        /// Gets the version.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <returns></returns>
        public override string GetVersion(string connectionString)
        {
            // ToString is called on the result directly, so the procedure must return a non-null
            // first value. The @ErrorCode value 0 is cast to object because a bare literal 0
            // converts implicitly to SqlDbType, which would pick the SqlParameter(string,
            // SqlDbType) constructor instead of setting a value.
            return SqlHelper.ExecuteScalar(connectionString,
                "spVersionNumber",
                new SqlParameter("@ErrorCode", (object)0)).ToString();
        }

        /// <summary>
        /// Gets the job defintion by Search clause.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="businessUnitGuid">The business unit unique identifier.</param>
        /// <param name="name">The name.</param>
        /// <param name="dateCreatedFrom">The date created from.</param>
        /// <param name="dateCreatedTo">The date created to.</param>
        /// <param name="nextRunFrom">The next run from.</param>
        /// <param name="nextRunTo">The next run to.</param>
        /// <returns>DbDataReader.</returns>
        public override DbDataReader GetJobDefinitionsBySearch(string connectionString, Guid businessUnitGuid, string name,
            DateTime dateCreatedFrom, DateTime dateCreatedTo, DateTime nextRunFrom, DateTime nextRunTo)
        {
            // DateTime.MinValue means "no bound" and is sent as DBNull. It is also outside the
            // range of the DateTime SQL type inferred for these parameters, so it could not be
            // sent as is. Each To bound is moved one day later, so a To value at midnight still
            // reaches times later that same day. A null name is sent as an empty string because a
            // parameter whose Value is null is not sent at all.
            return SqlHelper.ExecuteReader(connectionString, "spJob_JobDefinitionSearch",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@Name", name ?? ""),
                new SqlParameter("@DateCreatedFrom", dateCreatedFrom == DateTime.MinValue ? DBNull.Value : (Object)dateCreatedFrom),
                new SqlParameter("@DateCreatedTo", dateCreatedTo == DateTime.MinValue ? DBNull.Value : (Object)dateCreatedTo.AddDays(1)),
                new SqlParameter("@NextRunFrom", nextRunFrom == DateTime.MinValue ? DBNull.Value : (Object)nextRunFrom),
                new SqlParameter("@NextRunTo", nextRunTo == DateTime.MinValue ? DBNull.Value : (Object)nextRunTo.AddDays(1)));
           }

        /// <summary>
        /// Deletes a recurrence pattern from the database
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="jobDefinitionId">Guid of Job Definition</param>
        public override void DeleteRecurrencePatternByJobId(string connectionString, Guid jobDefinitionId)
        {
            // Deletes by the owning job definition's Guid, whereas DeleteRecurrenceById below
            // deletes by the pattern's own Guid through a different procedure.
            SqlHelper.ExecuteNonQuery(connectionString, "spJob_DeleteRecurrencePattern",
                new SqlParameter("@JobDefinitionId", jobDefinitionId));
        }

        /// <summary>
        /// Deletes a recurrence pattern from the database
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="recurrencePatternId">Guid of Recurrence Pattern</param>
        public override void DeleteRecurrenceById(string connectionString, Guid recurrencePatternId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "sp_DeleteRecurrenceById",
                new SqlParameter("@RecurrencePatternId", recurrencePatternId));
        }

        /// <summary>
        /// Removes the styles.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="projectGuid">The project unique identifier.</param>
        public override void RemoveStyles(string connectionString, Guid projectGuid)
        {
            // Nothing is read back, so callers can't tell from this call whether any style rows
            // existed for the project.
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_RemoveStyles",
                new SqlParameter("@ProjectGuid", projectGuid));
        }

        /// <summary>
        /// Updates the style.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="projectGuid">The project unique identifier.</param>
        /// <param name="title">The title.</param>
        /// <param name="fontName">Name of the font.</param>
        /// <param name="size">The size.</param>
        /// <param name="fontColour">Color of the font.</param>
        /// <param name="bold">if set to <c>true</c> [bold].</param>
        /// <param name="italic">if set to <c>true</c> [italic].</param>
        /// <param name="underline">if set to <c>true</c> [underline].</param>
        public override void UpdateStyle(string connectionString, Guid projectGuid, string title, string fontName, float size,
            int fontColour, bool bold, bool italic, bool underline)
        {
            // The colour travels as an int and the three flags as booleans; the float size is
            // inferred as the Real SQL type.
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateStyle",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@Title", title),
                new SqlParameter("@FontName", fontName),
                new SqlParameter("@Size", size),
                new SqlParameter("@FontColour", fontColour),
                new SqlParameter("@Bold", bold),
                new SqlParameter("@Italic", italic),
                new SqlParameter("@Underline", underline));
        }

        /// <summary>
        /// Gets the styles.
        /// </summary>
        public override DbDataReader GetStyles(string connectionString, Guid projectGuid)
        {
            // Returns an open reader over the project's style rows; the caller reads and disposes
            // it.
            return SqlHelper.ExecuteReader(connectionString, "spProject_StylesList",
                new SqlParameter("@ProjectGuid", projectGuid));
        }

        public override DbDataReader GetBusinessUnits(string connectionString)
        {
            // Sends NULL for @BusinessUnitGuid instead of a specific unit, plus an input
            // @ErrorCode of 0. Because that parameter keeps the default Input direction, any code
            // the procedure sets is not read back here.
            return SqlHelper.ExecuteReader(connectionString, "spTenant_BusinessUnitList", new SqlParameter("@BusinessUnitGuid", DBNull.Value), new SqlParameter("@ErrorCode", (object)0));
        }

        /// <summary>
        /// Identifies the business unit.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="id">The unique identifier.</param>
        /// <returns></returns>
        public override DbDataReader IdentifyBusinessUnit(string connectionString, int id)
        {
            // Looks up a business unit by its integer identifier rather than by Guid and returns
            // whatever rows the procedure yields.
            return SqlHelper.ExecuteReader(connectionString, "spTenant_IdentifyBusinessUnit",
                new SqlParameter("@BusinessUnitIdentifier", id));
        }

        /// <summary>
        /// Resets the eula acceptance.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="businessUnitGuid">The business unit unique identifier.</param>
        public override void ResetEulaAcceptance(string connectionString, Guid businessUnitGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spTenant_ResetEulaAcceptance",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        /// <summary>
        /// Increments the tracker.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="businessUnitGuid">The business unit unique identifier.</param>
        public override void IncrementTracker(string connectionString, Guid businessUnitGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spTenant_IncrementTracker",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override Guid GroupIdToGuid(string connectionString, int id)
        {
            object result = SqlHelper.ExecuteScalar(connectionString,
                "spGroups_IdToGuid",
                new SqlParameter("@Id", id));

            // A NULL id column or a missing row maps to Guid.Empty, so callers test for
            // Guid.Empty rather than catching an exception.
            if (result == null || result == DBNull.Value)
            {
                return Guid.Empty;
            }

            // The unboxing cast requires a uniqueidentifier column; any other non-null type raises
            // InvalidCastException here. For example, id 7 with a matching Guid returns that Guid.
            return (Guid)result;
        }

        public override bool UserHasAccessToDataSource(string connectionString, Guid dataObjectGuid, Guid userGuid, Guid businessUnitGuid)
        {
            // The data object Guid is sent as a lowercase string, while the user and unit Guids go
            // as Guid values. Convert.ToBoolean turns a null scalar into false, reads a nonzero
            // number as true, and throws InvalidCastException on DBNull.
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spDataSource_HasAccess",
                new SqlParameter("@DataObjectGuid", dataObjectGuid.ToString().ToLowerInvariant()),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
                ));
        }

        /// <summary>
        /// Gets the user count.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="businessUnitGuid">The business unit unique identifier.</param>
        /// <returns></returns>
        public override int GetUserCount(string connectionString, Guid businessUnitGuid)
        {
            // Convert.ToInt32 turns a null scalar into 0, so a missing result reads as zero users;
            // DBNull would throw instead.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spUsers_UserCount",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid)));
        }

        /// <summary>
        /// Checks the user access by project.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="projectGuid">The project unique identifier.</param>
        /// <param name="chkAnonymous">if set to <c>true</c> [check anonymous].</param>
        /// <returns></returns>
        public override bool CheckUserAccessByProject(string connectionString, Guid projectGuid, bool chkAnonymous)
        {
            // Access depends only on whether a value comes back. Any non-null object gives true,
            // even DBNull.Value or a false bit, so only a null result means no access. The folder
            // and group checks below follow the same rule.
            object result = SqlHelper.ExecuteScalar(connectionString, "spUsers_UserCheckByProject",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@Anonymous", chkAnonymous));

            return result != null;
        }

        /// <summary>
        /// Checks the user access by folder.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="folderGuid">The folder unique identifier.</param>
        /// <param name="chkAnonymous">if set to <c>true</c> [check anonymous].</param>
        /// <returns></returns>
        public override bool CheckUserAccessByFolder(string connectionString, Guid folderGuid, bool chkAnonymous)
        {
            object result = SqlHelper.ExecuteScalar(connectionString, "spUsers_UserCheckByFolder",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@Anonymous", chkAnonymous));

            return result != null;
        }

        /// <summary>
        /// Checks the user access by group.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="groupGuid">The group unique identifier.</param>
        /// <param name="chkAnonymous">if set to <c>true</c> [check anonymous].</param>
        /// <returns></returns>
        public override bool CheckUserAccessByGroup(string connectionString, Guid groupGuid, bool chkAnonymous)
        {
            // chkAnonymous is passed straight through as @Anonymous, exactly as in the project and
            // folder checks.
            object result = SqlHelper.ExecuteScalar(connectionString, "spUsers_UserCheckByGroup",
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@Anonymous", chkAnonymous));

            return result != null;
        }

        /// <summary>
        /// Checks if user has used password before
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="pwdHash">The PWD hash.</param>
        /// <returns></returns>
        public override bool HasUserUsedPassword(string connectionString, Guid userGuid, string pwdHash)
        {
            // Looks up the history written by InsertPasswordHistory, so both calls must receive
            // the hash computed the same way for a match. A null scalar gives false.
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spUser_HasUsedPassword",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@PwdHash", pwdHash)));
        }

        /// <summary>
        /// Inserts the password into history.               
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="businessUnitGuid">The business unit unique identifier.</param>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="pwdHash">The PWD hash.</param>
        public override void InsertPasswordHistory(string connectionString, Guid businessUnitGuid, Guid userGuid, string pwdHash)
        {
            // Stores the hash under both the business unit and the user, which is what
            // HasUserUsedPassword later checks against.
            SqlHelper.ExecuteNonQuery(connectionString, "spUser_AddToPasswordHistory",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@PwdHash", pwdHash));
        }

        /// <summary>
        /// Invalids the logon attempt.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="username">The username.</param>
        public override void InvalidLogonAttempt(string connectionString, string username)
        {
            // Keyed by username rather than Guid, like ClearInvalidLogonAttempts, SetLockedOutUtc
            // and IsLockedOut; nothing is read back.
            SqlHelper.ExecuteNonQuery(connectionString, "spUser_InvalidLogonAttempt",
                new SqlParameter("@Username", username));
        }

        /// <summary>
        /// Clears the invalid logon attempts.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="username">The username.</param>
        public override void ClearInvalidLogonAttempts(string connectionString, string username)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spUser_ClearInvalidLogonAttempts",
                new SqlParameter("@Username", username));
        }

        /// <summary>
        /// Sets the locked out UTC.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="username">The username.</param>
        /// <param name="lockedOutUtc">The locked out UTC.</param>
        public override void SetLockedOutUtc(string connectionString, string username, DateTime lockedOutUtc)
        {
            // Only DateTime.MinValue can pass this test, since no smaller value exists. It sends
            // NULL, which clears the stored lockout time and also avoids the out-of-range
            // MinValue. Any other value is stored as given. Both branches call the same procedure.
            if (lockedOutUtc <= DateTime.MinValue)
            {
                SqlHelper.ExecuteNonQuery(connectionString, "spUser_SetLockedOutUtc",
                    new SqlParameter("@Username", username),
                    new SqlParameter("@LockedOutUtc", DBNull.Value));
            }
            else
            {
                SqlHelper.ExecuteNonQuery(connectionString, "spUser_SetLockedOutUtc",
                    new SqlParameter("@Username", username),
                    new SqlParameter("@LockedOutUtc", lockedOutUtc));
            }
        }

        /// <summary>
        /// Is the user locked out.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="username">The username.</param>
        /// <returns></returns>
        public override bool IsLockedOut(string connectionString, string username)
        {
            // Reads the state that SetLockedOutUtc and the logon-attempt calls write; a null
            // scalar converts to false and DBNull throws.
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spUser_IsLockedOut",
                new SqlParameter("@Username", username)));
        }

        /// <summary>
        /// Gets an XML reader to the database source at the specified zero-based column index.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <returns>XmlReader.</returns>
        public override XmlReader GetXmlReader(DbDataReader source, int columnIndex)
        {
            // Only the concrete SqlDataReader offers GetSqlXml, so the abstract reader is cast
            // first.
            SqlDataReader reader = source as SqlDataReader;

            // The fallback reads the inner reader by reflection from the InnerDataReader property.
            // If the Glimpse.Ado type can't be resolved, Type.GetType returns null and the
            // following call throws NullReferenceException.
            if (reader == null)
            {
                // Glimpse intercepts the call (to our performance benefit)
                // but we are expecting the source to be passed, so we'll fake it
                reader = (SqlDataReader)Type.GetType("Glimpse.Ado.AlternateType.GlimpseDbDataReader,Glimpse.Ado").GetProperty("InnerDataReader").GetValue(source, null);
            }

            // The reader must already be on a row and the column must hold xml. The caller owns
            // and disposes the returned XmlReader.
            return reader.GetSqlXml(columnIndex).CreateReader();
        }

        /// <summary>
        /// Updates the role.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="roleGuid">The role unique identifier.</param>
        /// <param name="description">The description.</param>
        /// <param name="businessUnitGuid">The business unit unique identifier.</param>
        public override void UpdateRole(string connectionString, Guid roleGuid, string description, Guid businessUnitGuid)
        {
            // Writes the description for the role within the business unit; @ErrorCode goes in as
            // an object 0 for the same constructor reason as in GetVersion.
            SqlHelper.ExecuteNonQuery(
                connectionString,
                "spUsers_updateAdminLevel",
                new SqlParameter("@RoleGuid", roleGuid),
                new SqlParameter("@Description", description),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@ErrorCode", (object)0));
        }

        /// <summary>
        /// Deletes the role.
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="roleGuid">The role unique identifier.</param>
        public override void DeleteRole(string connectionString, Guid roleGuid)
        {
            // Unlike UpdateRole, no business unit Guid is sent, so the role Guid is the only key
            // the procedure receives.
            SqlHelper.ExecuteNonQuery(connectionString, "spUsers_RemoveAdminLevel",
                new SqlParameter("@RoleGuid", roleGuid),
                new SqlParameter("@ErrorCode", (object)0));

        }

        public override bool HasAccessAddress(string connectionString, Guid userGuid, int addressId)
        {
            // Any nonzero result means access. A null scalar converts to 0 and so means no access,
            // while DBNull would throw.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spAddBk_UserAddressListHasAccess",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@AddressId", addressId))) != 0;
        }

        public override void StoreWizard(string connectionString, Guid jobGuid, byte[] wizardBytes)
        {
            // The byte array's SQL type is inferred as VarBinary. A null array would leave @Wizard
            // unsent, since a null Value is not transmitted.
            SqlHelper.ExecuteNonQuery(connectionString, "spStoredWizard_UpdateStoredWizard",
                new SqlParameter("@JobGuid", jobGuid), new SqlParameter("@Wizard", wizardBytes));
        }

        public override DbDataReader GetStoredWizard(string connectionString, Guid jobGuid)
        {
            // Reads back what StoreWizard saved for the same job Guid, using SqlHelper's
            // sequential reader rather than ExecuteReader.
            return SqlHelper.ExecuteSequentialReader(connectionString, "spStoredWizard_StoredWizardList",
                new SqlParameter("@JobGuid", jobGuid));
        }

        public override void RemoveStoredWizard(string connectionString, Guid jobGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spStoredWizard_RemoveStoredWizard",
                new SqlParameter("@JobGuid", jobGuid));
        }

        public override DbDataReader GetAllProjectDefinitions(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProject_GetAllProjectDefinitionsByBusinessUnit",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override DbDataReader GetAllProjectVersions(string connectionString, Guid businessUnitGuid)
        {
            // Both project listings are scoped only by business unit, and the caller reads and
            // disposes the returned rows.
            return SqlHelper.ExecuteReader(connectionString, "spProject_GetAllProjectVersions",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        [Obsolete("Use - GetProjectVersionByDate(string connectionString, System.Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy)")]
        public override string GetProjectVersionByPublishedBy(string connectionString, Guid projectGuid, DateTime publishedBy)
        {
            // publishedBy is sent unchecked, so DateTime.MinValue would be out of range for the
            // inferred datetime type. ToString also needs a non-null result.
            return SqlHelper.ExecuteScalar(connectionString, "spProject_GetProjectVersionByPublishedBy",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@PublishedBy", publishedBy)).ToString();
        }

        public override string GetProjectVersionByPublishedBy(string connectionString, Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy)
        {
            // Adds the project group Guid, uses a separate procedure, and returns the version as
            // text.
            return SqlHelper.ExecuteScalar(connectionString, "spProject_GetProjectVersionByPublishedByAndGroupGuid",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid),
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@PublishedBy", publishedBy)).ToString();
        }

        public override DateTime GetVersionModifiedDate(string connectionString, Guid projectGuid, string version)
        {
            // Convert.ToDateTime gives DateTime.MinValue for a null scalar, so callers can test
            // for MinValue; DBNull throws InvalidCastException.
            return Convert.ToDateTime(SqlHelper.ExecuteScalar(connectionString, "spProject_GetVersionModifiedDate",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@Version", version)));
        }

        public override DbDataReader GetCustomQuestionTypes(string connectionString)
        {
            // The only call in the file that sends no parameters; it returns every registered
            // custom question type row.
            return SqlHelper.ExecuteReader(connectionString, "spCustomQuestion_TypeList");
        }

        public override void RegisterCustomQuestionType(string connectionString, Guid id, string description, byte[] icon16x16Png, byte[] icon48x48Png, string moduleId)
        {
            // A missing icon becomes DBNull, since a null Value would leave the parameter unsent.
            SqlParameter iconParam16 = new SqlParameter("@Icon16", icon16x16Png ?? (object)DBNull.Value);
            SqlParameter iconParam48 = new SqlParameter("@Icon48", icon48x48Png ?? (object)DBNull.Value);
            // The type is fixed to Binary because DBNull gives nothing to infer a type from.
            // Otherwise the parameter would default to NVarChar, which SQL Server won't convert
            // implicitly to a binary column. The fixed type also applies when bytes are present.
            iconParam16.SqlDbType = SqlDbType.Binary;
            iconParam48.SqlDbType = SqlDbType.Binary;

            // The two prepared icon parameters are passed alongside freshly built ones for the id,
            // description and module id.
            SqlHelper.ExecuteNonQuery(connectionString, "spCustomQuestion_RegisterType",
                new SqlParameter("@Id", id),
                new SqlParameter("@Description", description),
                iconParam16,
                iconParam48,
                new SqlParameter("@ModuleId", moduleId));
        }

        public override DbDataReader GetCustomQuestionInputTypes(string connectionString, Guid customQuestionId)
        {
            // Lists the inputs registered by RegisterCustomQuestionInput for one custom question
            // Guid; the output list below mirrors this for RegisterCustomQuestionOutput.
            return SqlHelper.ExecuteReader(connectionString, "spCustomQuestion_InputTypeList",
                new SqlParameter("@CustomQuestionId", customQuestionId));
        }

        public override DbDataReader GetCustomQuestionOutputTypes(string connectionString, Guid customQuestionId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spCustomQuestion_OutputTypeList",
                new SqlParameter("@CustomQuestionId", customQuestionId));
        }

        public override void RegisterCustomQuestionInput(string connectionString, Guid customQuestionTypeId, Guid inputId, string description, int elementLimit, bool required, bool isKeyValue)
        {
            // elementLimit and the two flags are passed as given, with no range check made here.
            SqlHelper.ExecuteNonQuery(connectionString, "spCustomQuestion_RegisterInput",
                new SqlParameter("@CustomQuestionTypeId", customQuestionTypeId),
                new SqlParameter("@InputId", inputId),
                new SqlParameter("@Description", description),
                new SqlParameter("@ElementLimit", elementLimit),
                new SqlParameter("@Required", required),
                new SqlParameter("@IsKeyValue", isKeyValue));
        }

        public override void RegisterCustomQuestionOutput(string connectionString, Guid customQuestionTypeId, Guid outputId, string name, int outputType)
        {
            // outputType is an integer code passed through unchanged.
            SqlHelper.ExecuteNonQuery(connectionString, "spCustomQuestion_RegisterOutput",
                new SqlParameter("@CustomQuestionTypeId", customQuestionTypeId),
                new SqlParameter("@OutputId", outputId),
                new SqlParameter("@Name", name),
                new SqlParameter("@OutputType", outputType));
        }

        public override DbDataReader GetDataServiceProviderName(string connectionString, Guid dataSourceGuid)
        {
            // The only call here that runs inline SQL text instead of a procedure. The Guid is
            // still bound as @DataSourceGuid rather than spliced into the text. The reader has no
            // rows when no Data_Service row carries that Guid.
            return SqlHelper.ExecuteReaderText(connectionString, "SELECT Provider_Name FROM Data_Service WHERE Data_Service_Guid = @DataSourceGuid",
                new SqlParameter("@DataSourceGuid", dataSourceGuid));
        }
        public override DbDataReader GetCachedDataSourceDependencies(string connectionString, Guid projectGuid)
        {
            // Reads the cached dependencies for one project, whereas the synchronise readers below
            // cover a whole business unit.
            return SqlHelper.ExecuteReader(connectionString, "spGetCached_DataSourceDependencies",
              new SqlParameter("@ProjectGuid", projectGuid));
        }

        public override DbDataReader GetDataSourceDependencies(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSynchronise_GetDataSourceDependencies",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override void UpdateDataSourceDependency(string connectionString, Guid templateGuid, string templateVersion, Guid dataObjectGuid)
        {
            // Links a template version to a data object; UpdateContentLibraryDependency below has
            // the same shape with a content object Guid. The template version travels as a string.
            SqlHelper.ExecuteNonQuery(connectionString, "spSynchronise_UpdateDataSourceDependency",
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@TemplateVersion", templateVersion),
                new SqlParameter("@DataObjectGuid", dataObjectGuid));
        }

        public override DbDataReader GetContentLibraryDependencies(string connectionString, Guid businessUnitGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spSynchronise_GetContentLibraryDependencies",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
        }

        public override void UpdateContentLibraryDependency(string connectionString, Guid templateGuid, string templateVersion, Guid contentObjectGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spSynchronise_UpdateContentLibraryDependency",
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@TemplateVersion", templateVersion),
                new SqlParameter("@ContentObjectGuid", contentObjectGuid));
        }

        public override void UpdateCategorySync(string connectionString, Guid businessUnitGuid, int categoryId, string name)
        {
            // Sends the category id and name under the business unit in one procedure call.
            SqlHelper.ExecuteNonQuery(connectionString, "spSync_TemplateGrpCategory",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CategoryID", categoryId),
                new SqlParameter("@Name", name));
        }

        public override void UpdateProjectSync(string connectionString, int templateID, string name, int templateTypeId, Guid templateGuid,
            string version, DateTime? importDate, string helptext, Guid businessUnitGuid, Guid? supplierGuid, string projectDefinition,
            DateTime? modifiedDate, Guid? modifiedBy, string comment, Guid? lockedBy, bool isMajorVersion, int featureFlags,
            byte[] encryptedProjectDefinition)
        {
            // Typed as Binary for the same reason as the icons in RegisterCustomQuestionType, so a
            // DBNull definition still binds.
            SqlParameter projDef = new SqlParameter("@EncryptedProjectDefinition", encryptedProjectDefinition ?? (object)DBNull.Value);
            projDef.SqlDbType = SqlDbType.Binary;

            // Optional values become DBNull in two ways. Nullable structs use HasValue or ??,
            // which give the same result. Strings use IsNullOrEmpty, so an empty help text or
            // definition is stored as NULL. Name and comment go in as given, so a null there
            // leaves that parameter unsent. For example, a null supplierGuid sends @SupplierGuid
            // as NULL, while an importDate with a value sends its DateTime.
            SqlHelper.ExecuteNonQuery(connectionString, "spSync_Project",
                new SqlParameter("@TemplateID", templateID),
                new SqlParameter("@Name", name),
                new SqlParameter("@TemplateTypeID", templateTypeId),
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@TemplateVersion", version),
                new SqlParameter("@ImportDate", importDate.HasValue ? (object)importDate : DBNull.Value),
                new SqlParameter("@HelpText", string.IsNullOrEmpty(helptext) ? DBNull.Value : (object)helptext),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@SupplierGuid", supplierGuid.HasValue ? (object)supplierGuid : DBNull.Value),
                new SqlParameter("@ProjectDefinition", string.IsNullOrEmpty(projectDefinition) ? DBNull.Value : (object)projectDefinition),
                new SqlParameter("@ModifiedDate", modifiedDate ?? (object)DBNull.Value),
                new SqlParameter("@ModifiedBy", modifiedBy ?? (object)DBNull.Value),
                new SqlParameter("@Comment", comment),
                new SqlParameter("@LockedByUserGuid", lockedBy.HasValue ? (object)lockedBy : DBNull.Value),
                new SqlParameter("@IsMajorVersion", isMajorVersion),
                new SqlParameter("@FeatureFlags", featureFlags),
                projDef
                );
        }

        public override void UpdateProjectVersionSync(string connectionString, string templateVersion, Guid templateGuid,
            DateTime? modifiedDate, Guid? modifiedBy, string projectDefinition, string comment, bool isMajorVersion, 
            int featureFlags, byte[] encryptedProjectDefinition)
        {
            // Binary typing here follows the same rule as in UpdateProjectSync.
            SqlParameter projDef = new SqlParameter("@EncryptedProjectDefinition", encryptedProjectDefinition ?? (object)DBNull.Value);
            projDef.SqlDbType = SqlDbType.Binary;

            // Sends only the version-level fields, with no name, business unit, supplier or lock
            // information.
            SqlHelper.ExecuteNonQuery(connectionString, "spSync_ProjectVersion",
                new SqlParameter("@TemplateVersion", templateVersion),
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@ModifiedDate", modifiedDate.HasValue ? (object)modifiedDate.Value : DBNull.Value),
                new SqlParameter("@ModifiedBy", modifiedBy.HasValue ? (object)modifiedBy.Value : DBNull.Value),
                new SqlParameter("@ProjectDefinition", string.IsNullOrEmpty(projectDefinition) ? DBNull.Value : (object)projectDefinition),
                new SqlParameter("@Comment", comment),
                new SqlParameter("@IsMajorVersion", isMajorVersion),
                new SqlParameter("@FeatureFlags", featureFlags),
                projDef
                );
        }

        public override void UpdateTemplateFileVersionSync(string connectionString, Guid templateGuid, Guid fileGuid, byte[] binary, string version, string formatTypeId)
        {
            // The binary is passed without a fixed type, unlike the encrypted definitions above,
            // so a null array leaves @Binary unsent.
            SqlHelper.ExecuteNonQuery(connectionString, "spSync_ProjectTemplateFileVersion",
                        new SqlParameter("@TemplateGuid", templateGuid),
                        new SqlParameter("@FileGuid", fileGuid),
                        new SqlParameter("@Binary", binary),
                        new SqlParameter("@TemplateVersion", version),
                        new SqlParameter("@FormatTypeId", formatTypeId));
        }

        public override void UpdateUnknownUser(string connectionString, Guid userGuid, string username, Guid businessUnitGuid, string firstName, string lastName, string email, int userID)
        {
            // The integer userID is sent together with the Guid, so both identifiers for the user
            // reach the procedure.
            SqlHelper.ExecuteNonQuery(connectionString, "spSync_UserIntoDeletedUser",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@Username", username),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@FirstName", firstName),
                new SqlParameter("@LastName", lastName),
                new SqlParameter("@Email", email),
                new SqlParameter("@UserID", userID));

        }
    }
}
