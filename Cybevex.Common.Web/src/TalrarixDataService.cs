/*
 * Implements IDataService by handing each request to the matching static controller class. Custom
 * fields, data services, data objects and key fields are read through a shared MemoryCache. Each
 * of these four is kept under a string key built from its Guids plus a two-letter suffix, and is
 * loaded from the controller on a miss. Most other methods pass their arguments straight through.
 * A few combine calls: a user Guid is turned into an id, a content item is fetched before its
 * text, and project definitions are fetched again with DateTime.MaxValue when the dated lookup
 * returns null.
 */
using Cybevex.Controller;
using Cybevex.Library;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Runtime.Caching;
using System.Threading.Tasks;
using ContentItem = Cybevex.Model.ContentItem;

namespace Cybevex.Common.Web
{
    public class TalrarixDataService : IDataService
    {
        /// <summary>
        /// MemoryCache.Default is one cache for the whole process, so every instance of this class
        /// shares these entries. The suffixes "CF", "DS", "DO" and "KF" on the keys keep the four
        /// kinds of entry apart.
        /// </summary>
        ObjectCache m_Cache = MemoryCache.Default;

        public CustomFieldCollection GetCustomFields(CustomFieldLocation location, Guid businessUnitGuid)
        {
            // The key is the business unit Guid string, then the location enum's integer value,
            // then "CF". For example, a location whose value is 3 gives "<guid>3CF". A null read
            // means the key is absent or its entry has expired.
            CustomFieldCollection ret = (CustomFieldCollection)(m_Cache[businessUnitGuid.ToString() + ((int)location).ToString() + "CF"]);
            if (ret == null)
            {
                // Value does not exist in cache
                ret = CustomFieldController.GetCustomFields(location, businessUnitGuid);
                // A sliding expiration of five seconds drops the entry once five seconds pass
                // without a read. Each cache hit restarts the window, so an entry that is read
                // often stays cached.
                CacheItemPolicy policy = new CacheItemPolicy();
                policy.SlidingExpiration = new TimeSpan(0, 0, 5);
                m_Cache.Set(businessUnitGuid.ToString() + ((int)location).ToString() + "CF", ret, policy);
            }

            return ret;        
        }

        public DataService GetDataService(Guid dataServiceGuid, Guid businessUnitGuid)
        {
            // Keyed on the data service Guid and the business unit Guid, so each unit's entry is
            // loaded with that unit's own tenant key.
            DataService ret = (DataService)(m_Cache[dataServiceGuid.ToString() + businessUnitGuid.ToString() + "DS"]);
            // Unlike GetDataObject, a data service that cannot be found is not reported as null.
            // The method throws, so callers must expect an exception for an unknown Guid.
            if (ret == null)
            {
                // Value does not exist in cache
                ret = DataServiceController.GetDataService(dataServiceGuid, GetTenantKey(businessUnitGuid));
                if (ret != null)
                {
                    CacheItemPolicy policy = new CacheItemPolicy();
                    policy.SlidingExpiration = new TimeSpan(0, 0, 5);
                    m_Cache.Set(dataServiceGuid.ToString() + businessUnitGuid.ToString() + "DS", ret, policy);
                }
                else
                {
                    throw new Exception("Cannot find datasource with ID " + dataServiceGuid.ToString());
                }
            }

            return ret;
        }

        /// <summary>
        /// Also used by GetDataService on each cache miss. The key is not cached here, so every
        /// call reaches BusinessUnitController.
        /// </summary>
        public byte[] GetTenantKey(Guid businessUnitGuid)
        {
            return BusinessUnitController.GetTenantKey(businessUnitGuid);
        }

        public DataObject GetDataObject(Guid dataObjectGuid)
        {
            DataObject ret = (DataObject)(m_Cache[dataObjectGuid.ToString() + "DO"]);
            if (ret == null)
            {
                // Value does not exist in cache
                ret = DataObjectController.GetDataObject(dataObjectGuid);
                // A missing data object returns null and nothing is cached, so the next call for
                // the same Guid queries the controller again.
                if (ret == null)
                {
                    return null;
                }
                CacheItemPolicy policy = new CacheItemPolicy();
                policy.SlidingExpiration = new TimeSpan(0, 0, 5);
                m_Cache.Set(dataObjectGuid.ToString() + "DO", ret, policy);
            }

            return ret;      
        }

        public List<KeyField> GetKeyFields(Guid dataObjectGuid)
        {
            // GetDataObject caches under the same Guid with "DO", while this method uses "KF". The
            // object and its key field list are therefore separate entries that expire
            // independently.
            List<KeyField> ret = (List<KeyField>)(m_Cache[dataObjectGuid.ToString() + "KF"]);
            if (ret == null)
            {
                // Value does not exist in cache
                ret = KeyFieldController.GetKeyFields(dataObjectGuid);
                CacheItemPolicy policy = new CacheItemPolicy();
                policy.SlidingExpiration = new TimeSpan(0, 0, 5);
                m_Cache.Set(dataObjectGuid.ToString() + "KF", ret, policy);
            }

            return ret;
        }

        public UserCollection GetUsers(Guid businessUnitGuid, string searchUserName)
        {
            return UserController.GetUsers(businessUnitGuid, searchUserName);
        }

        public GroupCollection GetGroups(Guid businessUnitGuid, string groupname)
        {
            return GroupController.GetGroups(businessUnitGuid);
        }

        public bool ConfirmUniqueContentName(Guid businessUnitGuid, Guid contentItemGuid, string name)
        {
            return ContentItemController.ConfirmUniqueName(businessUnitGuid, contentItemGuid, name);
        }

        public AddressBookItem GetUserAddress(int userId)
        {
            return AddressController.GetUserAddress(userId);
        }

        public AddressBookItem GetUserAddress(Guid userGuid)
        {
            // The return value of TryGuidToId is not checked. userId stays -1 unless the call
            // assigns it, and that value is then passed to the int overload.
            int userId = -1;
            UserController.TryGuidToId(userGuid, ref userId);
            return GetUserAddress(userId);
        }

        public AddressBookItem GetUserGroupAddress(int userGroupId)
        {
            return AddressController.GetUserGroupAddress(userGroupId);
        }

        public string GetUserName(int userId)
        {
            return UserController.GetUser(userId).Username;
        }

        public string GetUserName(Guid userGuid)
        {
            return UserController.GetUser(userGuid).Username;
        }

        public ContentItem GetContentItem(Guid contentItemGuid)
        {
            return ContentItemController.GetContentItem(contentItemGuid, true);
        }

        public ProjectGroup GetProjectGroup(Guid projectGroupGuid)
        {
            return ProjectGroupController.GetProjectGroup(projectGroupGuid, false, null);
        }

        public Stream GetDocumentStream(Guid userGuid, Guid documentId, string extension, Guid jobGuid)
        {
            // nodeID is needed only because the controller takes it by ref. Whatever value the
            // controller writes back is discarded.
            int nodeID = 0;
            return DocumentController.GetStream(userGuid, documentId, extension, jobGuid, ref nodeID);
        }

        public Task<Stream> GetDocumentStreamAsync(Guid userGuid, Guid documentId, string extension, Guid jobGuid)
        {
            return DocumentController.GetStreamAsync(userGuid, documentId, extension, jobGuid);
        }

        public void UpdateDocumentBinary(Guid userGuid, Guid documentId, string extension, byte[] documentBinary, Guid jobGuid)
        {
            DocumentController.Update(documentId, extension, userGuid, documentBinary, jobGuid);
        }

        public Task UpdateDocumentBinaryAsync(Guid userGuid, Guid documentId, string extension, Stream documentBinary, Guid jobGuid)
        {
            return DocumentController.UpdateAsync(documentId, extension, userGuid, documentBinary, jobGuid);
        }

        public void GetUserTimezone(Guid userGuid, ref TimeZoneInfo localTimezone, ref TimeZoneInfo systemTimezone)
        {
            UserController.GetUserTimezone(userGuid, ref localTimezone, ref systemTimezone);
        }

        public List<XDocumentVersion> GetProjectDefinitionsByGroup(Guid projectGroupGuid, byte[] tenantKey, DateTime publishedBy)
        {
            // Only a null result causes the second query, which uses DateTime.MaxValue in place of
            // publishedBy. An empty list is not null, so it is returned as it is without a retry.
            List<XDocumentVersion> lst = ProjectController.GetProjectDefinitionsByGroup(projectGroupGuid, tenantKey, publishedBy);
            if (lst != null)
            {
                return lst;
            }
            return ProjectController.GetProjectDefinitionsByGroup(projectGroupGuid, tenantKey, DateTime.MaxValue);
        }

        public XDocumentVersion GetProjectDefinitionByDate(Guid projectGroupGuid, Guid projectGuid, byte[] tenantKey, DateTime publishedBy)
        {
            // Same fallback as GetProjectDefinitionsByGroup. A null definition for publishedBy is
            // looked up again with DateTime.MaxValue, and that second result is returned even if
            // it is also null.
            XDocumentVersion lst = ProjectController.GetProjectDefinitionByDate(projectGroupGuid, projectGuid, tenantKey, publishedBy);
            if (lst != null)
            {
                return lst;
            }
            return ProjectController.GetProjectDefinitionByDate(projectGroupGuid, projectGuid, tenantKey, DateTime.MaxValue);
        }

        public KeyValuePair<int, Guid> GetDefaultGroup(Guid userGuid)
        {
            return UserController.GetDefaultGroup(userGuid);
        }

        public GroupOutputCollection GetGroupOutput(Guid projectGroupGuid)
        {
            return GroupOutputController.GetGroupOutput(projectGroupGuid);
        }

        public byte[] CombineImages(string foreground, string background)
        {
            // The controller receives a three-element array in this order: foreground, background,
            // then the literal "true".
            return GeneralFunctions.CombineImages(new string[] { foreground, background, "true" });
        }

        public Tuple<int, int> GetImageSize(string base64String)
        {
            Tuple<int, int> ret;
            // The base64 text is decoded into bytes and wrapped in a MemoryStream for
            // System.Drawing to read. Text that is not valid base64 makes Convert.FromBase64String
            // throw a FormatException. Bytes that are not a readable image make Image.FromStream
            // throw an ArgumentException.
            using (MemoryStream stream = new MemoryStream(Convert.FromBase64String((base64String))))
            {
                Image image = Image.FromStream(stream);
                // Item1 holds the width and Item2 the height, both in pixels.
                ret = new Tuple<int, int>(image.Width, image.Height);
            }
            return ret;
        } 

        public string GetContentItemText(Guid contentItemGuid, DateTime publishedBy)
        {
            // Goes through GetContentItem, so the item is fetched with the same true flag as that
            // method. A missing item returns null before LibraryService is called.
            ContentItem ci = GetContentItem(contentItemGuid);
            if (ci == null)
            {
                return null;
            }
            // The library text is looked up by the item's provider name and its Guid as a string,
            // at the publishedBy date.
            return LibraryService.GetText(ci.ProviderName, ci.ContentItemGuid.ToString(), publishedBy);
        }

        public byte[] GetContentItemBinary(Guid contentItemGuid, Guid businessUnitGuid, DateTime publishedBy)
        {
            return ContentItemController.GetContentItemBinary(contentItemGuid, businessUnitGuid, publishedBy);
        }

        public string GetUserGroupName(int id)
        {
            // The integer id is first mapped to a Guid by IdToGuid, and the group is then fetched
            // by that Guid.
            Group group = GroupController.GetGroup(GroupController.IdToGuid(id));
            if (group == null)
            {
                // A missing group gives an empty string rather than null, so callers can use the
                // result directly.
                return "";
            }

            return group.Name;
        }

        public List<KeyField> GetRequiredKeyFields(Guid dataObjectGuid)
        {
            return KeyFieldController.GetRequiredKeyFields(dataObjectGuid);
        }

        public List<DisplayField> GetDisplayFields(Guid dataObjectGuid)
        {
            return DisplayFieldController.GetDisplayFields(dataObjectGuid);
        }

        public string StoreAsset(Guid businessUnitGuid, byte[] data, Guid runID)
        {
            return AssetStorageController.StoreAsset(businessUnitGuid, data, runID, null);
        }

        public Stream GetAsset(string id, out int length)
        {
            return AssetStorageController.GetAsset(id, out length);
        }

        public bool IsAssetAccessible(string id)
        {
            return true;
        }

        public bool CanLaunchOfflineTask(Guid projectGroupGuid)
        {
            return true;
        }

        public string RoutingOptionValueToString(object routingOptionValue)
        {
            return GeneralFunctions.RoutingOptionValueToString(routingOptionValue);
        }

        public ConnectorSettingsElementTypeCollection GetGlobalSettingsByAttribute(Guid businessUnitGuid, Guid attributeId, byte[] tenantKey)
        {
            return ConnectorSettingsElementTypeController.GetConnectorSettingsElementTypesByElement(businessUnitGuid, attributeId, tenantKey);
        }

        /// <summary>
        /// GetActionInputName, GetEscalationInputName and GetCustomQuestionInputName all resolve
        /// the same way. Each passes its Guid to GetRoutingElementTypeName and returns that type's
        /// Description.
        /// </summary>
        public string GetActionInputName(Guid id)
        {
            return GetRoutingElementTypeName(id);
        }

        public string GetEscalationInputName(Guid id)
        {
            return GetRoutingElementTypeName(id);
        }

        public string GetCustomQuestionInputName(Guid id)
        {
            return GetRoutingElementTypeName(id);
        }

        private string GetRoutingElementTypeName(Guid id)
        {
            // Shared by the three input-name methods above. An unknown Guid yields an empty string
            // instead of null.
            RoutingElementType type = RoutingElementTypeController.GetRoutingElementType(id);
            if (type == null)
            {
                return "";
            }

            return type.Description;
        }

        public bool HasModule(Guid businessUnitGuid, CybevexModule module)
        {
            return LicenseController.HasModule(businessUnitGuid, module);
        }

        public Guid WorkflowSearchUser(string username, string groupRestriction)
        {
            return Guid.Empty;
        }

        public Guid WorkflowSearchGroup(string groupname)
        {
            return Guid.Empty;
        }

        public void DeleteLocalAsset(Guid assetID, Guid runID)
        {
            
        }

        public bool IsConnected()
        {
            return true;
        }
    }
}
