/*
 * SQL Server side of the data provider. Each method maps its arguments one-to-one onto named
 * SqlParameter objects and passes them to SqlHelper. Most calls run stored procedures;
 * GetBusinessUnitForUser and AuditLogAsync send inline parameterised SQL instead. No state is held
 * between calls: every method takes its connection string, so the caller chooses the database per
 * call. Methods returning DbDataReader hand the open reader back to the caller to read and
 * dispose. Scalar-returning methods turn the single value into a bool, Guid or string here.
 */
using System;
using System.IO;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Cybevex.Dal;
using System.Threading.Tasks;

namespace Cybevex.SqlServerDal
{
  public partial class SqlDataProvider : DataProvider
  {
    /// <summary>
    /// Pushes every project-group setting in one procedure call. The Guid is only sent as an input
    /// value and is not read back here.
    /// </summary>
    public override void SyncProjectGroup(string connectionString, int projectGroupId, ref Guid projectGroupGuid, string helpText, bool allowPreview, string finishText, string postGenerateText, bool updateDocumentFields, bool enforceValidation, bool hideNavigationPane, bool enforceAvailabilityPeriod, DateTime? publishStartDate, DateTime? publishFinishDate, Guid contentGuid, Guid? layoutGuid, string contentVersion, string layoutVersion, Guid folderGuid, bool showFormActivity, bool matchProjectVersion)
    {
      // The nullable dates and layout Guid become DBNull when they have no value. Both version
      // strings also become DBNull when they are empty, so "" and null are stored alike. The
      // (object) casts give each conditional a single result type.
      SqlHelper.ExecuteNonQuery(connectionString, "spSync_ProjectGroup",
        new SqlParameter[] {
                    new SqlParameter("@ProjectGroupId", projectGroupId),
                    new SqlParameter("@ProjectGroupGuid", projectGroupGuid),
                    new SqlParameter("@HelpText", helpText),
                    new SqlParameter("@AllowPreview", allowPreview),
                    new SqlParameter("@WizardFinishText", finishText),
                    new SqlParameter("@PostGenerateText", postGenerateText),
                    new SqlParameter("@UpdateDocumentFields", updateDocumentFields),
                    new SqlParameter("@EnforceValidation", enforceValidation),
                    new SqlParameter("@HideNavigationPane", hideNavigationPane),
                    new SqlParameter("@EnforcePublishPeriod", enforceAvailabilityPeriod),
                    new SqlParameter("@PublishStartDate", publishStartDate == null ? (object)DBNull.Value : publishStartDate),
                    new SqlParameter("@PublishFinishDate", publishFinishDate == null ? (object)DBNull.Value : publishFinishDate),
                    new SqlParameter("@ProjectGuid", contentGuid),
                    new SqlParameter("@LayoutGuid", layoutGuid == null ? (object)DBNull.Value : layoutGuid),
                    new SqlParameter("@ProjectVersion", string.IsNullOrEmpty(contentVersion) ? (object)DBNull.Value : (object)contentVersion),
                    new SqlParameter("@LayoutVersion", string.IsNullOrEmpty(layoutVersion) ? (object)DBNull.Value : (object)layoutVersion),
                    new SqlParameter("@FolderGuid", folderGuid),
                    new SqlParameter("@ShowFormActivity", showFormActivity),
                    new SqlParameter("@MatchProjectVersion", matchProjectVersion)
        }
      );
    }

    /// <summary>
    /// The version string is sent as given. A null here leaves the parameter's Value null, which
    /// SqlClient does not send as a value.
    /// </summary>
    public override DbDataReader GetFragmentDependencies(string connectionString, Guid projectGuid, string version)
    {
      return SqlHelper.ExecuteReader(connectionString, "spProject_GetFragmentDependencies",
        new SqlParameter("@ProjectGuid", projectGuid),
        new SqlParameter("@VersionNumber", version)
      );
    }

    /// <summary>
    /// Returns rows for the projects that reference the given project as a fragment, the reverse of
    /// GetFragmentDependencies.
    /// </summary>
    public override DbDataReader GetProjectsUsingFragment(string connectionString, Guid projectGuid)
    {
      return SqlHelper.ExecuteReader(connectionString, "spProject_GetProjectsUsingFragment",
        new SqlParameter("@ProjectGuid", projectGuid));
    }

    /// <summary>
    /// Stores an asset as an in-memory byte array, an encrypted stream, or both. assetLength is
    /// sent alongside because a stream's length is not carried by the parameter itself.
    /// </summary>
    public override void StoreAsset(string connectionString, byte[] data, Guid businessUnitGuid, string id, Guid runID, Stream encryptedAsset, int assetLength)
    {
      // A size of -1 declares the parameter as varbinary(max), so payloads are not cut to a fixed
      // length.
      var dataParam = new SqlParameter("@Data", SqlDbType.VarBinary, -1);
      dataParam.Value = data != null ? (object)data : DBNull.Value;
      var eParam = new SqlParameter("@EncryptedData", SqlDbType.VarBinary, -1);
      // SqlClient accepts a Stream as the value of a varbinary parameter and reads it while the
      // command executes, so the stream must still be open and positioned at its start when
      // ExecuteNonQuery runs.
      eParam.Value = encryptedAsset != null ? (object)encryptedAsset : DBNull.Value;

      // The creation time is taken from this machine's UTC clock at the moment of the call, not
      // supplied by the caller.
      SqlHelper.ExecuteNonQuery(connectionString, "spAssetStorage_Store",
        dataParam,
        new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
        new SqlParameter("@Id", id),
        new SqlParameter("@DateCreatedUtc", DateTime.UtcNow),
        new SqlParameter("@RunID", runID),
        eParam,
        new SqlParameter("@AssetLength", assetLength)
      );
    }

    public override DbDataReader GetAsset(string connectionString, string id)
    {
      // Uses SqlHelper's sequential reader variant rather than ExecuteReader, like
      // GetTemplateEditSequentialAsync, which also returns binary content.
      return SqlHelper.ExecuteSequentialReader(connectionString, "spAssetStorage_Get",
        new SqlParameter("@Id", id)
      );
    }

    public override DbDataReader AssetsForRunID(string connectionString, Guid businessUnitGuid, Guid runID)
    {
      // Parameters are matched by name, so listing them in a different order from the signature
      // has no effect.
      return SqlHelper.ExecuteReader(connectionString, "spAssets_ForRunID",
        new SqlParameter("@runId", runID),
        new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
      );
    }

    /// <summary>
    /// Moves stored assets from one run id to another in a single call, using the same run id that
    /// StoreAsset records.
    /// </summary>
    public override void AssetNewRunID(string connectionString, Guid oldRunID, Guid newRunID)
    {
      SqlHelper.ExecuteNonQuery(connectionString, "spAssetStorage_NewRunID",
        new SqlParameter("@OldRunID", oldRunID),
        new SqlParameter("@NewRunID", newRunID)
      );
    }

    public override DbDataReader GetAllAssets(string connectionString, Guid businessUnitGuid, bool encryptedOnly)
    {
      // The flag is sent as the integer 1 or 0, not as a bool.
      return SqlHelper.ExecuteReader(connectionString, "spAssetStorage_FullList",
        new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
        new SqlParameter("@EncryptedOnly", encryptedOnly ? 1 : 0)
      );
    }

    public override DbDataReader GetProjectByName(string connectionString, string name, Guid businessUnitGuid, bool publishableOnly)
    {
      // publishableOnly travels as 1 or 0, as in GetAllAssets.
      return SqlHelper.ExecuteReader(connectionString, "spProject_ProjectByname",
        new SqlParameter("@ProjectName", name),
        new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
        new SqlParameter("@PublishableOnly", publishableOnly ? 1 : 0)
      );
    }

    public override DbDataReader GetProjectDSProviderDependency(string connectionString, Guid projectGroupGuid, DateTime publishedBy)
    {
      // The group Guid is sent under the name @TemplateGroupGuid; publishedBy is passed unchanged
      // as a date limit for the procedure.
      return SqlHelper.ExecuteReader(connectionString, "spTemplate_GetDSProviderDependency",
        new SqlParameter("@TemplateGroupGuid", projectGroupGuid),
        new SqlParameter("@PublishedBy", publishedBy)
      );
    }

    /// <summary>
    /// Reads only the first row. The using block disposes the reader on either return path.
    /// </summary>
    public override Guid GetBusinessUnitForUser(string connectionString, Guid userGuid)
    {
      using (var reader = SqlHelper.ExecuteReaderText(connectionString,
        "SELECT Business_Unit_Guid FROM Cybevex_User WHERE User_Guid = @UserGuid",
        new SqlParameter("@UserGuid", userGuid)))
      {
        if (reader.Read())
        {
          // The column is cast straight to Guid, so a NULL business unit in that row would make
          // the cast throw.
          return (Guid)reader[0];
        }
        else
        {
          // Guid.Empty means no user row matched the given Guid.
          return Guid.Empty;
        }
      }
    }

    /// <summary>
    /// True only when the procedure's scalar converts to 0. For example, a count of 0 gives true
    /// and a count of 2 gives false.
    /// </summary>
    public override bool ConfirmUniqueUsername(string connectionString, string userName, int id)
    {
      try
      {
        // Convert.ToInt32 turns a null result into 0, but a DBNull result throws, which the catch
        // below turns into false.
        Int32 result = Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString, "spUsers_ConfirmUniqueUsername",
          new SqlParameter("@UserID", id),
          new SqlParameter("@UserName", userName)));
        return (result == 0);
      }
      catch
      {
        // Any failure, including a lost connection or a non-numeric result, is reported as "not
        // unique" rather than thrown.
        return false;
      }
    }

    public override DbDataReader GetPublishedProjects(string connectionString, Guid userGuid)
    {
      // The (object) cast is needed: a bare literal 0 would bind to the SqlParameter(string,
      // SqlDbType) overload and set a type instead of a value.
      return SqlHelper.ExecuteReader(connectionString, "spFolder_PublishedProjectList",
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@ErrorCode", (object)0));
    }

    public override bool CheckReadOnly(string connectionString, Guid id, Guid userGuid)
    {
      // Convert.ToBoolean yields false for a null scalar, true for any non-zero number or true
      // bit, and throws on DBNull.
      return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spUsers_CheckReadOnly",
         new SqlParameter("@UserGuid", userGuid),
          new SqlParameter("@ID", id)));
    }

    public override void RegisterDeviceToken(string connectionString, Guid userGuid, string token, int deviceType, int deviceEnvironment)
    {
      // deviceType and deviceEnvironment are plain integers whose meaning is set by the stored
      // procedure and its callers.
      SqlHelper.ExecuteNonQuery(connectionString, "spUser_RegisterDeviceToken",
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@DeviceToken", token),
        new SqlParameter("@DeviceType", deviceType),
        new SqlParameter("@DeviceEnvironment", deviceEnvironment));
    }

    public override void RemoveDeviceToken(string connectionString, Guid userGuid, string token)
    {
      // The token to drop is sent as @OldDeviceToken. Only the user and token identify what is
      // removed; device type plays no part.
      SqlHelper.ExecuteNonQuery(connectionString, "spUser_RemoveDeviceToken",
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@OldDeviceToken", token));
    }

    public override DbDataReader GetDeviceTokens(string connectionString, Guid userGuid, int deviceType)
    {
      // Filters the user's registered tokens by the same integer deviceType that
      // RegisterDeviceToken stores.
      return SqlHelper.ExecuteReader(connectionString, "spUser_GetDeviceTokens",
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@DeviceType", deviceType));
    }

    /// <summary>
    /// Links an access code to a user. GetUserFromAccessCode later looks the user up by that same
    /// code.
    /// </summary>
    public override void InsertIntoAccessCode(string connectionString, Guid userGuid, string accessCode)
    {
      SqlHelper.ExecuteNonQuery(connectionString, "spUser_InsertIntoAccessCode",
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@AccessCode", accessCode));
    }

    public override string GenerateAccessCode(string connectionString)
    {
      // The procedure produces the code itself; nothing is sent.
      var result = SqlHelper.ExecuteScalar(connectionString, "spUser_GenerateAccessCode");
      // A DBNull result becomes an empty string. A plain null result passes this check and is
      // returned as null by the cast.
      if (result == DBNull.Value)
      {
        return string.Empty;
      }

      // The cast throws if the procedure returns a non-string value.
      return (string)result;
    }

    public override DbDataReader GetUserFromAccessCode(string connectionString, string accessCode)
    {
      return SqlHelper.ExecuteReader(connectionString, "spUser_GetUserFromAccessCode",
        new SqlParameter("@AccessCode", accessCode));
    }

    public override void UpdateAnalyticsDeviceLog(string connectionString, string ipAddress, string os, int? osVersionMajor, decimal? osVersionMinor, string city, string country, string countryCode, string region, string regionCode, string postalCode, string timeZone, string browser, int? browserVersionMajor, decimal? browserVersionMinor, string device, string model, string platform, decimal? latitude, decimal? longitude, string languages, Guid userGuid, DateTime loginTimeUtc, string locationAccuracy)
    {
      // Same parameter set as AnalyticsDeviceLogAsync, but it calls the update procedure and runs
      // synchronously. Null strings and empty nullable numbers give parameters with a null Value,
      // which SqlClient does not send.
      SqlHelper.ExecuteNonQuery(connectionString, "spAnalytics_DeviceLog_Update",
        new SqlParameter("@ipAddress", ipAddress),
        new SqlParameter("@os", os),
        new SqlParameter("@osVersionMajor", osVersionMajor),
        new SqlParameter("@osVersionMinor", osVersionMinor),
        new SqlParameter("@city", city),
        new SqlParameter("@country", country),
        new SqlParameter("@countryCode", countryCode),
        new SqlParameter("@region", region),
        new SqlParameter("@regionCode", regionCode),
        new SqlParameter("@postalCode", postalCode),
        new SqlParameter("@timeZone", timeZone),
        new SqlParameter("@browser", browser),
        new SqlParameter("@browserVersionMajor", browserVersionMajor),
        new SqlParameter("@browserVersionMinor", browserVersionMinor),
        new SqlParameter("@device", device),
        new SqlParameter("@model", model),
        new SqlParameter("@platform", platform),
        new SqlParameter("@latitude", latitude),
        new SqlParameter("@longitude", longitude),
        new SqlParameter("@languages", languages),
        new SqlParameter("@userGuid", userGuid),
        new SqlParameter("@loginTimeUtc", loginTimeUtc),
        new SqlParameter("@locationAccuracy", locationAccuracy));
    }

    public override DbDataReader GetAnalyticsDeviceLogRecord(string connectionString, Guid userGuid, DateTime loginTimeUtc)
    {
      // The user Guid and login time identify the device-log record written by the two methods
      // around this one.
      return SqlHelper.ExecuteReader(connectionString, "spAnalytics_DeviceLog_Get",
        new SqlParameter("@userGuid", userGuid),
        new SqlParameter("@loginTimeUtc", loginTimeUtc));
    }

    public override Task AnalyticsDeviceLogAsync(string connectionString, DateTime dateCreatedUtc, string ipAddress, string os, int? osVersionMajor, decimal? osVersionMinor, string city, string country, string countryCode, string region, string regionCode, string postalCode, string timeZone, string browser, int? browserVersionMajor, decimal? browserVersionMinor, string device, string model, string platform, decimal? latitude, decimal? longitude, string languages, Guid userGuid, DateTime loginTimeUtc, string locationAccuracy)
    {
      // The task from SqlHelper is returned without awaiting, so a database error surfaces only
      // when the caller awaits it. dateCreatedUtc is received but not sent as a parameter.
      return SqlHelper.ExecuteNonQueryAsync(connectionString,
        "spAnalytics_DeviceLog_Insert",
        new SqlParameter("@ipAddress", ipAddress),
        new SqlParameter("@os", os),
        new SqlParameter("@osVersionMajor", osVersionMajor),
        new SqlParameter("@osVersionMinor", osVersionMinor),
        new SqlParameter("@city", city),
        new SqlParameter("@country", country),
        new SqlParameter("@countryCode", countryCode),
        new SqlParameter("@region", region),
        new SqlParameter("@regionCode", regionCode),
        new SqlParameter("@postalCode", postalCode),
        new SqlParameter("@timeZone", timeZone),
        new SqlParameter("@browser", browser),
        new SqlParameter("@browserVersionMajor", browserVersionMajor),
        new SqlParameter("@browserVersionMinor", browserVersionMinor),
        new SqlParameter("@device", device),
        new SqlParameter("@model", model),
        new SqlParameter("@platform", platform),
        new SqlParameter("@latitude", latitude),
        new SqlParameter("@longitude", longitude),
        new SqlParameter("@languages", languages),
        new SqlParameter("@userGuid", userGuid),
        new SqlParameter("@loginTimeUtc", loginTimeUtc),
        new SqlParameter("@locationAccuracy", locationAccuracy));
    }

    public override Task AuditLogAsync(string connectionString, DateTime dateCreatedUtc, string ipAddress, string logEvent, Guid userGuid, string userName, string extraDetails)
    {
      // Inline INSERT with every value bound as a parameter, so the event text and details are
      // never spliced into the SQL string.
      const string _SQL = @"INSERT INTO AuditLog (DateCreatedUtc, IPAddress, Event, UserGuid, UserName, ExtraDetails)VALUES " +
      "(@dateCreatedUtc, @ipAddress, @event, @userGuid, @userName, @extraDetails)";

      // Any null string argument leaves its parameter unsent. This text statement names all six
      // parameters, so it then fails with a missing-parameter error.
      return SqlHelper.ExecuteNonQueryTextAsync(connectionString, _SQL,
                     new SqlParameter("@dateCreatedUtc", dateCreatedUtc),
                     new SqlParameter("@ipAddress", ipAddress),
                     new SqlParameter("@event", logEvent),
                     new SqlParameter("@userGuid", userGuid),
                     new SqlParameter("@userName", userName),
                     new SqlParameter("@extraDetails", extraDetails));
    }

    public override DbDataReader GetResponseMetadataFields(string connectionString, Guid businessUnitGuid)
    {
      // Lists the metadata fields defined for one business unit; GetResponseMetadataField reads a
      // single field by its own Guid.
      return SqlHelper.ExecuteReader(connectionString, "spResponseMetadata_GetFields",
                                          new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
    }

    public override DbDataReader GetResponseMetadataField(string connectionString, Guid fieldGuid)
    {
      return SqlHelper.ExecuteReader(connectionString, "spResponseMetadata_GetField",
                                          new SqlParameter("@FieldGuid", fieldGuid));
    }

    public override void DeleteResponseMetadataField(string connectionString, Guid fieldGuid, Guid businessUnitGuid)
    {
      // Both Guids are sent, so the procedure can tie the field to the business unit it belongs
      // to.
      SqlHelper.ExecuteNonQuery(connectionString, "spResponseMetadata_RemoveField",
        new SqlParameter("@FieldGuid", fieldGuid),
        new SqlParameter("@BusinessUnitGuid", businessUnitGuid));
    }

    public override void UpdateResponseMetadataField(string connectionString, Guid businessUnitGuid, Guid fieldGuid, string name)
    {
      // Renames a field; only the name can change here.
      SqlHelper.ExecuteNonQuery(connectionString, "spResponseMetadata_UpdateField",
       new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
       new SqlParameter("@FieldGuid", fieldGuid),
       new SqlParameter("@Name", name));
    }

    public override void UpdateResponseMetadataFieldValue(string connectionString, Guid fieldGuid, Guid runId, string value)
    {
      // Null is turned into DBNull explicitly, so passing null stores NULL instead of leaving the
      // parameter unsent.
      SqlHelper.ExecuteNonQuery(connectionString, "spResponseMetadata_UpdateValue",
        new SqlParameter("@FieldGuid", fieldGuid),
        new SqlParameter("@RunId", runId),
        new SqlParameter("@Value", value == null ? (object)DBNull.Value : value));
    }

    public override void FinishResponseMetadata(string connectionString, Guid runId)
    {
      // Called with the same run id as the value updates above it.
      SqlHelper.ExecuteNonQuery(connectionString, "spResponseMetadata_Finish",
        new SqlParameter("@RunId", runId));
    }

    public override void DeleteSchemaField(string connectionString, Guid dataObjectGuid, string name)
    {
      // Delete and update send the same two parameters to different procedures, keyed by field
      // name within one data object.
      SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_RemoveSchemaField",
        new SqlParameter("@FieldName", name),
        new SqlParameter("@DataObjectGuid", dataObjectGuid));
    }

    public override void UpdateSchemaField(string connectionString, Guid dataObjectGuid, string name)
    {
      // Only the field name and owning data object are passed; no other schema detail travels with
      // the update.
      SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateSchemaField",
        new SqlParameter("@FieldName", name),
        new SqlParameter("@DataObjectGuid", dataObjectGuid));
    }

    public override DbDataReader GetSchemaFields(string connectionString, Guid dataObject)
    {
      // The dataObject Guid is the same key the two schema-field writers above use.
      return SqlHelper.ExecuteReader(connectionString, "spDataSource_SchemaFieldList",
        new SqlParameter("@DataObjectGuid", dataObject));
    }

    public override DbDataReader GetTemplateEdit(string connectionString, Guid id)
    {
      // Every template-edit method shares one key: the Guid that PrepareTemplateForEdit receives
      // as templateEditGuid and the others receive as id.
      return SqlHelper.ExecuteReader(connectionString, "spTemplateEdit_Get",
        new SqlParameter("@Id", id));
    }

    public override void DeleteTemplateEdit(string connectionString, Guid id)
    {
      // Removes the edit record identified by that shared id.
      SqlHelper.ExecuteNonQuery(connectionString, "spTemplateEdit_Delete", new SqlParameter("@Id", id));
    }

    public override void UpdateTemplateEdit(string connectionString, Guid id, Guid userGuid, DateTime dateModified, DateTime dateCreated, int templateFormatType)
    {
      // Writes the edit's metadata only. The binary content is written separately by
      // UpdateTemplateEditBinary.
      SqlHelper.ExecuteNonQuery(connectionString, "spTemplateEdit_Edit",
        new SqlParameter("@Id", id),
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@DateModified", dateModified),
        new SqlParameter("@DateCreated", dateCreated),
        new SqlParameter("@TemplateFormatType", templateFormatType));
    }

    public override void UpdateTemplateEditBinary(string connectionString, Guid id, byte[] bytes)
    {
      // The byte array's type and size are inferred by SqlClient from the value. A null array
      // leaves the parameter unsent.
      SqlHelper.ExecuteNonQuery(connectionString, "spTemplateEdit_EditBinary",
        new SqlParameter("@Id", id),
        new SqlParameter("@TemplateContent", bytes));
    }

    public override Task<DbDataReader> GetTemplateEditSequentialAsync(string connectionString, Guid id)
    {
      // Async counterpart for reading the stored binary, returning the reader task directly for
      // the caller to await and dispose.
      return SqlHelper.ExecuteSequentialReaderAsync(connectionString, "spTemplateEdit_Binary",
        new SqlParameter("@Id", id));
    }

    public override void PrepareTemplateForEdit(string connectionString, Guid projectGuid, Guid fileGuid, Guid templateEditGuid, Guid userGuid, DateTime dateCreated, int formatType)
    {
      // Creates the edit under templateEditGuid for one file of a project. The other template-edit
      // methods then address it by that Guid.
      SqlHelper.ExecuteNonQuery(connectionString, "spTemplateEdit_Prepare",
        new SqlParameter("@ProjectGuid", projectGuid),
        new SqlParameter("@FileGuid", fileGuid),
        new SqlParameter("@TemplateEditGuid", templateEditGuid),
        new SqlParameter("@UserGuid", userGuid),
        new SqlParameter("@DateCreated", dateCreated),
        new SqlParameter("@FormatType", formatType));
    }

    public override DbDataReader GetTemplateEditModifiedDates(string connectionString, Guid templateEditGuid)
    {
      // The Guid is sent as @Id, the same name the other template-edit procedures use.
      return SqlHelper.ExecuteReader(connectionString, "spTemplateEdit_ModifiedDates", new SqlParameter("@Id", templateEditGuid));
    }

    public override DbDataReader GetPendingWorkflowById(string connectionString, Guid pendingWorkflowTransitionId)
    {
      // Looks up one pending transition by its own id, while removal below is keyed by the
      // action-list state id.
      return SqlHelper.ExecuteReader(connectionString, "spWorkflow_Pending", new SqlParameter("@PendingWorkflowTransitionId", pendingWorkflowTransitionId));
    }

    public override void DeletePendingWorkflow(string connectionString, Guid actionListStateId)
    {
      // Removal is keyed by action-list state, the same value UpdatePendingWorkflow sends as
      // @ActionListStateId.
      SqlHelper.ExecuteNonQuery(connectionString, "spWorkflow_RemovePending", new SqlParameter("@ActionListStateId", actionListStateId));
    }

    /// <summary>
    /// userGuid is the group member the link was e-mailed to, Guid.Empty (stored as NULL) for none.
    /// </summary>
    public override void UpdatePendingWorkflow(string connectionString, Guid pendingWorkflowTransitionId, Guid taskListStateId, Guid businessUnitGuid, Guid stateId, bool allowCommenting, Guid userGuid)
    {
      // taskListStateId is sent under the name @ActionListStateId, which DeletePendingWorkflow
      // later uses as its key.
      SqlHelper.ExecuteNonQuery(connectionString, "spWorkflow_UpdatePending",
        new SqlParameter("@PendingWorkflowTransitionId", pendingWorkflowTransitionId),
        new SqlParameter("@ActionListStateId", taskListStateId),
        new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
        new SqlParameter("@StateId", stateId),
        new SqlParameter("@AllowCommenting", allowCommenting),
        new SqlParameter("@UserGuid", DBUtils.FromGuid(userGuid)));
    }

    public override void UpdatePendingWorkflowAnswersToUpdate(string connectionString, Guid pendingWorkflowTransitionId, string answerReference, string answerValue)
    {
      // Each call sends one reference/value pair for the given pending transition; several answers
      // need several calls.
      SqlHelper.ExecuteNonQuery(connectionString, "spWorkflow_UpdatePendingAnswers",
        new SqlParameter("@PendingWorkflowTransitionId", pendingWorkflowTransitionId),
        new SqlParameter("@AnswerReference", answerReference),
        new SqlParameter("@AnswerValue", answerValue));
    }
  }
}
