/*
 * Implements the SQL Server side of DataProvider by turning each overridden call into a single
 * stored procedure call through SqlHelper. Reads return a DbDataReader from ExecuteReader, writes
 * and deletes go through ExecuteNonQuery, and the schema lookup reads one value with
 * ExecuteScalar. The methods share no state: every call receives its connection string from the
 * caller and builds fresh SqlParameters. Several procedures serve both single-item and list
 * lookups, depending on which key parameters are filled and which are sent as DBNull. Null
 * strings, null byte arrays and empty GUIDs are mapped to DBNull in some methods and passed
 * through unchanged in others.
 */
using Cybevex.Dal;
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Xml;

namespace Cybevex.SqlServerDal
{
    public partial class SqlDataProvider : DataProvider
    {
        /// <summary>
        /// Reads one data service from the same list procedure that GetDataServices uses; only the
        /// id is bound here and no business unit parameter is sent. The reader is returned open and
        /// the caller owns it.
        /// </summary>
        public override DbDataReader GetDataService(string connectionString, Guid id)
        {
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DataSourceList",
                new SqlParameter("@DataServiceGuid", id));
        }

        /// <summary>
        /// Calls the same procedure as GetDataService but sends the id as DBNull and supplies the
        /// business unit GUID instead, so the call is keyed on the business unit rather than on one
        /// service.
        /// </summary>
        public override DbDataReader GetDataServices(string connectionString, Guid businessUnit)
        {
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DataSourceList",
                new SqlParameter("@DataServiceGuid", System.DBNull.Value),
                new SqlParameter("@BusinessUnitGuid", businessUnit));
        }

        public override void UpdateDataService(string connectionString, Guid dataServiceGuid, string name, 
            string dataConnectionString, bool allowConnectionExport, int credentialMethod, Guid businessUnitGuid, 
            string providerName, string username, string password, DateTime updatedUtc, bool exportDefaultData)
        {
            // Strings here are passed without a null check, unlike the methods further down that
            // map null to DBNull, so callers decide what a missing name or username looks like.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateDataService",
                new SqlParameter("@DataServiceGuid", dataServiceGuid),
                new SqlParameter("@Name", name), 
                new SqlParameter("@ConnectionString", dataConnectionString),
                new SqlParameter("@CredentialMethod", credentialMethod),
                new SqlParameter("@AllowConnectionExport", allowConnectionExport),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@ProviderName", providerName),
                new SqlParameter("@username", username),
                new SqlParameter("@PasswordHash", password),
                new SqlParameter("@UpdatedUTC", updatedUtc),
                new SqlParameter("@ExportDefaultData", exportDefaultData));
        }

        public override void DeleteDataService(string connectionString, Guid dataServiceGuid)
        {
            // Removal is keyed only on the data service GUID; no business unit is sent.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_RemoveDataSource",
                new SqlParameter("@DataServiceGuid", dataServiceGuid));
        }

        public override string GetDataServiceSchema(string connectionString, Guid dataSourceGuid)
        {
            // ExecuteScalar yields one value and ToString turns it into the returned schema text.
            // For example, a string column value comes back unchanged, while a value of another
            // type comes back in its ToString form.
            return SqlHelper.ExecuteScalar(connectionString, "spDataSource_GetSchema",
                new SqlParameter("@DataServiceGuid", dataSourceGuid)).ToString();
        }

        public override void UpdateDataServiceSchema(string connectionString, Guid dataSourceGuid, string schema)
        {
            // Stores the schema text against the data service GUID; GetDataServiceSchema reads it
            // back and DeleteDataServiceSchema removes it.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateSchema",
                new SqlParameter("@DataServiceGuid", dataSourceGuid),
                new SqlParameter("@Schema", schema));
        }

        public override void DeleteDataServiceSchema(string connectionString, Guid dataSourceGuid)
        {
            // Deletes only the schema; the data service row itself is removed by
            // DeleteDataService.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_DeleteSchema",
                new SqlParameter("@DataServiceGuid", dataSourceGuid));
        }

        public override DbDataReader GetDataServiceDefaultData(string connectionString, Guid dataSourceGuid)
        {
            // Returns the stored default data as an open reader for the caller to consume and
            // close.
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_GetDefaultData",
                new SqlParameter("@DataServiceGuid", dataSourceGuid));
        }

        public override void UpdateDataServiceDefaultData(string connectionString, Guid dataSourceGuid, string defaultData, byte[] encryptedDefaultData)
        {
            // Both the plain and the encrypted default data go in one call. Null or empty
            // defaultData becomes DBNull, so "" is stored as no value, and a null byte array also
            // becomes DBNull. The (object) casts let each conditional expression have one common
            // type, and the encrypted parameter is typed explicitly as Binary because a DBNull
            // value carries no type of its own.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateDefaultData",
                new SqlParameter("@DataServiceGuid", dataSourceGuid),
                new SqlParameter("@DefaultData", string.IsNullOrEmpty(defaultData) ? System.DBNull.Value : (object)defaultData),
                new SqlParameter("@EncryptedDefaultData", encryptedDefaultData == null ? System.DBNull.Value : (object)encryptedDefaultData) { SqlDbType = SqlDbType.Binary });
        }

        public override void DeleteDataServiceDefaultData(string connectionString, Guid dataSourceGuid)
        {
            // Removes only the default data for the data service, leaving its schema and row
            // alone.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_DeleteDefaultData",
                new SqlParameter("@DataServiceGuid", dataSourceGuid));
        }

        public override DbDataReader GetDataObject(string connectionString, Guid id)
        {
            // Shares its procedure with GetDataObjects; this method binds the object GUID, while
            // GetDataObjects binds the owning data service GUID, so the bound key picks one object
            // or a service's objects.
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DataObjectList",
                new SqlParameter("@DataObjectGuid", id));
        }

        public override DbDataReader GetDataObjects(string connectionString, Guid dataServiceGuid)
        {
            // Lists the data objects under one data service by binding @DataServiceGuid only.
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DataObjectList",
                new SqlParameter("@DataServiceGuid", dataServiceGuid));
        }

        public override void DeleteDataObject(string connectionString, Guid dataObjectGuid)
        {
            // Deletes one data object by its GUID; key fields under it are removed separately
            // through DeleteKeyField.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_RemoveDataObject",
                new SqlParameter("@DataObjectGuid", dataObjectGuid));
        }

        /// <summary>
        /// Writes every setting of a data object, including its cache settings, in one call. The
        /// cache durations are longs passed unchanged, so their unit is whatever the procedure
        /// expects.
        /// </summary>
        public override void UpdateDataObject(string connectionString, Guid dataObjectGuid, Guid dataServiceGuid, 
            string name, string displayName, bool mergeSource, Guid objectType, 
            bool allowCache, long cacheDuration, long cacheWarning, string cacheWarningMessage, 
            long cacheExpiry, bool useAnswerFileData)
        {
            // A null cacheWarningMessage is sent as an empty string, so the procedure never
            // receives a null for this parameter; the other strings go through as given.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateDataObject",
                new SqlParameter("@DataObjectGuid", dataObjectGuid),
                new SqlParameter("@DataServiceGuid", dataServiceGuid),
                new SqlParameter("@Name", name), 
                new SqlParameter("@DisplayName", displayName), 
                new SqlParameter("@MergeSource", mergeSource),
                new SqlParameter("@ObjectType", objectType),
                new SqlParameter("@AllowCache", allowCache),
                new SqlParameter("@CacheDuration", cacheDuration),
                new SqlParameter("@CacheWarning", cacheWarning),
                new SqlParameter("@CacheWarningMessage", cacheWarningMessage ?? ""),
                new SqlParameter("@CacheExpiry", cacheExpiry),
                new SqlParameter("@UseAnswerFileData", useAnswerFileData));
        }

        public override void DeleteKeyField(
            string connectionString, Guid dataObjectGuid, string name)
        {
            // A key field is identified by its name together with its data object GUID; the name
            // alone does not select it.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_RemoveDataKey",
                new SqlParameter("@FieldName", name),
                new SqlParameter("@DataObjectGuid", dataObjectGuid));
        }

        public override DbDataReader GetKeyField(string connectionString, Guid dataObjectGuid, string name)
        {
            // Binds both the object GUID and the field name to the list procedure that
            // GetKeyFields calls with the GUID only.
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DataKeyList",
                new SqlParameter("@DataObjectGuid", dataObjectGuid),
                new SqlParameter("@Name", name));
        }

        public override DbDataReader GetKeyFields(string connectionString, Guid dataObject)
        {
            // Lists all key fields of one data object by binding the object GUID alone.
            return SqlHelper.ExecuteReader(connectionString, "spDataSource_DataKeyList",
                new SqlParameter("@DataObjectGuid", dataObject));
        }

        public override void UpdateKeyField(string connectionString, Guid dataObjectGuid, string name, 
            bool display, string displayName, bool requiredInFilter, string hierarchyParentName)
        {
            // The name and object GUID select the key field, and a null hierarchyParentName is
            // sent as DBNull. The (object) cast is needed because ?? cannot combine a string with
            // DBNull without a common type.
            SqlHelper.ExecuteNonQuery(connectionString, "spDataSource_UpdateDataKey",
                new SqlParameter("@FieldName", name),
                new SqlParameter("@Required", display),
                new SqlParameter("@DisplayName", displayName),
                new SqlParameter("@DataObjectGuid", dataObjectGuid),
                new SqlParameter("@RequiredInFilter", requiredInFilter),
                new SqlParameter("@HierarchyParentName", (object)hierarchyParentName ?? System.DBNull.Value));
        }

        public override DbDataReader GetRoutingTypes(string connectionString, int providerType)
        {
            // Lists routing types for one provider type, with @ErrorCode bound alongside the
            // provider type.
            return SqlHelper.ExecuteReader(connectionString, "spTemplate_RoutingTypeList",
                new SqlParameter("@ProviderType", providerType),
                new SqlParameter("@ErrorCode", 0));
        }

        public override DbDataReader GetRoutingType(string connectionString, Guid routingTypeId)
        {
            // Reads one routing type by its GUID, also binding @ErrorCode.
            return SqlHelper.ExecuteReader(connectionString, "spRouting_GetRoutingType",
                new SqlParameter("@RoutingTypeId", routingTypeId),
                new SqlParameter("@ErrorCode", 0));
        }

        public override DbDataReader GetRoutingElementTypes(string connectionString, Guid routingTypeId)
        {
            // Lists the element types that belong to one routing type; GetRoutingElementType below
            // reads a single one by its own id.
            return SqlHelper.ExecuteReader(connectionString, "spTemplate_RoutingElementTypeList",
                new SqlParameter("@RoutingTypeId", routingTypeId));
        }

        public override DbDataReader GetRoutingElementType(string connectionString, Guid routingElementTypeId)
        {
            // Reads one routing element type by its GUID.
            return SqlHelper.ExecuteReader(connectionString, "spTemplate_RoutingElementType",
                new SqlParameter("@RoutingElementTypeId", routingElementTypeId));
        }

        public override DbDataReader GetConnectorSettingsTypes(string connectionString)
        {
            // Takes no parameters and lists every connector settings type the procedure returns.
            return SqlHelper.ExecuteReader(connectionString, "spConnectorSettings_TypeList");
        }

        public override void RegisterConnectorSettingsType(string connectionString, Guid connectorSettingsTypeId, string description, string moduleId)
        {
            // Registers a connector settings type under the caller's GUID. A null moduleId is sent
            // as DBNull, using the same (object) cast pattern as UpdateKeyField, while a null
            // description goes through unchanged.
            SqlHelper.ExecuteNonQuery(connectionString, "spConnectorSettings_RegisterSettingsType",
                new SqlParameter("@Id", connectorSettingsTypeId),
                new SqlParameter("@Description", description),
                new SqlParameter("@ModuleId", (object)moduleId ?? System.DBNull.Value));
        }

        public override DbDataReader GetConnectorSettingsElementTypes(string connectionString, Guid businessUnitGuid, Guid connectorSettingsTypeId)
        {
            // Guid.Empty for the business unit is sent as DBNull, so an empty GUID reaches the
            // procedure as no value rather than as an all-zero GUID. The settings type id is
            // always bound as given.
            return SqlHelper.ExecuteReader(connectionString, "spConnectorSettings_ElementTypeList",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid == Guid.Empty ? System.DBNull.Value : (object)businessUnitGuid),
                new SqlParameter("@ConnectorSettingsTypeId", connectorSettingsTypeId));
        }

        public override DbDataReader GetConnectorSettingsElementTypesByElement(string connectionString, Guid businessUnitGuid, Guid attributeId)
        {
            // Unlike GetConnectorSettingsElementTypes, this method binds the business unit GUID as
            // given, including Guid.Empty, and filters by attribute id.
            return SqlHelper.ExecuteReader(connectionString, "spConnectorSettings_ElementTypeListByAttribute",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@AttributeId", attributeId));
        }

        public override void UpdateConnectorSettingsElementTypeValue(string connectionString, Guid businessUnitGuid,
            Guid routingTypeId, string elementValue, byte[] encryptedElementValue)
        {
            // Stores a plain value, an encrypted value, or both for one element type and business
            // unit. An empty business unit GUID and null values each become DBNull, and the
            // encrypted parameter is typed as Binary so that a DBNull value is still sent as
            // binary. The routingTypeId argument is bound to @ConnectorSettingsElementTypeId.
            SqlHelper.ExecuteNonQuery(connectionString, "spConnectorSettings_UpdateElementTypeValue",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid == Guid.Empty ? System.DBNull.Value : (object)businessUnitGuid),
                new SqlParameter("@ConnectorSettingsElementTypeId", routingTypeId),
                new SqlParameter("@ElementValue", (object)elementValue ?? System.DBNull.Value),
                new SqlParameter("@EncryptedElementValue", encryptedElementValue == null ? System.DBNull.Value : (object)encryptedElementValue) { SqlDbType = SqlDbType.Binary });
        }

        public override void RegisterConnectorSettingsElementType(string connectionString, Guid connectorSettingsElementTypeId,
            Guid connectorSettingsTypeId, string description, bool obfuscate, int sortOrder, string elementValue, bool encrypt)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spConnectorSettings_RegisterElementType",
                new SqlParameter("@ConnectorSettingsElementTypeId", connectorSettingsElementTypeId),
                new SqlParameter("@ConnectorSettingsTypeId", connectorSettingsTypeId),
                new SqlParameter("@Description", description),
                new SqlParameter("@Obfuscate", obfuscate),
                new SqlParameter("@SortOrder", sortOrder),
                new SqlParameter("@ElementValue", (object)elementValue ?? System.DBNull.Value),
                new SqlParameter("@Encrypt", encrypt));
        }

        public override DbDataReader GetActionOutputs(string connectionString, Guid actionTypeId)
        {
            // Lists the outputs of one action type, keyed by its GUID.
            return SqlHelper.ExecuteReader(connectionString, "spRouting_ActionOutputList",
                new SqlParameter("@ActionTypeId", actionTypeId));
        }

        public override DbDataReader GetContentItem(string connectionString, Guid contentItemGuid, Guid userID, bool getMinimalFields)
        {
            // Fetches one content item through the general content list procedure. The other
            // filters are fixed: business unit and folder are DBNull, the text filters are empty,
            // contentTypeId is -1 and Approved is 2. @NoFolder gets (object)0 because a bare
            // literal 0 converts to the SqlDbType enum and would pick the type-only constructor
            // overload instead of the value overload.
            return SqlHelper.ExecuteReader(connectionString, "spContent_ContentItemList",
                new SqlParameter("@ItemGuid", contentItemGuid),
                new SqlParameter("@BusinessUnitGuid", System.DBNull.Value),
                new SqlParameter("@ExactMatch", false),
                new SqlParameter("@contentTypeId", -1),
                new SqlParameter("@name", ""),
                new SqlParameter("@description", ""),
                new SqlParameter("@category", ""),
                new SqlParameter("@Approved", 2),
                new SqlParameter("@ErrorCode", 0),
                new SqlParameter("@FolderGuid", System.DBNull.Value),
                new SqlParameter("@UserId", DBUtils.FromGuid(userID)),
                new SqlParameter("@NoFolder", (object)0),
                new SqlParameter("@MinimalGet", getMinimalFields));
        }

        /// <summary>
        /// Searches content items and picks one of two procedures according to whether full-text
        /// search text is supplied.
        /// </summary>
        public override DbDataReader GetContentItems(string connectionString, Guid businessUnitGuid, 
            bool exactMatch, int contentTypeId, string name, string description, int categoryId,
            string fullText, int approved, Guid folderGuid, Guid userId, bool noFolder)
        {
            // Null or empty fullText selects the plain list procedure, so "" searches the same way
            // as no full-text argument at all.
            if(string.IsNullOrEmpty(fullText))
            {
                // In this branch categoryId is bound to @category, and @MinimalGet is set to
                // (object)0 so the value overload of the constructor is used. Folder and user
                // GUIDs pass through DBUtils.FromGuid, as in GetContentItem.
                return SqlHelper.ExecuteReader(connectionString, "spContent_ContentItemList",
                    new SqlParameter("@ItemGuid", System.DBNull.Value),
                    new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                    new SqlParameter("@ExactMatch", exactMatch),
                    new SqlParameter("@contentTypeId", contentTypeId),
                    new SqlParameter("@name", name),
                    new SqlParameter("@description", description),
                    new SqlParameter("@category", categoryId),
                    new SqlParameter("@Approved", approved),
                    new SqlParameter("@ErrorCode", 0),
                    new SqlParameter("@FolderGuid", DBUtils.FromGuid(folderGuid)),
                    new SqlParameter("@UserId", DBUtils.FromGuid(userId)),
                    new SqlParameter("@NoFolder", noFolder),
                    new SqlParameter("@MinimalGet", (object)0));
            }
            else
            {
                // The full-text procedure takes the same filters plus @FullText but no @MinimalGet
                // parameter, so both branches must be kept in step when a filter is added.
                return SqlHelper.ExecuteReader(connectionString, "spContent_ContentItemListFullText",
                    new SqlParameter("@ItemGuid", System.DBNull.Value),
                    new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                    new SqlParameter("@ExactMatch", exactMatch),
                    new SqlParameter("@contentTypeId", contentTypeId),
                    new SqlParameter("@name", name),
                    new SqlParameter("@description", description),
                    new SqlParameter("@category", categoryId),
                    new SqlParameter("@FullText", fullText),
                    new SqlParameter("@Approved", approved),
                    new SqlParameter("@ErrorCode", 0),
                    new SqlParameter("@FolderGuid", DBUtils.FromGuid(folderGuid)),
                    new SqlParameter("@UserId", DBUtils.FromGuid(userId)),
                    new SqlParameter("@NoFolder", noFolder));
            }
        }

        public override DbDataReader GetContentItemsBySearch(string connectionString, Guid businessUnitGuid, string searchString, 
            string fullTextSearchString, int contentTypeId, Guid contentFolderRestrictionGuid)
        {
            // Same split as GetContentItems: an empty or null fullTextSearchString selects the
            // plain search procedure. Here the folder restriction GUID is bound raw, without
            // DBUtils.FromGuid.
            if (string.IsNullOrEmpty(fullTextSearchString))
            {
                return SqlHelper.ExecuteReader(connectionString, "spContent_ContentItemListBySearch",
                    new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                    new SqlParameter("@SearchString", searchString),
                    new SqlParameter("@ContentTypeId", contentTypeId),
                    new SqlParameter("@FolderGuid", contentFolderRestrictionGuid));
            }
            else
            {
                // The full-text variant adds @FullTextSearchString and keeps the plain
                // searchString and the other filters.
                return SqlHelper.ExecuteReader(connectionString, "spContent_ContentItemListBySearchFullText",
                    new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                    new SqlParameter("@SearchString", searchString),
                    new SqlParameter("@FullTextSearchString", fullTextSearchString),
                    new SqlParameter("@ContentTypeId", contentTypeId),
                    new SqlParameter("@FolderGuid", contentFolderRestrictionGuid));
            }
        }

        public override DbDataReader GetContentItemVersionDetails(string connectionString, Guid contentItemGuid)
        {
            // Reads version details for one content item, keyed by its GUID under the parameter
            // name @UniqueId.
            return SqlHelper.ExecuteReader(connectionString, "spContent_GetVersionDetails",
                new SqlParameter("@UniqueId", contentItemGuid));
        }

        public override DbDataReader GetLatestContentItemVersionDetails(string connectionString, Guid contentItemGuid)
        {
            // Same key as GetContentItemVersionDetails but calls the procedure for the latest
            // version only.
            return SqlHelper.ExecuteReader(connectionString, "spContent_GetLatestVersionDetails",
                new SqlParameter("@UniqueId", contentItemGuid));
        }

        #region Question Types

        public override DbDataReader GetQuestionTypes(string connectionString)
        {
            // Lists the question types, binding only @ErrorCode.
            return SqlHelper.ExecuteReader(connectionString, "spTemplateGrp_QuestionTypeList",
                new SqlParameter("@ErrorCode", 0));
        }

        #endregion

        #region Content Items

        public override void DeleteContentItem(string connectionString, Guid contentItemGuid)
        {
            // Removes one content item by its GUID.
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_RemoveContentItem",
                new SqlParameter("@ContentItemGuid", contentItemGuid));
        }

        public override void UpdateContentItem(string connectionString, Guid contentItemGuid, string description, 
            string name, int contentTypeId, Guid businessUnitGuid, Guid contentDataGuid, int sizeScale,
            int category, string providerName, string referenceId, bool isIndexed, Guid folderGuid)
        {
            // Writes all content item fields. The content data and folder GUIDs go through
            // DBUtils.FromGuid, while the item and business unit GUIDs are bound raw.
            SqlHelper.ExecuteNonQuery(connectionString, "spContent_UpdateContentItem",
                new SqlParameter("@ContentItemGuid", contentItemGuid),
                new SqlParameter("@Description", description),
                new SqlParameter("@Name", name),
                new SqlParameter("@ContentTypeId", contentTypeId),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@ContentDataGuid", DBUtils.FromGuid(contentDataGuid)),
                new SqlParameter("@SizeScale", sizeScale),
                new SqlParameter("@Category", category),
                new SqlParameter("@ProviderName", providerName),
                new SqlParameter("@ReferenceId", referenceId),
                new SqlParameter("@IsIndexed", isIndexed),
                new SqlParameter("@FolderGuid", DBUtils.FromGuid(folderGuid)));
        }

        public override DbDataReader GetDependentContentItems(string connectionString, Guid projectGuid, string version)
        {
            // Lists the content items a project depends on at the given version string.
            return SqlHelper.ExecuteReader(connectionString,
                "spProject_DependentContentItems",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@Version", version));
        }
        #endregion

        #region CustomFields

        /// <summary>
        /// Retrieves CustomFields for a given business unit
        /// </summary>
        /// <param name="connectionString">Database connection to use</param>
        /// <param name="businessUnitGuid">BusinessUnit to filter by</param>
        public override DbDataReader GetCustomFields(string connectionString, int location, Guid businessUnitGuid)
        {
            // CustomFieldId is sent as DBNull so the procedure is not keyed on one field;
            // GetCustomField calls the same procedure with a specific id.
            return SqlHelper.ExecuteReader(connectionString, "spCustomField_CustomFieldList",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CustomFieldId", DBNull.Value),
                new SqlParameter("@Location", location));
        }

        #endregion

        #region User Group

        public override DbDataReader GetWindowsGroups(string connectionString)
        {
            // All three group lookups share this procedure. Here both GUID filters are DBNull and
            // @WindowsGroups is true.
            return SqlHelper.ExecuteReader(connectionString, "spUsers_GroupList",
                new SqlParameter("@UserGroupGuid", DBNull.Value),
                new SqlParameter("@BusinessUnitGUID", DBNull.Value),
                new SqlParameter("@WindowsGroups", true));
        }

        public override DbDataReader GetGroup(string connectionString, Guid groupGuid)
        {
            // Reads one group by GUID with the Windows-groups flag false and no business unit
            // filter.
            return SqlHelper.ExecuteReader(connectionString, "spUsers_GroupList",
                new SqlParameter("@UserGroupGuid", groupGuid),
                new SqlParameter("@BusinessUnitGUID", DBNull.Value),
                new SqlParameter("@WindowsGroups", false));
        }

        public override DbDataReader GetRolesByGroup(string connectionString, Guid groupGuid)
        {
            // Lists the roles attached to one group.
            return SqlHelper.ExecuteReader(connectionString, "spUsers_RolesByGroup",
                new SqlParameter("@GroupGuid", groupGuid));
        }

        public override void DeleteGroup(string connectionString, Guid groupGuid)
        {
            // Deletes a group by its GUID; role links are added and removed with
            // SubscribeRoleToGroup and UnsubscripeRoleFromGroup.
            SqlHelper.ExecuteNonQuery(connectionString, "spUsers_RemoveUserGroup",
                new SqlParameter("@GroupGuid", groupGuid));
        }

        public override void UpdateGroup(string connectionString, Guid groupGuid, string name, Guid businessUnitGuid, 
            bool isWindowsGroup, int addressId)
        {
            // Writes a group's name, business unit, Windows-group flag and address id in one call,
            // keyed by the group GUID.
            SqlHelper.ExecuteNonQuery(connectionString, "spUsers_updateUserGroup",
                new SqlParameter("@GroupGuid", groupGuid),
                new SqlParameter("@Name", name),
                new SqlParameter("@IsWindowsGroup", isWindowsGroup),
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@AddressId", addressId));
        }

        public override void SubscribeRoleToGroup(string connectionString, Guid roleGuid, Guid groupGuid)
        {
            // Links a role to a group; the pair of GUIDs identifies the link.
            SqlHelper.ExecuteNonQuery(connectionString, "spUsers_AdminLevelAddGroup",
                new SqlParameter("@RoleGuid", roleGuid),
                new SqlParameter("@GroupGuid", groupGuid));
        }

        public override void UnsubscripeRoleFromGroup(string connectionString, Guid roleGuid, Guid groupGuid)
        {
            // Removes the link that SubscribeRoleToGroup created for the same role and group pair.
            SqlHelper.ExecuteNonQuery(connectionString, "spUsers_AdminLevelRemoveGroup",
                new SqlParameter("@RoleGuid", roleGuid),
                new SqlParameter("@GroupGuid", groupGuid));
        }

        public override void DeleteCustomField(string connectionString, int customFieldId)
        {
            // Deletes a custom field by its integer id, binding @ErrorCode as well.
            SqlHelper.ExecuteNonQuery(connectionString, "spCustomField_RemoveCustomField",
                new SqlParameter("@CustomFieldId", customFieldId), new SqlParameter("@ErrorCode", 0));
        }

        public override DbDataReader GetCustomField(string connectionString, int id, Guid businessUnitGuid)
        {
            // Reads one custom field by id within a business unit, through the same procedure as
            // GetCustomFields.
            return SqlHelper.ExecuteReader(connectionString, "spCustomField_CustomFieldList",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CustomFieldId", id),
                new SqlParameter("@Location", 0));
        }

        public override void UpdateCustomField(string connectionString, Guid businessUnitGuid, int customFieldId,
                string title, int validationType, int fieldLength, int location)
        {
            // Writes a custom field keyed by its integer id and business unit, binding @NewId
            // alongside the field values.
            SqlHelper.ExecuteNonQuery(connectionString, "spCustomField_UpdateCustomField",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@CustomFieldId", customFieldId),
                new SqlParameter("@Title", title),
                new SqlParameter("@ValidationType", validationType),
                new SqlParameter("@FieldLength", fieldLength),
                new SqlParameter("@Location", location),
                new SqlParameter("@NewId", 0));
        }

        public override DbDataReader GetGroups(string connectionString, Guid businessUnitGuid)
        {
            // Lists the groups of one business unit: no single group GUID, and @WindowsGroups
            // false.
            return SqlHelper.ExecuteReader(connectionString, "spUsers_GroupList",
                new SqlParameter("@UserGroupGuid", DBNull.Value),
                new SqlParameter("@BusinessUnitGUID", businessUnitGuid),
                new SqlParameter("@WindowsGroups", false));
        }

        #endregion
    }
}
