using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Host-supplied data access used by the designer and runtime; every lookup is keyed by a Guid
    /// or integer identifier.
    /// </summary>
    public interface IDataService
    {
        /// <summary>
        /// Get the custom fields in the system.
        /// </summary>
        /// <param name="location"></param>
        /// <param name="businessUnitGuid"></param>
        /// <returns>The custom fields</returns>
        CustomFieldCollection GetCustomFields(CustomFieldLocation location, Guid businessUnitGuid);

        /// <summary>
        /// Get a data object
        /// </summary>
        /// <param name="dataObjectGuid"></param>
        /// <returns>Requested data object</returns>
        DataObject GetDataObject(Guid dataObjectGuid);

        /// <summary>
        /// Get a keys associated with a data object.
        /// </summary>
        /// <param name="dataObjectGuid"></param>
        /// <returns>List of data fields</returns>
        /// <remarks>The key fields</remarks>
        List<KeyField> GetKeyFields(Guid dataObjectGuid);

        /// <summary>
        /// Confirms that a name is unique (compared to the properties ContentName in the ContentForEntity list)
        /// </summary>
        /// <param name="contentItemGuid"></param>
        /// <param name="name"></param>
        /// <param name="businessUnitGuid"></param>
        /// <returns>Whether the name is unique</returns>
        bool ConfirmUniqueContentName(Guid businessUnitGuid, Guid contentItemGuid, string name);

        /// <summary>
        /// Get the email address of a user.
        /// </summary>
        /// <param name="userId"></param>
        /// <returns>The email address</returns>
        AddressBookItem GetUserAddress(int userId);

        /// <summary>
        /// Get a user email address
        /// </summary>
        /// <param name="userGuid"></param>
        /// <returns>The email address</returns>
        AddressBookItem GetUserAddress(Guid userGuid);

        /// <summary>
        /// Get a group email address
        /// </summary>
        /// <param name="userGroupId"></param>
        /// <returns>The email address</returns>
        AddressBookItem GetUserGroupAddress(int userGroupId);

        /// <summary>
        /// Get the name of a user.
        /// </summary>
        /// <param name="id"></param>
        /// <returns>The name as a string</returns>
        string GetUserName(int id);

        /// <summary>
        /// Get the name of a user.
        /// </summary>
        /// <param name="userGuid"></param>
        /// <returns>The name as a string</returns>
        string GetUserName(Guid userGuid);

        /// <summary>
        /// Looks up users within a business unit, narrowed by the given user name.
        /// </summary>
        UserCollection GetUsers(Guid businessUnitGuid, string username);

        /// <summary>
        /// Get list of user groups
        /// </summary>
        GroupCollection GetGroups(Guid businessUnitGuid, string groupname);

        /// <summary>
        /// Gets the name of a user group
        /// </summary>
        /// <param name="id"></param>
        /// <returns>The group name as a string</returns>
        string GetUserGroupName(int id);

        /// <summary>
        /// Gets a library item.
        /// </summary>
        /// <param name="contentItemGuid"></param>
        /// <returns>The content library items needed by the runtime to generate a document</returns>
        Cybevex.Model.ContentItem GetContentItem(Guid contentItemGuid);

        /// <summary>
        /// Get project group
        /// </summary>
        /// <param name="projectGroupGuid"></param>
        ProjectGroup GetProjectGroup(Guid projectGroupGuid);

        /// <summary>
        /// Gets the document stream.
        /// </summary>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="documentId">The document unique identifier.</param>
        /// <param name="extension">The extension.</param>
        /// <param name="jobGuid">The job id.</param>
        /// <returns>
        /// Document content
        /// </returns>
        Stream GetDocumentStream(Guid userGuid, Guid documentId, string extension, Guid jobGuid);

        /// <summary>
        /// Gets the document stream.
        /// </summary>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="documentId">The document unique identifier.</param>
        /// <param name="extension">The extension.</param>
        /// <param name="jobGuid">The job id.</param>
        /// <returns>
        /// Document content
        /// </returns>
        Task<Stream> GetDocumentStreamAsync(Guid userGuid, Guid documentId, string extension, Guid jobGuid);

        /// <summary>
        /// Updates the document.
        /// </summary>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="documentId">The document unique identifier.</param>
        /// <param name="extension">The extension.</param>
        /// <param name="documentBinary">The document binary.</param>
        /// <param name="jobGuid">The job id.</param>
        void UpdateDocumentBinary(Guid userGuid, Guid documentId, string extension, byte[] documentBinary, Guid jobGuid);

        /// <summary>
        /// Updates the document.
        /// </summary>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="documentId">The document unique identifier.</param>
        /// <param name="extension">The extension.</param>
        /// <param name="documentBinary">The document binary.</param>
        /// <param name="jobGuid">The job id.</param>
        Task UpdateDocumentBinaryAsync(Guid userGuid, Guid documentId, string extension, Stream documentBinary, Guid jobGuid);

        /// <summary>
        /// Gets the time zone of user.
        /// </summary>
        /// <param name="userGuid"></param>
        /// <param name="localTimezone"></param>
        /// <param name="systemTimezone"></param>
        void GetUserTimezone(Guid userGuid, ref TimeZoneInfo localTimezone, ref TimeZoneInfo systemTimezone);

        /// <summary>
        /// Returns the project definitions of a group as published up to the given date, using the
        /// tenant key.
        /// </summary>
        List<XDocumentVersion> GetProjectDefinitionsByGroup(Guid projectGroupGuid, byte[] tenantKey, DateTime publishedBy);

        /// <summary>
        /// Gets the project definition for a project based on a cutoff date for version.
        /// </summary>
        /// <param name="projectGroupGuid">The project group identifier.</param>
        /// <param name="projectGuid">The project identifier.</param>
        /// <param name="tenantKey">The tenant key.</param>
        /// <param name="publishedBy">The published by date.</param>
        XDocumentVersion GetProjectDefinitionByDate(Guid projectGroupGuid, Guid projectGuid, byte[] tenantKey, DateTime publishedBy);

        /// <summary>
        /// Returns the default group of the given user
        /// </summary>
        /// <param name="userGuid">Guid of the user in question</param>
        /// <returns>key value pair containing group details</returns>
        KeyValuePair<int, Guid> GetDefaultGroup(Guid userGuid);

        /// <summary>
        /// Gets the group output locations.
        /// </summary>
        /// <param name="projectGroupGuid">The project group unique identifier.</param>
        GroupOutputCollection GetGroupOutput(Guid projectGroupGuid);

        /// <summary>
        /// Gets text content item for project runtime.
        /// </summary>
        /// <param name="contentItemGuid">The content item unique identifier.</param>
        /// <param name="publishedBy">The published data.</param>
        /// <returns>Content item text</returns>
        string GetContentItemText(Guid contentItemGuid, DateTime publishedBy);

        /// <summary>
        /// Gets binary content item for project runtime.
        /// </summary>
        /// <param name="contentItemGuid">The content item unique identifier.</param>
        /// <param name="businessUnitGuid"></param>
        /// <param name="publishedBy">The published data.</param>
        /// <returns>
        /// Content item binary
        /// </returns>
        byte[] GetContentItemBinary(Guid contentItemGuid, Guid businessUnitGuid, DateTime publishedBy);

        /// <summary>
        /// Lays a base64 foreground image over a base64 background image.
        /// </summary>
        byte[] CombineImages(string foreground, string background);

        /// <summary>
        /// Width and height of a base64 image.
        /// </summary>
        Tuple<int, int> GetImageSize(string base64String);

        /// <summary>
        /// Whether the data service can be reached.
        /// </summary>
        bool IsConnected();

        /// <summary>
        /// Gets the required Data Fields
        /// </summary>
        /// <param name="dataObjectGuid">The data object unique identifier.</param>
        /// <returns>
        /// List of data fields
        /// </returns>
        /// <remarks>The required key fields</remarks>
        List<KeyField> GetRequiredKeyFields(Guid dataObjectGuid);

        /// <summary>
        /// Gets the available display Data Fields
        /// </summary>
        /// <param name="dataObjectGuid">The data object unique identifier.</param>
        /// <returns>
        /// List of data fields
        /// </returns>
        /// <remarks>The available display fields</remarks>
        List<DisplayField> GetDisplayFields(Guid dataObjectGuid);

        /// <summary>
        /// Stores a temporary asset. This temporary asset will be removed once the run is completed.
        /// </summary>
        /// <param name="businessUnitGuid"></param>
        /// <param name="data"></param>
        /// <returns>Asset ID</returns>
        string StoreAsset(Guid businessUnitGuid, byte[] data, Guid runID);

        /// <summary>
        /// Releases the asset from local reference. This only affects user supplied assets.
        /// </summary>
        /// <param name="assetID"></param>
        void DeleteLocalAsset(Guid assetID, Guid runID);

        /// <summary>
        /// Retrieves the stream for the given assetID
        /// </summary>
        /// <param name="id">The ID of the asset. This can either be a new temporary GUID ID or an existing content asset ID.</param>
        /// <param name="length">output data parameter</param>
        /// <returns>The content stream</returns>
        Stream GetAsset(string id, out int length);

        /// <summary>
        /// Checks whether the asset with this identifier can be read, before calling GetAsset on
        /// it.
        /// </summary>
        bool IsAssetAccessible(string id);

        /// <summary>
        /// Return false if the user does not have the rights to run an offline task
        /// </summary>
        /// <param name="projectGroupGuid"></param>
        bool CanLaunchOfflineTask(Guid projectGroupGuid);

        /// <summary>
        /// Converts the routing type to the correct value
        /// </summary>
        /// <param name="routingOptionValue"></param>
        string RoutingOptionValueToString(object routingOptionValue);

        /// <summary>
        /// Looks up connector global settings for one attribute, using the tenant key.
        /// </summary>
        ConnectorSettingsElementTypeCollection GetGlobalSettingsByAttribute(Guid businessUnitGuid, Guid attributeId, byte[] tenantKey);
        /// <summary>
        /// Each of these resolves a display name for an input from its identifier.
        /// </summary>
        string GetActionInputName(Guid id);
        /// <summary>
        /// Name lookup for an escalation input.
        /// </summary>
        string GetEscalationInputName(Guid id);
        /// <summary>
        /// Name lookup for a custom question input.
        /// </summary>
        string GetCustomQuestionInputName(Guid id);
        /// <summary>
        /// Returns the tenant key passed to the definition and settings lookups above.
        /// </summary>
        byte[] GetTenantKey(Guid BusinessUnitGuid);

        /// <summary>
        /// Function to return whether a module is currently enabled
        /// </summary>
        /// <param name="businessUnitGuid"></param>
        /// <param name="module"></param>
        bool HasModule(Guid businessUnitGuid, CybevexModule module);
        /// <summary>
        /// Resolves a user name to a user Guid for workflow routing, limited by the group
        /// restriction.
        /// </summary>
        Guid WorkflowSearchUser(string username,string groupRestriction);
        /// <summary>
        /// Resolves a group name to a group Guid for workflow routing.
        /// </summary>
        Guid WorkflowSearchGroup(string groupname);
    }
}
