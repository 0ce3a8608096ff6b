/*
 * Declares, as abstract members only, the persistence contract a concrete provider must fulfil:
 * data services and objects, routing and connector settings, content, users, groups and roles,
 * projects and versions, answer files, jobs, logs, tenancy and workflow records. Every member
 * except GetXmlReader takes a connection string as its first argument, and the class declares no
 * fields. As a result no connection or other state is kept between calls, and each call names its
 * own database. Results come back as DbDataReader (sometimes inside a Task), as DataTable, as
 * scalars or as object, and a few members also return values through ref or out parameters. A
 * reader returned by any member belongs to the caller, who must dispose it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using System.Threading.Tasks;
using System.Xml;

namespace Cybevex.Dal
{
    /// <summary>
    /// An abstract class to encapsulate functions that Providers of this application will need to implement.
    /// Providers are classes that are responsible for implementing the biz logic of this application and
    /// interactions with the underlying persistence mechanisham. (DataProviders are for a specific type of persistence.)
    /// </summary>
    public abstract class DataProvider
    {
        #region DataService Methods

        /// <summary>
        /// Every member is abstract, so a subclass that leaves any of them out does not compile;
        /// adding a member here obliges every concrete provider to implement it. The returned
        /// reader is IDisposable, like every DbDataReader returned below, so wrap it in a using
        /// block to release the result set.
        /// </summary>
        public abstract DbDataReader GetDataServices(string connectionString, Guid businessUnit);
        /// <summary>
        /// This getter and the plural one above both take a single Guid after the connection
        /// string. Passing a business unit Guid here still compiles, and only the parameter name
        /// shows which Guid belongs where.
        /// </summary>
        public abstract DbDataReader GetDataService(string connectionString, Guid id);
        /// <summary>
        /// Many string and Guid parameters sit side by side, and their types give no protection
        /// against swapping, for example, name with providerName or username with password. Named
        /// arguments at the call site keep them straight. The signature places no constraint on
        /// DateTime.Kind, so updatedUTC goes through exactly as the caller built it.
        /// </summary>
        public abstract void UpdateDataService(string connectionString, Guid dataServiceGuid, string name, string dataConnectionString, bool allowConnectionExport, int credentialMethod, Guid businessUnitGuid, string providerName, string username, string password, DateTime updatedUTC, bool exportDefaultData);
        /// <summary>
        /// A void return gives the caller no row count. An exception is therefore the only way the
        /// caller can learn that the delete failed, and the same holds for every void member in
        /// this class.
        /// </summary>
        public abstract void DeleteDataService(string connectionString, Guid dataServiceGuid);

        #endregion

        #region DataServiceSchema Methods

        /// <summary>
        /// Unlike GetDataServiceSchema, this value comes back as a reader rather than a string. The
        /// caller has to call Read, fetch the column itself and dispose the reader afterwards.
        /// </summary>
        public abstract DbDataReader GetDataServiceProviderName(string connectionString, Guid dataSourceGuid);
        /// <summary>
        /// The schema text is returned directly, so no reader is left open; the whole schema is
        /// held in memory as one string.
        /// </summary>
        public abstract string GetDataServiceSchema(string connectionString, Guid dataSourceGuid);
        public abstract void UpdateDataServiceSchema(string connectionString, Guid dataSourceGuid, string schema);
        public abstract void DeleteDataServiceSchema(string connectionString, Guid dataSourceGuid);
        /// <summary>
        /// Default data has its own delete, separate from DeleteDataServiceSchema, so clearing both
        /// takes two calls with the same data source Guid.
        /// </summary>
        public abstract void DeleteDataServiceDefaultData(string connectionString, Guid dataSourceGuid);
        public abstract DbDataReader GetDataServiceDefaultData(string connectionString, Guid dataSourceGuid);
        /// <summary>
        /// Default data arrives both as a string and as a byte array, so one signature covers the
        /// plain and the encrypted form. Which one is persisted is decided inside the
        /// implementation, not by this declaration.
        /// </summary>
        public abstract void UpdateDataServiceDefaultData(string connectionString, Guid dataSourceGuid, string defaultData, Byte[] encryptedDefaultData);

        #endregion

        #region Data Object Methods

        /// <summary>
        /// Takes the data service Guid, while GetDataObject below takes the data object's own Guid;
        /// both are plain Guids, so mixing them up still compiles.
        /// </summary>
        public abstract DbDataReader GetDataObjects(string connectionString, Guid dataService);
        public abstract DbDataReader GetDataObject(string connectionString, Guid id);
        /// <summary>
        /// The three cache numbers are long and carry no unit in the signature, so callers and
        /// implementations must agree on what one unit means. cacheWarningMessage travels with them
        /// as free text, and every value must be supplied on each call because there is no partial
        /// overload.
        /// </summary>
        public abstract void UpdateDataObject(string connectionString, Guid dataObjectGuid, Guid dataServiceGuid, string name, string displayName, bool mergeSource, Guid objectType, bool allowCache, long cacheDuration, long cacheWarning, string cacheWarningMessage, long cacheExpiry, bool useAnswerFileData);
        public abstract void DeleteDataObject(string connectionString, Guid dataObjectGuid);
        /// <summary>
        /// The bool result folds every negative case into false. Through this call alone, a caller
        /// cannot tell an unknown data object apart from a user who lacks access.
        /// </summary>
        public abstract bool UserHasAccessToDataSource(string connectionString, Guid dataObjectGuid, Guid userGuid, Guid businessUnitGuid);
        /// <summary>
        /// Keyed by a project Guid rather than a data object Guid, unlike the other members in this
        /// group.
        /// </summary>
        public abstract DbDataReader GetCachedDataSourceDependencies(string connectionString, Guid projectGuid);

        #endregion

        #region Key Field Methods

        /// <summary>
        /// No key field Guid appears in any of these signatures. A single key field is addressed by
        /// the pair of data object Guid and name, and GetKeyField, UpdateKeyField and
        /// DeleteKeyField all take that same pair.
        /// </summary>
        public abstract DbDataReader GetKeyFields(string connectionString, Guid dataObject);
        public abstract DbDataReader GetKeyField(string connectionString, Guid dataObjectGuid, string name);
        /// <summary>
        /// hierarchyParentName is a plain string, the same kind of value that names key fields in
        /// this group. The two bools and the display name must all be passed on every update.
        /// </summary>
        public abstract void UpdateKeyField(string connectionString, Guid dataObjectGuid, string name, bool display, string displayName, bool requiredInFilter, string hierarchyParentName);
        public abstract void DeleteKeyField(string connectionString, Guid dataObjectGuid, string name);

        #endregion

        #region Display Field Methods

        /// <summary>
        /// Display fields follow the same name-within-data-object addressing as key fields, but
        /// their update carries only a display name and none of the key field flags.
        /// </summary>
        public abstract DbDataReader GetDisplayFields(string connectionString, Guid dataObject);
        public abstract DbDataReader GetDisplayField(string connectionString, Guid dataObjectGuid, string name);
        public abstract void UpdateDisplayField(string connectionString, Guid dataObjectGuid, string name, string displayName);
        public abstract void DeleteDisplayField(string connectionString, Guid dataObjectGuid, string name);

        #endregion

        #region Routing Methods

        /// <summary>
        /// providerType is a plain int, so any integer compiles. RegisterRoutingType takes an int
        /// providerType as well, so the two members meet on the same integer value.
        /// </summary>
        public abstract DbDataReader GetRoutingTypes(string connectionString, int providerType);

        public abstract DbDataReader GetRoutingType(string connectionString, Guid routingTypeId);

        /// <summary>
        /// usesDocuments defaults to 0. C# takes an optional parameter's default from the
        /// declaration the call binds to, so a call made through a DataProvider reference passes 0
        /// even if an override declares a different default.
        /// </summary>
        public abstract void RegisterRoutingType(string connectionString, Guid id, string description, int providerType, bool runForAllProjects, bool supportsRun, bool supportsUI, bool supportsRecurring, string moduleId, int usesDocuments = 0);

        /// <summary>
        /// Element types are listed per routing type Guid here and fetched singly by their own Guid
        /// with GetRoutingElementType.
        /// </summary>
        public abstract DbDataReader GetRoutingElementTypes(string connectionString, Guid routingTypeId);

        public abstract DbDataReader GetRoutingElementType(string connectionString, Guid routingElementTypeId);

        /// <summary>
        /// The last three parameters are optional: parentRoutingElementTypeId defaults to
        /// default(Guid), valueType to 0 and enumValues to null. An implementation receives the
        /// same values whether the caller omitted them or wrote them out, so it cannot tell the two
        /// apart.
        /// </summary>
        public abstract void RegisterRoutingTypeAttribute(string connectionString, Guid routingTypeId, Guid id, string description, int elementLimit, bool required, bool allowTranslation, bool isKeyValue, Guid parentRoutingElementTypeId = default(Guid), int valueType = 0, string enumValues = null);

        /// <summary>
        /// InsertEscalationProperty and UpdateEscalationProperty take identical parameter lists, so
        /// the caller alone decides between adding and changing. Each call carries the escalation
        /// Guid, the escalation type Guid, the input value and a language string.
        /// </summary>
        public abstract void InsertEscalationProperty(string connectionString, Guid escalationId, Guid escalationTypeId, string escalationInputValue, string language);

        /// <summary>
        /// Takes only the escalation Guid, so it cannot target a single property. Followed by
        /// InsertEscalationProperty calls, it lets a caller rewrite the whole set for one
        /// escalation.
        /// </summary>
        public abstract void DeleteEscalationPropertiesByEscalationId(string connectionString, Guid escalationId);

        public abstract void UpdateEscalationProperty(string connectionString, Guid escalationId, Guid escalationTypeId, string escalationInputValue, string language);

        public abstract DbDataReader GetEscalationProperties(string connectionString, Guid escalationId);

        /// <summary>
        /// clearCompleteOnly is the only option the cleanup takes. The void return tells the caller
        /// nothing about what was removed.
        /// </summary>
        public abstract void WorkflowEscalationCleanup(string connectionString, Guid taskListStateId, bool clearCompleteOnly);

        /// <summary>
        /// A plain Guid return has no null. When there is no result, an implementation has to
        /// express that as some Guid value or an exception, and callers should allow for both
        /// before using the value.
        /// </summary>
        public abstract Guid WorkflowAssignedGuidByTaskListStateGuid(string connectionString, Guid taskListStateId, int assignedType);

        #endregion

        #region ConnectorSettings Methods

        public abstract DbDataReader GetConnectorSettingsTypes(string connectionString);

        /// <summary>
        /// Registration pairs a Guid with a moduleId string, the same pairing that
        /// RegisterRoutingType and RegisterCustomQuestionType use.
        /// </summary>
        public abstract void RegisterConnectorSettingsType(string connectionString, Guid id, string description, string moduleId);

        /// <summary>
        /// The read is scoped by a business unit Guid as well as by the settings type Guid, so the
        /// same settings type can be queried separately for each business unit.
        /// </summary>
        public abstract DbDataReader GetConnectorSettingsElementTypes(string connectionString, Guid businessUnitGuid, Guid connectorSettingsTypeId);

        /// <summary>
        /// Looks up by one element Guid, here named attributeId, within a business unit, instead of
        /// by settings type.
        /// </summary>
        public abstract DbDataReader GetConnectorSettingsElementTypesByElement(string connectionString, Guid businessUnitGuid, Guid attributeId);

        /// <summary>
        /// As in UpdateDataServiceDefaultData, the value arrives both as a string and as encrypted
        /// bytes. The call is scoped by business unit and element type Guid.
        /// </summary>
        public abstract void UpdateConnectorSettingsElementTypeValue(string connectionString, Guid businessUnitGuid, Guid connectorSettingsElementTypeId, string elementValue, Byte[] encryptedElementValue);

        public abstract void RegisterConnectorSettingsElementType(string connectionString, Guid connectorSettingsElementTypeId, Guid connectorSettingsTypeId,
            string description, bool obfuscate, int sortOrder, string elementValue, bool encrypt);

        #endregion

        #region Action Methods

        /// <summary>
        /// Outputs and available documents are both registered per action type Guid, each with its
        /// own Guid and name; the document variant adds an int format.
        /// </summary>
        public abstract void RegisterActionOutput(string connectionString, Guid actionTypeId, Guid actionOutputId, string name);
        public abstract DbDataReader GetActionOutputs(string connectionString, Guid actionTypeId);

        public abstract void RegisterActionAvailableDocument(string connectionString, Guid actionTypeId, Guid actionOutputId, string name, int format);
        public abstract DbDataReader GetActionAvailableDocuments(string connectionString, Guid actionTypeId);

        #endregion

        #region Content Items

        /// <summary>
        /// All search filters arrive in one call with no partial overload. approved is an int
        /// rather than a bool, so the signature admits more than two values for it; exactMatch and
        /// noFolder are separate bool switches alongside it.
        /// </summary>
        public abstract DbDataReader GetContentItems(string connectionString, Guid businessUnitGuid, 
            bool exactMatch, int contentTypeId, string name, string description, int categoryId, string fullText, int approved,
            Guid folderGuid, Guid userId, bool noFolder);

        /// <summary>
        /// The user Guid travels with the item Guid here, while the version detail members below
        /// take the item Guid alone.
        /// </summary>
        public abstract DbDataReader GetContentItem(string connectionString, Guid contentItemGuid, Guid userId, bool getMinimalFields);

        /// <summary>
        /// The plain search string and the full-text search string are separate parameters,
        /// followed by a content type int and a folder Guid.
        /// </summary>
        public abstract DbDataReader GetContentItemsBySearch(string connectionString, Guid businessUnitGuid, string searchString, 
            string fullTextSearchString, int contentTypeId, Guid contentFolderRestrictionGuid);

        /// <summary>
        /// The whole item is written in one call with no partial form. Fields that are not changing
        /// must still be passed with their current values, or they reach the implementation as
        /// whatever the caller supplied.
        /// </summary>
        public abstract void UpdateContentItem(string connectionString, Guid contentItemGuid, string description, string name, 
            int contentTypeId, Guid businessUnitGuid, Guid contentDataGuid, int sizeScale, int category, string providerName, string referenceId, 
            bool IsIndexed, Guid folderGuid);

        public abstract void DeleteContentItem(string connectionString, Guid contentItemGuid);

        /// <summary>
        /// Takes only a connection string, so its answer is per database. A caller can check it
        /// once before making calls that pass a full-text string.
        /// </summary>
        public abstract bool IsFullTextEnabled(string connectionString);

        /// <summary>
        /// Returns two results: the placeholders as a reader, and the indexed state through the ref
        /// bool. The implementation may overwrite that bool, so read the caller's variable only
        /// after the call.
        /// </summary>
        public abstract DbDataReader GetContentItemPlaceholders(string connectionString, Guid contentItemGuid, ref bool isIndexed);

        /// <summary>
        /// Each call writes one placeholder string with its int typeId for the given content item.
        /// </summary>
        public abstract void UpdateContentItemPlaceholder(string connectionString, Guid contentItemGuid, string placeholder, int typeId);

        /// <summary>
        /// version is a string here and in every other versioned member of the class, so nothing at
        /// the signature level checks its format.
        /// </summary>
        public abstract DbDataReader GetDependentContentItems(string connectionString, Guid projectGuid, string version);

        public abstract DbDataReader GetContentItemVersionDetails(string connectionString, Guid contentItemGuid);

        public abstract DbDataReader GetLatestContentItemVersionDetails(string connectionString, Guid contentItemGuid);

        #endregion

        #region Content Folders

        public abstract DbDataReader GetContentFolders(string connectionString, Guid businessUnitGuid);

        /// <summary>
        /// Adds a user Guid to the same business unit argument that GetContentFolders takes.
        /// </summary>
        public abstract DbDataReader GetContentFoldersByUser(string connectionString, Guid businessUnitGuid, Guid userId);

        public abstract DbDataReader GetContentFolder(string connectionString, Guid folderGuid);

        /// <summary>
        /// The folder name is passed together with a business unit Guid, so the lookup is scoped by
        /// both.
        /// </summary>
        public abstract DbDataReader GetContentFolderByName(string connectionString, string folderName, Guid businessUnitGuid);

        /// <summary>
        /// folderGuid is passed by ref, so after the call the caller's variable holds whatever the
        /// implementation assigned to it. Read it back rather than keeping the value that was
        /// passed in.
        /// </summary>
        public abstract void UpdateContentFolder(string connectionString, ref Guid folderGuid, string name, Guid businessUnitGuid, Guid parentFolderGuid);

        public abstract void DeleteContentFolderGroup(string connectionString, Guid folderGuid, Guid groupGuid);

        /// <summary>
        /// Also takes folderGuid by ref, while DeleteContentFolderGroup above takes it by value,
        /// with the group Guid in the same position.
        /// </summary>
        public abstract void UpdateContentFolderGroup(string connectionString, ref Guid folderGuid, Guid groupGuid);

        public abstract void DeleteContentFolder(string connectionString, Guid folderGuid);

        /// <summary>
        /// The content item count here and the project count below are separate int calls. A caller
        /// can check both before calling DeleteContentFolder.
        /// </summary>
        public abstract int ContentFolderContentItemCount(string connectionString, Guid folderGuid);

        public abstract int ContentFolderProjectCount(string connectionString, Guid folderGuid);

        /// <summary>
        /// folderGuid is nullable here, unlike the other content folder members, so null is an
        /// input distinct from every Guid value and the implementation has to handle it.
        /// </summary>
        public abstract bool ContentFolderUserHasAccess(string connectionString, Guid? folderGuid, Guid userGuid);
        #endregion

        #region Question Type Methods

        public abstract DbDataReader GetQuestionTypes(string connectionString);

        #endregion

        #region Custom Field

        public abstract DbDataReader GetCustomFields(string connectionString, int location, Guid businessUnitGuid);

        public abstract DbDataReader GetCustomField(string connectionString, int id, Guid businessUnitGuid);

        /// <summary>
        /// validationType, fieldLength and location are plain ints, so any value compiles.
        /// GetCustomFields takes the same location int.
        /// </summary>
        public abstract void UpdateCustomField(string connectionString, Guid businessUnitGuid, int customFieldId, string title, int validationType, int fieldLength, int location);

        /// <summary>
        /// Takes only the int id, whereas GetCustomField and UpdateCustomField also take a business
        /// unit Guid.
        /// </summary>
        public abstract void DeleteCustomField(string connectionString, int customFieldId);

        #endregion

        #region Response Metadata Field

        public abstract DbDataReader GetResponseMetadataFields(string connectionString, Guid businessUnitGuid);

        public abstract DbDataReader GetResponseMetadataField(string connectionString, Guid fieldGuid);

        /// <summary>
        /// Unlike DeleteCustomField, this delete takes the business unit Guid along with the field
        /// Guid.
        /// </summary>
        public abstract void DeleteResponseMetadataField(string connectionString, Guid fieldGuid, Guid businessUnitGuid);

        public abstract void UpdateResponseMetadataField(string conn, Guid businessUnitGuid, Guid fieldGuid, string name);

        /// <summary>
        /// Values are written per field Guid and run Guid. FinishResponseMetadata takes that same
        /// run Guid on its own.
        /// </summary>
        public abstract void UpdateResponseMetadataFieldValue(string conn, Guid fieldGuid, Guid runId, string value);

        public abstract void FinishResponseMetadata(string conn, Guid runId);
        #endregion

        #region Group Methods

        public abstract DbDataReader GetGroup(string connectionString, Guid groupGuid);

        public abstract DbDataReader GetGroups(string connectionString, Guid businessUnitGuid);

        public abstract DbDataReader GetWindowsGroups(string connectionString);
        /// <summary>
        /// Overload of the member above that adds a business unit Guid; argument count alone
        /// decides which one runs.
        /// </summary>
        public abstract DbDataReader GetWindowsGroups(string connectionString, Guid businessUnitGuid);

        /// <summary>
        /// The group is a Guid while addressId is an int, the same int key that GetAddress accepts.
        /// </summary>
        public abstract void UpdateGroup(string connectionString, Guid groupGuid, 
            string name, Guid businessUnitGuid, bool isWindowsGroup, int addressId);

        public abstract void DeleteGroup(string connectionString, Guid groupGuid);

        /// <summary>
        /// Converts an int id to a Guid. With no nullable return, a missing id has to surface as
        /// some Guid value or as an exception.
        /// </summary>
        public abstract Guid GroupIdToGuid(string connectionString, int id);
        #endregion

        #region Roles
        public abstract DbDataReader GetRole(string connectionString, Guid id);

        public abstract DbDataReader GetRoles(string connectionString, Guid businessUnit);

        public abstract DbDataReader GetRolesByGroup(string connectionString, Guid groupGuid);

        public abstract void SubscribeRoleToGroup(string connectionString, Guid roleGuid, Guid groupGuid);

        /// <summary>
        /// Subscribe and unsubscribe take the role Guid and the group Guid in the same order, so
        /// the two calls mirror each other argument for argument.
        /// </summary>
        public abstract void UnsubscripeRoleFromGroup(string connectionString, Guid roleGuid, Guid groupGuid);

        public abstract void UpdateRole(string connectionString, Guid roleGuid, string description, Guid businessUnitGuid);

        public abstract void DeleteRole(string connectionString, Guid roleGuid);

        #endregion

        #region Projects

        public abstract DbDataReader GetProject(string connectionString, Guid projectGuid);

        /// <summary>
        /// chkAnonymous is the same flag that the CheckUserAccessBy members take, and the count
        /// comes back as an int.
        /// </summary>
        public abstract int GetProjectCount(string connectionString, Guid folderGuid, Guid groupGuid, bool chkAnonymous);

        /// <summary>
        /// Nothing is returned directly: the named and anonymous counts come back through the two
        /// ref ints. The caller must pass variables, and whatever values they held beforehand are
        /// visible to the implementation.
        /// </summary>
        public abstract void GetInUseProjectLicenseCount(string connectionString, Guid businessUnitGuid, ref int namedCount, ref int anonymousCount);

        public abstract DbDataReader GetProjects(string connectionString, Guid userGuid, int projectTypeId, string searchString, string fullText, string purpose);
        /// <summary>
        /// Same parameters as GetProjects, in the same order, with a folder Guid appended.
        /// </summary>
        public abstract DbDataReader GetProjectsByFolder(string connectionString, Guid userGuid, int projectTypeId, string searchString, string fullText, string purpose, Guid folderGuid);

        public abstract DbDataReader GetProjectDefinition(string connectionString, Guid templateGuid, string version);

        public abstract DbDataReader GetProjectDefinitionsByGroup(string connectionString, Guid templateGroupGuid, DateTime publishedBy);

        /// <summary>
        /// Selects by a published-by date within a project group instead of by version string;
        /// DateTime.Kind is not constrained by the signature.
        /// </summary>
        public abstract DbDataReader GetProjectDefinitionByDate(string connectionString, Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy);

        /// <summary>
        /// The reader comes inside a Task. The caller awaits it, then owns and disposes the reader
        /// like any other.
        /// </summary>
        public abstract Task<DbDataReader> GetBinarySequentialAsync(string connectionString, Guid templateGuid, Guid fileGuid, string version);

        public abstract DbDataReader GetBinaries(string connectionString, Guid templateGuid);

        /// <summary>
        /// Overload that adds a version string; the first overload takes the template Guid alone.
        /// </summary>
        public abstract DbDataReader GetBinaries(string connectionString, Guid templateGuid, string version);

        /// <summary>
        /// Takes the same arguments as the versioned GetBinaries overload but under a different
        /// name, so the choice between them is made by name, not by overload resolution.
        /// </summary>
        public abstract DbDataReader GetBinariesSequential(string connectionString, Guid templateGuid, string version);

        public abstract void RemoveBinaries(string connectionString, Guid templateGuid);

        /// <summary>
        /// knownTemplates is an array of Guids, and the signature accepts both an empty array and
        /// null as distinct inputs. The caller awaits the returned Task.
        /// </summary>
        public abstract Task RemoveOrphanedBinaries(string connectionString, Guid projectGuid, Guid[] knownTemplates);

        public abstract void UpdateProject(string connectionString, Guid businessUnitGuid, string name, Guid projectGuid,
            int projectTypeId, Guid? FolderGuid, Guid? supplierGuid);

        /// <summary>
        /// The longer overload adds nextVersion, the user Guid, a comment and a nullable import
        /// date. The two overloads share a name and differ in arity, and FolderGuid and
        /// supplierGuid are nullable in both.
        /// </summary>
        public abstract void UpdateProject(string connectionString, Guid businessUnitGuid, string name, Guid projectGuid,
            int projectTypeId, Guid? FolderGuid, Guid? supplierGuid, string nextVersion, Guid userGuid, string comment, DateTime? importModifiedDateUtc);

        /// <summary>
        /// The update here and GetProjectTranslation both take the project Guid, a version string
        /// and a language string.
        /// </summary>
        public abstract void UpdateProjectTranslation(string connectionString, Guid projectGuid, string nextVersion, string language, string name);

        public abstract DbDataReader GetProjectTranslation(string connectionString, Guid projectGuid, string version, string language);

        /// <summary>
        /// The lock attempt returns a string rather than a bool, so the outcome is carried in that
        /// string. UnlockProject takes the same project and user Guids, plus a version comment and
        /// forceUnlock.
        /// </summary>
        public abstract string TryLockProject(string connectionString, Guid projectGuid, Guid userGuid);

        public abstract void UnlockProject(string connectionString, Guid projectGuid, string projectVersionComment, Guid userGuid, bool forceUnlock);

        /// <summary>
        /// The definition arrives both as the xtf string and as encrypted bytes.
        /// UpdateProjectVersionDefinition adds a version string to the same pair.
        /// </summary>
        public abstract void UpdateProjectDefinition(string connectionString, Guid templateGuid, string xtf, Byte[] encryptedXtf);

        public abstract void UpdateProjectVersionDefinition(string connectionString, Guid templateGuid, string version, string xtf, Byte[] encryptedXtf);

        public abstract void UpdateBinary(string connectionString, Byte[] bytes, Guid templateGuid, Guid fileGuid, string formatType);

        /// <summary>
        /// UpdateBinary receives the bytes directly, while this member takes a template edit Guid
        /// instead, which links it to the TemplateEdit members further down. formatType is a string
        /// in both.
        /// </summary>
        public abstract void UpdateBinaryFromEdit(string connectionString, Guid templateEditGuid, Guid templateGuid, Guid fileGuid, string formatType);

        public abstract void DeleteProject(string connectionString, Guid projectGuid, bool onlyChildInfo);

        /// <summary>
        /// contentGuid is typed as a string here, although content items are Guids elsewhere, so
        /// the caller passes its text form.
        /// </summary>
        public abstract DbDataReader GetProjectsByContentItem(string connectionString, string contentGuid, Guid businessUnitGuid);

        /// <summary>
        /// Returns a DataTable, so the rows are already in memory and no open reader is handed out;
        /// GetProjectVersions and the usage data members work the same way.
        /// </summary>
        public abstract System.Data.DataTable GetFoldersByProject(string connectionString, Guid projectGuid);
        #endregion

        #region Versioning
        public abstract System.Data.DataTable GetProjectVersions(string connectionString, Guid projectGuid);

        /// <summary>
        /// Takes both the version to restore and the next version string, so the caller works out
        /// the next version before making the call.
        /// </summary>
        public abstract void RestoreVersion(string connectionString, Guid projectGuid, string versionNumber, Guid userGuid, string restoreVersionComment, string nextVersion);

        #endregion

        #region Styles

        public abstract DbDataReader GetStyles(string connectionString, Guid projectGuid);

        public abstract void RemoveStyles(string connectionString, Guid projectGuid);

        /// <summary>
        /// The whole style is passed in one call: size is a float, fontColour is an int and the
        /// three emphasis flags are bools.
        /// </summary>
        public abstract void UpdateStyle(string connectionString, Guid projectGuid, string title,
            string fontName, float size, int fontColour, bool bold, bool italic, bool underline);

        #endregion

        #region Wizard

        /// <summary>
        /// Wizard bytes are stored, read and removed by job Guid. The read comes back as a reader,
        /// so the bytes are fetched from its column.
        /// </summary>
        public abstract void StoreWizard(string connectionString, Guid jobGuid, Byte[] wizardBytes);

        public abstract DbDataReader GetStoredWizard(string connectionString, Guid jobGuid);

        public abstract void RemoveStoredWizard(string connectionString, Guid jobGuid);

        #endregion

        #region Reports
        public abstract DbDataReader GetAllProjectDefinitions(string connectionString, Guid businessUnitGuid);

        public abstract DbDataReader GetAllProjectVersions(string connectionString, Guid businessUnitGuid);

        /// <summary>
        /// Calls to this overload are flagged as obsolete at build time, and the attribute text
        /// names the overload that also takes a project group Guid. Both overloads stay abstract,
        /// so every provider must still implement this one.
        /// </summary>
        [Obsolete("Use - GetProjectVersionByPublishedBy(string connectionString, System.Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy)")]
        public abstract string GetProjectVersionByPublishedBy(string connectionString, Guid projectGuid, DateTime publishedBy);

        public abstract string GetProjectVersionByPublishedBy(string connectionString, Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy);

        /// <summary>
        /// DateTime is a value type, so a missing version cannot come back as null; it has to be
        /// some DateTime value or an exception.
        /// </summary>
        public abstract DateTime GetVersionModifiedDate(string connectionString, Guid projectGuid, string version);

        public abstract DbDataReader GetFragmentDependencies(string connectionString, Guid projectGuid, string version);

        public abstract DbDataReader GetProjectsUsingFragment(string connectionString, Guid projectGuid);

        /// <summary>
        /// The name lookup is scoped by business unit and adds the publishableOnly flag.
        /// </summary>
        public abstract DbDataReader GetProjectByName(string connectionString, string name, Guid businessUnitGuid, bool publishableOnly);
        #endregion

        #region DataServices

        public abstract DbDataReader GetProjectDSProviderDependency(string connectionString, Guid projectGroupGuid, DateTime publishedBy);

        #endregion

        #region AddressBook

        /// <summary>
        /// Returns a List&lt;string&gt; rather than a reader, so the field names are fully read
        /// before the call returns.
        /// </summary>
        public abstract List<string> GetAddressFields(string connectionString, Guid businessUnitGuid);

        public abstract DbDataReader GetAddress(string connectionString, int addressId);
        /// <summary>
        /// Both GetAddress overloads take ints. One argument selects the address id overload, two
        /// select the user and user group overload, so argument count alone decides which one runs.
        /// </summary>
        public abstract DbDataReader GetAddress(string connectionString, int userId, int userGroupId);

        public abstract DbDataReader GetAddressBook(string connectionString, int userId);

        public abstract DbDataReader GetAddressCustomFields(string connectionString, int addressId);

        /// <summary>
        /// UPDATE/INSERT an address in the database.
        /// </summary>
        /// <param name="emailIndividualMembers">Subscribed user's value for the "Email Individual Members" flag</param>
        public abstract void UpdateAddress(string connectionString, int subscribeUserId, ref int addressId, string emailAddress, 
            string faxNumber, string firstName, string fullName, string lastName, string organisation, 
            string phoneNumber, string prefix, string reference, string salutation, string title, int typeId, 
            string postalAddress1, string postalAddress2, string postalCountry, string postalPostcode, 
            string postalState, string postalSuburb, string streetAddress1, string streetAddress2, string streetCountry, 
            string streetPostcode, string streetState, string streetSuburb, bool emailIndividualMembers);

        /// <summary>
        /// Takes the address custom field id as well as the address id and custom field id it
        /// links.
        /// </summary>
        public abstract void UpdateAddressCustomField(string connectionString, int addressCustomFieldId, int addressId, int customFieldId, string value);

        public abstract void DeleteAddress(string connectionString, int addressId);

        public abstract bool HasAccessAddress(string connectionString, Guid userGuid, int addressId);
        #endregion

        #region Session Methods

        public abstract DbDataReader GetUserSession(string connectionString, Guid userSessionGuid);

        /// <summary>
        /// The session row carries an int answer file id, the same key GetAnswerFile accepts,
        /// alongside log, session and user Guids.
        /// </summary>
        public abstract void UpdateUserSession(string connectionString, int answerFileId, Guid logGuid, DateTime modifiedDate, Guid sessionGuid, Guid userGuid);

        public abstract void DeleteUserSession(string connectionString, Guid sessionGuid);

        /// <summary>
        /// Logout and SessionLoggedOut take the same authCookieValue string, so the value passed
        /// here is the one to check later with SessionLoggedOut.
        /// </summary>
        public abstract void Logout(string connectionString, string authCookieValue);

        public abstract bool SessionLoggedOut(string connectionString, string authCookieValue);

        #endregion

        #region User Methods
        public abstract DbDataReader GetUser(string connectionString, Guid userGuid);
        /// <summary>
        /// Overload by int id; an int argument binds here and a Guid argument binds to the member
        /// above.
        /// </summary>
        public abstract DbDataReader GetUser(string connectionString, int userId);
        public abstract DbDataReader GetUsers(string connectionString, Guid businessUnitGuid, string usernameOrEmail);
        public abstract DbDataReader GetUsers(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive);
        /// <summary>
        /// GetUsersPaging and GetUsersCount take the same filters in the same order, so a pager
        /// fetches the count once and then pages with startRow and maximumRows. For example, 45
        /// matching users with maximumRows 20 gives three pages, the last holding 5 rows; the
        /// signature does not fix whether startRow counts from zero or one.
        /// </summary>
        public abstract DbDataReader GetUsersPaging(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive, int startRow, int maximumRows);
        public abstract int GetUsersCount(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive);
        public abstract DbDataReader GetDeletedUser(string connectionString, Guid userGuid);
        /// <summary>
        /// The hash, its salt and the format number arrive together, so the caller must pass the
        /// salt that was used to produce that hash.
        /// </summary>
        public abstract void UpdatePassword(string connectionString, Guid userGuid, string passwordHash, string passwordSalt, int passwordFormat);
        public abstract DbDataReader GetGuestUser(string connectionString, Guid businessUnitGuid);
        public abstract DbDataReader FindUserByUsername(string connectionString, string username);
        /// <summary>
        /// Overload that scopes the username lookup by business unit; the two-argument form takes
        /// the username alone.
        /// </summary>
        public abstract DbDataReader FindUserByUsername(string connectionString, Guid businessUnitGuid, string username);
        public abstract void DeleteUser(string connectionString, Guid id);

        public abstract DbDataReader GetDefaultGroup(string connectionString, Guid userGuid);

        public abstract Guid UserIdToGuid(string connectionString, int id);

        public abstract Guid UserGroupIdToGuid(string connectionString, int id);

        /// <summary>
        /// Returns a plain int with no failure flag. TryUserGuidToId below reports failure through
        /// its bool instead.
        /// </summary>
        public abstract int UserGuidToId(string connectionString, Guid id);

        /// <summary>
        /// C# requires the out parameter to be assigned on every return path, so userId holds a
        /// value even when the result is false. Read it only when the result is true.
        /// </summary>
        public abstract bool TryUserGuidToId(string connectionString, Guid userGuid, out int userId);

        public abstract DbDataReader GetUserData(string connectionString, Guid businessUnitGuid, int searchGroup, string searchUserName,
            int showActiveUsers, string searchFirstName, string searchLastName);

        public abstract int GetUserCount(string connectionString, Guid businessUnitGuid);

        public abstract bool CheckUserAccessByProject(string connectionString, Guid projectGuid, bool chkAnonymous);

        public abstract bool CheckUserAccessByFolder(string connectionString, Guid folderGuid, bool chkAnonymous);

        public abstract bool CheckUserAccessByGroup(string connectionString, Guid groupGuid, bool chkAnonymous);

        /// <summary>
        /// HasUserUsedPassword and InsertPasswordHistory both take the user Guid and a password
        /// hash; the insert also takes the business unit Guid.
        /// </summary>
        public abstract bool HasUserUsedPassword(string connectionString, Guid userGuid, string pwdHash);
        public abstract void InsertPasswordHistory(string connectionString, Guid businessUnitGuid, Guid userGuid, string pwdHash);

        /// <summary>
        /// The logon attempt and lockout members are keyed by username string rather than user
        /// Guid, so a caller needs only the name as typed.
        /// </summary>
        public abstract void InvalidLogonAttempt(string connectionString, string username);
        public abstract void ClearInvalidLogonAttempts(string connectionString, string username);

        public abstract void SetLockedOutUtc(string connectionString, string username, DateTime lockedOutUtc);

        public abstract bool IsLockedOut(string connectionString, string username);
        public abstract void UpdateResetPwdRequest(string connectionString, Guid userGuid, String token, DateTime tokenExpiresOn);
        /// <summary>
        /// Looks up by the token string alone. The expiry set by UpdateResetPwdRequest is not an
        /// argument here, so comparing it with the current time happens inside the implementation
        /// or in the caller.
        /// </summary>
        public abstract DbDataReader GetUserByResetPwdToken(string connectionString, String token);

        /// <summary>
        /// id lets the check exclude the user being edited, so renaming a user to its own
        /// name is not reported as a duplicate.
        /// </summary>
        public abstract bool ConfirmUniqueUsername(string connectionString, string userName, int id);

        public abstract bool CheckReadOnly(string connectionString, Guid id, Guid userGuid);

        public abstract void RegisterDeviceToken(string connectionString, Guid userGuid, string token, int deviceType, int deviceEnvironment);
        public abstract void RemoveDeviceToken(string connectionString, Guid userGuid, string token);
        /// <summary>
        /// Tokens are registered and removed by user Guid and token string. This read filters by an
        /// int deviceType, the same int that RegisterDeviceToken takes.
        /// </summary>
        public abstract DbDataReader GetDeviceTokens(string connectionString, Guid userGuid, int deviceType);

        public abstract void InsertIntoAccessCode(string connectionString, Guid userGuid, string accessCode);

        public abstract DbDataReader GetUserFromAccessCode(string connectionString, string accessCode);

        /// <summary>
        /// Returns a code as a string. InsertIntoAccessCode records a code against a user and
        /// GetUserFromAccessCode resolves it back, so the three members form a generate, store and
        /// look-up sequence.
        /// </summary>
        public abstract string GenerateAccessCode(string connectionString);

        #endregion
        
        #region Category Methods
        public abstract DbDataReader GetCategory(string connectionString, Guid businessUnitGuid, int categoryId);
        public abstract DbDataReader GetCategories(string connectionString, Guid businessUnitGuid);
        public abstract void UpdateCategory(string connectionString, Guid businessUnitGuid, int categoryId, string name);
        /// <summary>
        /// Takes only the int id, whereas the other category members also take a business unit
        /// Guid.
        /// </summary>
        public abstract void DeleteCategory(string connectionString, int categoryId);
        #endregion

        #region AnswerFileOutput Methods

        public abstract DbDataReader GetGroupOutputs(string connectionString, Guid groupGuid);

        public abstract void UpdateGroupOutput(string connectionString, Guid groupGuid, int formatTypeId, bool @lock, bool embedFullFonts, bool createOutline);

        public abstract void DeleteGroupOutput(string connectionString, Guid groupGuid, int formatTypeId);

        #endregion

        #region AnswerFile Methods

        public abstract DbDataReader GetAnswerFile(string connectionString, int answerFileId);
        public abstract DbDataReader GetAnswerFile(string connectionString, Guid answerFileGuid);
        public abstract DbDataReader GetAnswerFileNoXml(string connectionString, int answerFileId);
        /// <summary>
        /// The NoXml forms mirror GetAnswerFile with both an int and a Guid overload; the argument
        /// type alone picks the overload.
        /// </summary>
        public abstract DbDataReader GetAnswerFileNoXml(string connectionString, Guid answerFileGuid);

        public abstract DbDataReader GetAnswerFiles(string connectionString, Guid userGuid, 
            Guid templateGroupGuid, bool includeInProgress);

        public abstract DbDataReader GetAllAnswerFiles(string connectionString, Guid businessUnitGuid);

        /// <summary>
        /// answerFileId is passed by ref, so the caller's variable may be reassigned by the
        /// implementation and should be read back after the call.
        /// </summary>
        public abstract void UpdateAnswerFile08050012(string connectionString, ref int answerFileId, Guid answerFile_Guid, 
            string unencryptedAnswerString, string description, bool inProgress, DateTime runDate, 
            Guid templateGroupGuid, Guid userGuid, Byte[] encryptedAnswerString);
        /// <summary>
        /// Adds first launch time, run id, login time and coordinates to the fields of the member
        /// above, again with answerFileId by ref. latitude and longitude are nullable, so null
        /// differs from 0, which is a real coordinate on the equator or prime meridian.
        /// </summary>
        public abstract void UpdateAnswerFile(string connectionString, ref int answerFileId, Guid answerFile_Guid, string unencryptedAnswerString, 
            string description, bool inProgress, DateTime runDate, Guid templateGroupGuid, Guid userGuid, Byte[] encryptedAnswerString,
            DateTime firstLaunchTimeUtc, Guid RunID, DateTime? loginTimeUtc, decimal? latitude, decimal? longitude);

        public abstract void DeleteAnswerFile(string connectionString, Guid answerFileGuid);


        #endregion

        #region Project Groups
        public abstract DbDataReader GetProjectGroupsFolderList(string connectionString, Guid userGuid, string folderSearch, string projectSearch);

        /// <summary>
        /// Differs from the overload above only in its last parameter type: a bool fourth argument
        /// selects this form, and a string selects the folder and project search form.
        /// </summary>
        public abstract DbDataReader GetProjectGroupsFolderList(string connectionString, Guid userGuid, string searchTerm, bool homePageOnly);

        public abstract DbDataReader GetRecentProjectGroupsFolderList(string connectionString, Guid userGuid, string projectSearch);

        public abstract DbDataReader GetProjectGroup(string connectionString, Guid projectGroupGuid);

        public abstract DbDataReader GetProjectGroupsByFolder(string connectionString, Guid folderGuid, bool includeRestricted);

        public abstract void DeleteProjectGroup(string connectionString, Guid projectGroupGuid);

        /// <summary>
        /// Every setting goes into one call with no partial form, so changing a single flag means
        /// passing all the others with their current values. projectGroupGuid is passed by ref and
        /// may be reassigned, and the nullable dates and layout Guid let null stand apart from any
        /// real value.
        /// </summary>
        public abstract void UpdateProjectGroup(string connectionString, ref Guid projectGroupGuid, string helpText, bool allowPreview, bool allowRestart, string finishText, string postGenerateText, bool updateDocumentFields, bool enforceValidation, bool hideNavigationPane, bool enforceAvailabilityPeriod, DateTime? publishStartDate, DateTime? publishFinishDate, Guid contentGuid, Guid? layoutGuid, string contentVersion, string layoutVersion, Guid folderGuid, bool showFormActivity, bool matchProjectVersion, bool offlineDataSources, bool logPageTransitions, string skinDocument, bool allowSave, bool isHomePage, bool troubleshootingMode);

        public abstract void UpdateProjectGroupSkin(string connectionString, Guid projectGroupGuid, string skinXml);

        /// <summary>
        /// The skin is written as an XML string but read back through a reader, so the caller
        /// fetches it from a column.
        /// </summary>
        public abstract DbDataReader GetProjectGroupSkin(string connectionString, Guid projectGroupGuid);

        public abstract Guid ProjectGroupIdToGuid(string connectionString, int id);

        #endregion

        #region Runtime

        public abstract DbDataReader GetPublishedProjects(string connectionString, Guid userGuid);

        public abstract DbDataReader GetDocumentStream(string connectionString, Guid userGuid, 
            Guid documentId, string extension);

        /// <summary>
        /// Takes exactly the arguments of the synchronous GetDocumentStream; the caller awaits the
        /// Task and then owns the reader.
        /// </summary>
        public abstract Task<DbDataReader> GetDocumentStreamAsync(string connectionString, Guid userGuid,
                    Guid documentId, string extension);

        /// <summary>
        /// The document arrives as a Stream with a separate int length, so one document is bounded
        /// by int.MaxValue, 2,147,483,647 bytes. The caller must keep the stream open until the
        /// returned Task completes.
        /// </summary>
        public abstract Task InsertDocumentAsync(string connectionString, Guid documentId, string extension, 
            Guid jobId, Guid userGuid, string displayName, DateTime dateCreated, Stream documentBinary, int documentLength, 
            Guid docGuid, bool actionOnly, string repeatIndices, bool attachment, bool downloadable);

        public abstract void UpdateDocument(string connectionString, Guid documentId,
                    string extension, Guid userGuid, Byte[] documentBinary, int documentLength);
        /// <summary>
        /// The synchronous update takes a byte array and this async form takes a Stream, each with
        /// an int length. The Stream form spares the caller from holding the whole document in one
        /// array, but the stream must stay open until the Task completes.
        /// </summary>
        public abstract Task UpdateDocumentAsync(string connectionString, Guid documentId,
                            string extension, Guid userGuid, Stream documentBinary, int documentLength);

        public abstract DbDataReader GetDocuments(string connectionString, Guid jobId, Guid userGuid, bool includeAllGeneratedDocs);

        /// <summary>
        /// Takes nothing but the connection string, so its result is not scoped by business unit or
        /// user.
        /// </summary>
        public abstract DbDataReader GetCleanupJobs(string connectionString);

        public abstract void DeleteDocument(string connectionString, Guid userGuid, Guid documentId);
        #endregion
        #region JobQueueDefinition Methods

        public abstract int GetJobStatus(string connectionString, Guid jobId);

        public abstract DbDataReader GetJobDefinition(string connectionString, Guid jobDefinitionId);

        public abstract DbDataReader GetJobDefinitions(string connectionString);

        public abstract DbDataReader GetJobDefinitionsBySearch(string connectionString, Guid businessUnitGuid, 
            string name, DateTime dateCreatedFrom, DateTime dateCreatedTo,
            DateTime nextRunFrom, DateTime nextRunTo);

        /// <summary>
        /// UpdateJobStatus takes the job Guid then the int, while SetQueueStatus takes the int then
        /// the job Guid. Because the types differ, swapped arguments fail to compile rather than
        /// being misread.
        /// </summary>
        public abstract void UpdateJobStatus(string connectionString, Guid jobId, int currentStatus);

        /// <summary>
        /// queueUntil is nullable, so null is an input distinct from any date. initialStatus is an
        /// int of the same kind that GetJobStatus returns.
        /// </summary>
        public abstract void QueueJob(string connectionString, Guid jobId, Guid userGuid, DateTime dateStarted, Guid projectGroupGuid, Guid logGuid, Guid jobDefinitionGuid, int initialStatus, DateTime? queueUntil);

        /// <summary>
        /// Creation takes dateCreated in addition to the fields that UpdateJobDefinition takes;
        /// both carry the definition as a string, a watch folder, a data source Guid and an int
        /// deleteAfterDays.
        /// </summary>
        public abstract void CreateJobDefinition(string connectionString, Guid jobDefinitionId, string name, 
            bool isEnabled, Guid ownerGuid, DateTime dateCreated, System.DateTime dateModified, 
            string jobDefinition, DateTime nextRunDate, string watchFolder,
            Guid dataSourceGuid, int deleteAfterDays);

        public abstract DbDataReader GetQueue(string connectionString, Guid businessUnitGuid, DateTime startDate, DateTime finishDate, int currentStatus);

        /// <summary>
        /// Overload by job definition Guid; the five-argument form filters by business unit, a date
        /// range and an int status instead.
        /// </summary>
        public abstract DbDataReader GetQueue(string connectionString, Guid jobDefinitionId);

        /// <summary>
        /// The current time is passed in as utcNow rather than read inside the implementation, so
        /// the caller decides which instant counts as now.
        /// </summary>
        public abstract DbDataReader GetQueued(string connectionString, System.DateTime utcNow);

        public abstract DbDataReader GetQueuedJob(string connectionString, Guid jobId);

        public abstract void DeleteJobDefinition(string connectionString, Guid jobDefinitionId);

        public abstract void UpdateJobDefinition(string connectionString, Guid jobDefinitionId, 
            string name, bool isEnabled, Guid ownerGuid, DateTime dateModified, 
            string jobDefinition, DateTime nextRunDate, string watchFolder,
            Guid dataSourceGuid, int deleteAfterDays);

        public abstract DbDataReader GetJobsDue(string connectionString, DateTime fromDate);

        public abstract void UpdateQueuedJob(string connectionString, Guid jobId, 
            DateTime dateStarted, int status,
            Guid logGuid, Guid jobDefinitionGuid);

        /// <summary>
        /// Takes both the last run date and the next run date, so the caller computes the next run
        /// before making the call.
        /// </summary>
        public abstract void UpdateJobDefinitionNextRun(string connectionString, Guid jobDefinitionId, DateTime lastRunDate, DateTime runDate);

        public abstract void SetQueueStatus(string connectionString, int newState, Guid jobId);

        #endregion

        #region Project Logs
        public abstract DbDataReader GetProjectLog(string connectionString, Guid logGuid);
        /// <summary>
        /// GetProjectLog reads one log by log Guid, while this member takes a run Guid and returns
        /// a reader.
        /// </summary>
        public abstract DbDataReader GetProjectLogs(string connectionString, Guid runId);

        /// <summary>
        /// The insert is awaited. Coordinates and login time are nullable, and completionState is
        /// an int.
        /// </summary>
        public abstract Task InsertProjectLogAsync(string connectionString, Guid logGuid, Guid projectGroupGuid, 
            System.DateTime startTime, Guid userGuid, string answerFile, bool updateRecent, 
            Guid actionListStateId, Guid runID, DateTime? loginTimeUtc, decimal? latitude, decimal? longitude, 
            int completionState);

        /// <summary>
        /// The answer file arrives twice, as an XmlReader and as an encrypted Stream. Both belong
        /// to the caller, who must keep them open until the returned Task completes.
        /// </summary>
        public abstract Task UpdateProjectLogAsync(string connectionString, Guid logGuid,
            XmlReader unencryptedAnswerFile, Guid lastPageGuid, Guid actionListStateId,
            System.IO.Stream encryptedAnswerFile, decimal? latitude, decimal? longitude);

        public abstract void CompleteProjectLog(string connectionString, Guid logGuid, string messageXml, bool updateRecent, bool isWorkflowState, Guid? runId, decimal? latitude, decimal? longitude);

        public abstract bool HasTaskCompleted(string connectionString, Guid actionListStateId);

        /// <summary>
        /// Returns object, so the caller must cast and check for null; the signature fixes no type.
        /// GetTransactionLog and GetTenantLogoBinary return object in the same way.
        /// </summary>
        public abstract object GetLastUnfinishedProjectLog(string connectionString, Guid userGuid);

        public abstract void ClearUnfinishedProjectLog(string connectionString, Guid userGuid);

        public abstract DbDataReader GetAllProjectLogs(string connectionString, Guid businessUnitGuid);

        public abstract void InsertAnalyticsInteractionLog(string connectionString, Guid logGuid, 
            string controlID, string eventType, DateTime focusTimeUtc, DateTime blurTimeUtc, string pageTitle);

        /// <summary>
        /// The single-row insert takes its fields as arguments, but this bulk form takes a
        /// DataTable whose column schema is not fixed by the signature; its columns must line up
        /// with what the implementation writes.
        /// </summary>
        public abstract void InsertBulkAnalyticsInteractionLog(string connectionString, DataTable table);
        #endregion

        #region Usage Data

        public abstract DataTable GetUsageDataMostRunTemplates(string connectionString, DateTime startDate, DateTime finishDate, Guid businessUnitGuid);

        public abstract DataTable GetUsageDataTimeTaken(string connectionString, DateTime startDate, DateTime finishDate, Guid businessUnitGuid);

        public abstract DataTable GetUsageDataTopUsers(string connectionString, DateTime startDate, DateTime finishDate, Guid businessUnitGuid);


        /// <summary>
        /// Unlike the business-unit-scoped usage members above, this takes an int project id and an
        /// includeText flag.
        /// </summary>
        public abstract DataTable GetResponses(string connectionString, DateTime startDate, DateTime finishDate, int projectId, bool includeText);

        public abstract DataTable GetResults(string connectionString, DateTime startDate, DateTime finishDate, int projectId);

        #endregion

        #region Permission Methods

        public abstract DbDataReader GetPermissions(string connectionString);

        public abstract DbDataReader GetRolePermissions(string connectionString, Guid roleGuid);
        public abstract DbDataReader GetRolePermissionList(string connectionString, Guid roleGuid);

        /// <summary>
        /// Update and delete take the same role Guid and permission Guid in the same order.
        /// </summary>
        public abstract void UpdateRolePermission(string connectionString, Guid roleGuid, Guid permissionGuid);

        public abstract void DeleteRolePermission(string connectionString, Guid roleGuid, Guid permissionGuid);

        #endregion

        #region Folders

        public abstract DbDataReader GetFolder(string connectionString, Guid folderGuid);

        public abstract DbDataReader GetFolders(string connectionString, Guid businessUnitGuid);

        /// <summary>
        /// folderGuid is passed by ref here and in UpdateFolderGroup, so the caller reads the
        /// possibly reassigned value after each call.
        /// </summary>
        public abstract void UpdateFolder(string connectionString, ref Guid folderGuid, string name, Guid businessUnitGuid);

        public abstract void DeleteFolder(string connectionString, Guid folderGuid);

        public abstract DbDataReader GetFolderGroups(string connectionString, Guid folderGuid);

        public abstract void UpdateFolderGroup(string connectionString, ref Guid folderGuid, Guid groupGuid);

        public abstract void DeleteFolderGroup(string connectionString, Guid folderGuid, Guid groupGuid);

        public abstract DbDataReader GetContentFolderGroups(string connectionString, Guid folderGuid);

        #endregion

        #region License

        public abstract int GetLicenseHolderCount(string connectionString, Guid businessUnitGuid, string licenseHolder);

        public abstract void SaveLicenseFile(string connectionString, Guid businessUnitGuid, 
            Byte[] encryptedLicense);
        /// <summary>
        /// Returns the license bytes directly rather than a reader. SaveLicenseFile takes only an
        /// encrypted byte array, so bytes go in and come out without a plain form.
        /// </summary>
        public abstract Byte[] GetLicenseFile(string connectionString, Guid businessUnitGuid);
        #endregion

        #region Global Options

        public abstract DbDataReader GetGlobalOption(string connectionString, string optionCode, Guid businessUnitGuid);

        /// <summary>
        /// The value is always a string, so numeric or boolean options are converted by the caller;
        /// each option is keyed by option code and business unit Guid.
        /// </summary>
        public abstract void UpdateGlobalOption(string connectionString, string optionCode, string value, Guid businessUnitGuid);
        #endregion

        #region Recurrence Pattern

        /// <summary>
        /// startDate and repeatUntil are non-nullable DateTimes and repeatCount is an int, so an
        /// open-ended pattern has to be encoded as some concrete value. The BY rule parts are all
        /// plain strings.
        /// </summary>
        public abstract void UpdateRecurrencePattern(string connectionString, Guid recurrencePatternId, Guid jobDefinitionId,
              string frequency, DateTime startDate, DateTime repeatUntil, int repeatCount,
              int interval, string byDay, string byMonthDay, string byYearDay,
              string byWeekNo, string byMonth, int bySetPosition, string weekStart, string timezone);

        public abstract DbDataReader GetRecurrencePattern(string connectionString, Guid recurrencePatternId);

        public abstract DbDataReader GetRecurrencePatterns(string connectionString, Guid jobDefinitionId);

        public abstract void DeleteRecurrencePatternByJobId(string connectionString, Guid jobDefinitionId);

        /// <summary>
        /// Recurrence patterns can be removed by job definition Guid, as in
        /// DeleteRecurrencePatternByJobId, or by pattern Guid, as here; both are Guids, so mixing
        /// them up compiles.
        /// </summary>
        public abstract void DeleteRecurrenceById(string connectionString, Guid recurrencePatternId);
        #endregion

        #region Business Units

        public abstract DbDataReader GetBusinessUnits(string connectionString);
        public abstract DbDataReader GetBusinessUnit(string connectionString, Guid id);
        public abstract DbDataReader GetTenancy(string connectionString, Guid id);

        public abstract Guid GetBusinessUnitForUser(string connectionString, Guid userGuid);

        public abstract DbDataReader IdentifyBusinessUnit(string connectionString, int id);
        /// <summary>
        /// Overload by url string; the other form takes an int id, and the argument type alone
        /// decides which runs.
        /// </summary>
        public abstract DbDataReader IdentifyBusinessUnit(string connectionString, string url);

        /// <summary>
        /// One call carries every business unit setting, including the SAML options, tenantKey
        /// bytes and EULA text, with no partial form.
        /// </summary>
        public abstract void UpdateBusinessUnit(string connectionString, Guid businessUnitGuid, string name, string defaultCulture, string defaultLanguage, string defaultTimezone, bool samlEnabled, string samlCertificate, int samlCertificateType, bool samlCreateUsers, string samlIssuer, string samlLoginUrl, string samlLogoutUrl, string samlManageEntityId, string samlProduceEntityId, string samlLastLoginFail, bool samlLog, byte[] tenantKey, string eula, bool enforceEula, DateTime tenancyKeyDateUtc);

        /// <summary>
        /// Retrieves a Tenant's Logo Binary
        /// </summary>
        /// <param name="connectionString">The database connection string for the tenant.</param>
        /// <param name="id">The Business Unit Guid</param>
        /// <returns>object</returns>
        public abstract object GetTenantLogoBinary(string connectionString, Guid id);

        public abstract void ResetEulaAcceptance(string connectionString, Guid businessUnitGuid);

        public abstract void ResetTenancyKeyDateTime(string connectionString, Guid businessUnitGuid, DateTime tenancyKeyDateTimeUtc);

        public abstract void IncrementTracker(string connectionString, Guid businessUnitGuid);
        #endregion

        #region Log Methods
        public abstract void LogEvent(string connectionString, DateTime eventTime, string message, int level);

        /// <summary>
        /// timeTaken is a double with no unit in the signature. The encrypted checksum and business
        /// unit Guid also appear in InsertEscalationLog and InsertEmailLog.
        /// </summary>
        public abstract void InsertActionLog(string connectionString, Guid actionTypeId, Guid logGuid, 
            Guid userGuid, double timeTaken, int actionResult, Byte[] encryptedChecksum, Guid businessUnitGuid);

        public abstract object GetTransactionLog(string connectionString, Guid businessUnitGuid);

        /// <summary>
        /// The action, submission, document, escalation and email log readers all take a start
        /// DateTime and a business unit Guid, in that order.
        /// </summary>
        public abstract DbDataReader GetActionLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid);

        /// <summary>
        /// The transaction log is saved as a byte array but read back through GetTransactionLog as
        /// object, so the caller casts it.
        /// </summary>
        public abstract void SaveTransactionLog(string connectionString, Guid businessUnitGuid, Byte[] transactionLog);

        public abstract DbDataReader GetSubmissionLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid);

        public abstract DbDataReader GetDocumentLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid);

        public abstract void InsertEscalationLog(string connectionString, Guid escalationTypeId, Guid currentStateGuid,
            double timeTaken, Byte[] encryptedChecksum, Guid businessUnitGuid, Guid projectGuid);

        public abstract DbDataReader GetEscalationLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid);

        public abstract void InsertEmailLog(string connectionString, string emailType, Guid id, int numAddressees,
            Byte[] encryptedChecksum, Guid businessUnitGuid, Guid projectGuid);

        public abstract DbDataReader GetEmailLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid);

        #endregion

        #region Database Management

        public abstract string GetVersion(string connectionString);

        /// <summary>
        /// Takes the whole script as one string and returns a string.
        /// </summary>
        public abstract string ExecuteSQLScript(string connectionString, string script);

        public abstract void CleanUp(string connectionString, bool hasAnyTransactionalLicense);

        public abstract bool IsBlankDb(string connectionString);

        public abstract void ConfirmDboPermissions(string connectionString);

        /// <summary>
        /// Takes two connection strings, dboConnectionString first. Both are plain strings, so
        /// swapping them compiles.
        /// </summary>
        public abstract void AssignExecutorReaderWriter(string dboConnectionString, string connectionString);

        #endregion

        #region Data Reader Methods

        /// <summary>
        /// The only member without a connection string: it works on a reader already obtained from
        /// another member. The reader must be positioned on a row by a successful Read, and
        /// columnIndex is a zero-based ordinal, as in every DbDataReader getter.
        /// </summary>
        public abstract XmlReader GetXmlReader(DbDataReader source, int columnIndex);

        #endregion

        #region Custom Questions

        public abstract DbDataReader GetCustomQuestionTypes(string connectionString);

        /// <summary>
        /// Two icon byte arrays are passed alongside the moduleId, and the Guid plus description
        /// pairing matches the other Register members.
        /// </summary>
        public abstract void RegisterCustomQuestionType(string connectionString, Guid id, string description, Byte[] icon16x16Png, Byte[] icon48x48Png, string moduleId);

        public abstract DbDataReader GetCustomQuestionInputTypes(string connectionString, Guid customQuestionId);

        public abstract DbDataReader GetCustomQuestionOutputTypes(string connectionString, Guid customQuestionId);

        public abstract void RegisterCustomQuestionInput(string connectionString,
            Guid customQuestionTypeId, Guid inputId, string description, int elementLimit, bool required, bool isKeyValue);

        /// <summary>
        /// Inputs and outputs are both registered per custom question type Guid. The output takes
        /// an int outputType, while the input takes elementLimit and two flags.
        /// </summary>
        public abstract void RegisterCustomQuestionOutput(string connectionString, 
            Guid customQuestionTypeId, Guid outputId, string name, int outputType);

        #endregion

        #region Assets

        /// <summary>
        /// The asset arrives both as a byte array and as an encrypted Stream with an int length.
        /// The stream must stay readable for the duration of the call.
        /// </summary>
        public abstract void StoreAsset(string connectionString, Byte[] data, Guid businessUnitGuid, string id, Guid runID, 
            Stream encryptedAsset, int assetLength);

        /// <summary>
        /// Looks up by the same string id that StoreAsset receives.
        /// </summary>
        public abstract DbDataReader GetAsset(string connectionString, string id);

        public abstract DbDataReader AssetsForRunID(string connectionString, Guid businessUnitGuid, Guid runID);

        /// <summary>
        /// Takes the old and the new run Guid, both plain Guids, so argument order matters and a
        /// swap still compiles.
        /// </summary>
        public abstract void AssetNewRunID(string connectionString, Guid oldRunID, Guid newRunID);

        public abstract DbDataReader GetAllAssets(string connectionString, Guid businessUnitGuid, bool encryptedOnly);

        #endregion

        #region Audit

        public abstract Task AuditLogAsync(string connectionString, DateTime dateCreatedUtc, string ipAddress, string logEvent, Guid userGuid, string userName,
            string extraDetails);
        #endregion Audit

        #region Analytics Device Log

        /// <summary>
        /// The async insert and the synchronous update below take the same device fields, except
        /// that the update lacks dateCreatedUtc. userGuid and loginTimeUtc appear in both, and
        /// GetAnalyticsDeviceLogRecord takes only those two.
        /// </summary>
        public abstract Task AnalyticsDeviceLogAsync(string connectionString, DateTime dateCreatedUtc, string ipAddress, string os, int? osVersionMajor,
            decimal? osVersionMinor, string city, string country, string countryCode, string region, string regionCode, string postalCode, string timeZone,
            string browser, int? browserVersionMajor, decimal? browserVersionMinor, string device, string model, string platform, decimal? latitude, decimal? longitude,
            string languages, Guid userGuid, DateTime loginTimeUtc, string locationAccuracy);

        public abstract void UpdateAnalyticsDeviceLog(string connectionString, string ipAddress, string os, int? osVersionMajor,
            decimal? osVersionMinor, string city, string country, string countryCode, string region, string regionCode, string postalCode, string timeZone,
            string browser, int? browserVersionMajor, decimal? browserVersionMinor, string device, string model, string platform, decimal? latitude, decimal? longitude,
            string languages, Guid userGuid, DateTime loginTimeUtc, string locationAccuracy);

        public abstract DbDataReader GetAnalyticsDeviceLogRecord(string connectionString, Guid userGuid, DateTime loginTimeUtc);

        #endregion Analytics Device Log

        #region Sync Methods

        /// <summary>
        /// runID is nullable, so a sync log entry can be written without a run.
        /// </summary>
        public abstract void InsertSyncLog(string connectionString, DateTime dateTimeUtc, Guid receivedGuid, int receivedType,
            Guid userGuid, string messages, Guid? runID);

        #endregion

        #region Environment Sync Methods
        public abstract DbDataReader GetContentLibraryDependencies(string connectionString, Guid businessUnitGuid);
        public abstract DbDataReader GetDataSourceDependencies(string connectionString, Guid businessUnitGuid);
        /// <summary>
        /// Takes an int id as well as a ref Guid, and fewer settings than UpdateProjectGroup. The
        /// Guid may be reassigned, so read it back after the call.
        /// </summary>
        public abstract void SyncProjectGroup(string connectionString, int projectGroupId, ref Guid projectGroupGuid, string helpText, bool allowPreview, string finishText, string postGenerateText, bool updateDocumentFields, bool enforceValidation, bool hideNavigationPane, bool enforceAvailabilityPeriod, DateTime? publishStartDate, DateTime? publishFinishDate, Guid contentGuid, Guid? layoutGuid, string contentVersion, string layoutVersion, Guid folderGuid, bool showFormActivity, bool matchProjectVersion);
        public abstract void UpdateCategorySync(string connectionString, Guid businessUnitGuid, int categoryId, string name);
        public abstract void UpdateContentLibraryDependency(string connectionString, Guid templateGuid, string templateVersion, Guid contentObjectGuid);
        public abstract void UpdateDataSourceDependency(string connectionString, Guid templateGuid, string templateVersion, Guid dataObjectGuid);
        /// <summary>
        /// The definition arrives both as a string and as encrypted bytes, and featureFlags is an
        /// int. The version sync below takes the same definition pair for one template version.
        /// </summary>
        public abstract void UpdateProjectSync(string connectionString, int templateID, string name, int templateTypeId, Guid templateGuid, string version, DateTime? importDate, string helptext, Guid businessUnitGuid, Guid? supplierGuid, string projectDefinition, DateTime? modifiedDate, Guid? modifiedBy, string comment, Guid? lockedBy, bool isMajorVersion, int featureFlags, byte[] encryptedProjectDefinition);
        public abstract void UpdateProjectVersionSync(string connectionString, string templateVersion, Guid templateGuid, DateTime? modifiedDate, Guid? modifiedBy, string projectDefinition, string comment, bool isMajorVersion, int featureFlags, byte[] encryptedProjectDefinition);
        /// <summary>
        /// formatTypeId is a string here, unlike the int formatTypeId used by the group output
        /// members.
        /// </summary>
        public abstract void UpdateTemplateFileVersionSync(string connectionString, Guid templateGuid, Guid fileGuid, byte[] binary, string version, string formatTypeId);
        public abstract void UpdateUnknownUser(string connectionString, Guid userGuid, string username, Guid businessUnitGuid, string firstName, string lastName, string email, int userID);
        public abstract Guid WorkflowUserByTaskListStateGuid(string connectionString, Guid taskListStateId);
        #endregion

        #region SignOff Methods
        /// <summary>
        /// Sign-offs and data service credentials are keyed by int ids rather than Guids.
        /// </summary>
        public abstract DbDataReader GetSignOff(string connectionString, int signOffId);
        public abstract DbDataReader GetSignOffs(string connectionString, int userId);
        public abstract void UpdateSignOff(string connectionString, int signOffId, int userId, string name, string otherDetail);
        public abstract void DeleteSignOff(string connectionString, int signOffId);
        public abstract DbDataReader GetDataServiceCredentials(string connectionString, int userId);
        #endregion

        #region SchemaField Methods

        public abstract DbDataReader GetSchemaFields(string connectionString, Guid dataObject);
        /// <summary>
        /// Schema fields are addressed by data object Guid and name, the same scheme used by key
        /// and display fields.
        /// </summary>
        public abstract void UpdateSchemaField(string connectionString, Guid dataObjectGuid, string name);
        public abstract void DeleteSchemaField(string connectionString, Guid dataObjectGuid, string name);
        #endregion

        #region TemplateEdit Methods
        public abstract DbDataReader GetTemplateEdit(string connectionString, Guid id);
        public abstract void DeleteTemplateEdit(string connectionString, Guid id);

        public abstract void UpdateTemplateEdit(string connectionString, Guid id, Guid userGuid, System.DateTime dateModified, 
            System.DateTime dateCreated, int templateFormatType);

        public abstract void UpdateTemplateEditBinary(string connectionString, Guid id, Byte[] bytes);

        /// <summary>
        /// The reader comes inside a Task; await it, then dispose the reader when done.
        /// </summary>
        public abstract Task<DbDataReader> GetTemplateEditSequentialAsync(string connectionString, Guid id);

        /// <summary>
        /// Takes the project, file and template edit Guids together, so the edit Guid passed here
        /// is the one that UpdateTemplateEditBinary and UpdateBinaryFromEdit later refer to.
        /// </summary>
        public abstract void PrepareTemplateForEdit(string connectionString, Guid projectGuid, Guid fileGuid,
                                                    Guid templateEditGuid, Guid userGuid, DateTime dateCreated,
                                                    int formatType);

        public abstract DbDataReader GetTemplateEditModifiedDates(string connectionString, Guid templateEditGuid);
        #endregion

        #region Workflow Methods

        public abstract DbDataReader GetPendingWorkflowById(string connectionString, Guid pendingWorkflowTransitionId);

        /// <summary>
        /// Deletes by action list state Guid, while GetPendingWorkflowById reads by pending
        /// transition Guid; both are plain Guids.
        /// </summary>
        public abstract void DeletePendingWorkflow(string connectionString, Guid actionListStateId);
        #endregion

        #region PendingWorkflowTransitionAnswer Methods
        public abstract void UpdatePendingWorkflow(string connectionString, Guid pendingWorkflowTransitionId, Guid taskListStateId, Guid businessUnitGuid, Guid stateId, bool allowCommenting, Guid userGuid);

        /// <summary>
        /// Answers are written per pending transition Guid with a reference string and a value
        /// string, the same Guid that UpdatePendingWorkflow takes first.
        /// </summary>
        public abstract void UpdatePendingWorkflowAnswersToUpdate(string connectionString,
            Guid pendingWorkflowTransitionId, string answerReference, string answerValue);
        #endregion
    }
}
