/*
 * Loads content items from the data service into ContentItem objects, fetches their stored binary
 * or text through LibraryService, and writes item metadata, placeholders and new content versions
 * back. The GetContentItem and GetContentItems overloads narrow down to a few data service calls,
 * and their rows pass through FillContent. GetContentItemBinary and GetContentItemText first load
 * a minimal item and check its business unit before calling the library. UpdatePlaceholders loads,
 * flags and saves an item before storing its placeholders. The version lookups report through out
 * parameters that stay null when no row exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Common;
using Cybevex.Library;
using Cybevex.Dal;
using Cybevex.Model;
using ICSharpCode.SharpZipLib.Zip;
using System.Security.Cryptography;

namespace Cybevex.Controller
{
    public class ContentItemController
    {
        public static ContentItem GetContentItem(Guid id)
        {
            // Passes Guid.Empty as the user and asks for all fields.
            return GetContentItem(id, Guid.Empty, false);
        }

        public static ContentItem GetContentItem(Guid id, bool getMinimalFields)
        {
            return GetContentItem(id, Guid.Empty, getMinimalFields);
        }

        public static byte[] GetContentItemBinary(Guid contentItemGuid, Guid businessUnitGuid, DateTime publishedBy)
        {
            // Starts as an empty array, so an unknown item returns zero bytes, while an item from
            // another business unit returns null.
            byte[] imgArr = { };

            ContentItem item = GetContentItem(contentItemGuid, true);
            if (item != null)
            {
                if (item.BusinessUnitGuid != businessUnitGuid)
                {
                    imgArr = null;
                }
                else
                {
                    if (String.IsNullOrEmpty(publishedBy.ToString())) publishedBy = DateTime.MaxValue;
                    // The provider named on the item is given the item key as a string, its
                    // ReferenceId and the publishedBy value.
                    imgArr = LibraryService.GetData(item.ProviderName, contentItemGuid.ToString(), item.ReferenceId, publishedBy);
                }
            }

            return imgArr;
        }

        public static string GetContentItemText(Guid contentItemGuid, Guid businessUnitGuid, DateTime publishedBy)
        {
            // Text returns null both when the item is missing and when its business unit differs,
            // whereas the binary method returns an empty array for a missing item.
            string txt = null;

            var item = GetContentItem(contentItemGuid, true);
            if (item != null)
            {
                if (item.BusinessUnitGuid != businessUnitGuid)
                {
                    txt = null;
                }
                else
                {
                    if (String.IsNullOrEmpty(publishedBy.ToString())) publishedBy = DateTime.MaxValue;

                    // Unlike GetData above, ReferenceId is not passed to the library here.
                    txt = LibraryService.GetText(item.ProviderName, contentItemGuid.ToString(), publishedBy);
                }
            }

            return txt;
        }

        public static ContentItem GetContentItem(Guid contentItemGuid, Guid userId)
        {
            return GetContentItem(contentItemGuid, userId, false);
        }

        public static ContentItem GetContentItem(Guid contentItemGuid, Guid userId, bool getMinimalFields)
        {
            // Stays null when the reader has no row; only the first row is read.
            ContentItem contentInfo = null;
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItem(DbUtils.Conn(), contentItemGuid, userId, getMinimalFields))
            {
                if (dr.Read())
                {
                    contentInfo = new ContentItem();
                    FillContent(contentInfo, dr);
                }
            }

            return contentInfo;
        }

        public static ContentItemCollection GetContentItems(Guid businessUnitGuid, ApprovalState approvalState)
        {
            var contentCol = new ContentItemCollection();
            // Fixed arguments: name flag false, content type -1, empty name, description and full
            // text, category 0, no folder or user, noFolder false; only approval varies.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItems(DbUtils.Conn(), businessUnitGuid, false, -1, "", "", 0, "", (int)approvalState, Guid.Empty, Guid.Empty, false))
            {
                while (dr.Read())
                {
                    var c = new ContentItem();
                    FillContent(c, dr);
                    contentCol.Add(c);
                }
            }

            return contentCol;
        }

        public static ContentItemCollection GetContentItems(Guid businessUnitGuid, int contentTypeId, string name, string description, int categoryId, string fullText)
        {
            // Restricts to approved items, with no folder or user restriction and noFolder false.
            return GetContentItems(businessUnitGuid, contentTypeId, name, description, categoryId, fullText, ApprovalState.Approved, Guid.Empty, Guid.Empty, false);
        }

        public static ContentItemCollection GetContentItems(Guid businessUnitGuid, int contentTypeId, string name, string description, int categoryId, string fullText, ApprovalState approval, Guid folderGuid, Guid userId, bool noFolder)
        {
            var contentCol = new ContentItemCollection();
            // The full-text term is run through DbUtils.PrepareFullTextString before the query;
            // the other filters pass through unchanged.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItems(DbUtils.Conn(), businessUnitGuid, false, contentTypeId, name, description, categoryId, DbUtils.PrepareFullTextString(fullText), (int)approval, folderGuid, userId, noFolder))
            {
                while (dr.Read())
                {
                    var c = new ContentItem();
                    FillContent(c, dr);
                    c.FolderName = dr["FolderName"].ToString();
                    contentCol.Add(c);
                }
            }

            return contentCol;
        }

        public static ContentItemCollection GetContentItems(Guid businessUnitGuid, string name)
        {
            var contentCol = new ContentItemCollection();
            // Passes true for the second flag and -1 for approval, unlike the approval-filtered
            // overload above.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItems(DbUtils.Conn(), businessUnitGuid, true, -1, name, "", 0, "", -1, Guid.Empty, Guid.Empty, false))
            {
                while (dr.Read())
                {
                    var c = new ContentItem();
                    FillContent(c, dr);
                    contentCol.Add(c);
                }
            }

            return contentCol;
        }

        public static ContentItemCollection GetContentItemsSearch(Guid businessUnitGuid, string searchString, ContentType contentTypeId, Guid contentFolderRestrictionGuid)
        {
            ContentItemCollection contentCol = new ContentItemCollection();
            // The raw search string is always sent. The prepared full-text form is sent only when
            // IsFullTextEnabled reports true, otherwise an empty string, and that check costs one
            // extra query per search.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItemsBySearch(DbUtils.Conn(), businessUnitGuid, searchString, IsFullTextEnabled() ? DbUtils.PrepareFullTextString(searchString) : "", (int)contentTypeId, contentFolderRestrictionGuid))
            {
                while (dr.Read())
                {
                    var c = new ContentItem();
                    FillContent(c, dr);
                    contentCol.Add(c);
                }
            }

            return contentCol;
        }

        /// <summary>
        /// Maps one reader row onto contentItemInfo; the reader must carry every column named here,
        /// including FolderName and ExpiryDate, or the column lookup fails.
        /// </summary>
        private static void FillContent(ContentItem contentItemInfo, DbDataReader dr)
        {
            contentItemInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]);
            contentItemInfo.ContentItemGuid = DbUtils.ToGuid(dr["ContentItem_Guid"]);
            contentItemInfo.ContentTypeId = (ContentType)DbUtils.ToInt(dr["ContentType_Id"]);
            contentItemInfo.Name = dr["NameIdentity"].ToString();
            contentItemInfo.Description = dr["Description"].ToString();
            contentItemInfo.SizeScale = Convert.ToDouble(dr["SizeScale"]);
            contentItemInfo.CategoryId = DbUtils.ToInt(dr["Category"]);
            contentItemInfo.ProviderName = dr["Provider_Name"].ToString();
            contentItemInfo.ReferenceId = dr["Reference_Id"].ToString();
            contentItemInfo.ContentDataGuid = DbUtils.ToGuid(dr["ContentData_Guid"]);
            contentItemInfo.Extension = dr["FileType"].ToString();
            contentItemInfo.ModifiedDateUtc = DbUtils.ToUtcDate(dr["Modified_Date"]);
            contentItemInfo.ModifiedBy = dr["UserName"].ToString();
            contentItemInfo.ModifiedByGuid = DbUtils.ToGuid(dr["Modified_By"]);
            contentItemInfo.Approved = DbUtils.ToInt(dr["Approved"]);
            contentItemInfo.HasUnapprovedRevisions = DbUtils.ToBool(dr["HasUnapprovedRevision"]);
            contentItemInfo.IsIndexed = DbUtils.ToBool(dr["IsIndexed"]);
            contentItemInfo.FolderGuid = DbUtils.ToGuid(dr["FolderGuid"]);
            contentItemInfo.FolderName = dr["FolderName"].ToString();


            // A DBNull expiry becomes DateTime.MaxValue, so ExpiryDate is always set and a missing
            // date reads as the latest possible date.
            if (dr["ExpiryDate"] == DBNull.Value)
            {
                contentItemInfo.ExpiryDate = DateTime.MaxValue;
            }
            else
            {
                contentItemInfo.ExpiryDate = (DateTime)dr["ExpiryDate"];
            }

            // Only when the FileType column is empty and a ReferenceId exists is the extension
            // derived from ReferenceId; any exception leaves it empty.
            if (String.IsNullOrEmpty(contentItemInfo.Extension) && !String.IsNullOrEmpty(contentItemInfo.ReferenceId))
            {
                try
                {
                    contentItemInfo.Extension = Cybevex.Common.Functions.SafeGetExtension(contentItemInfo.ReferenceId);
                }
                catch
                {
                    //Fail silently. if we can't get an extension, we shouldn't really care.
                }
            }
        }

        public static List<PlaceholderReference> GetContentItemPlaceholders(Guid contentItemGuid)
        {
            // The data service sets result through ref; when it comes back false, null is returned
            // instead of an empty list, so callers can tell that case apart from an item with no
            // placeholders.
            bool result = false;
            var placeholders = new List<PlaceholderReference>();
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItemPlaceholders(DbUtils.Conn(), contentItemGuid, ref result))
            {
                if (!result) return null;
                while (dr.Read())
                {
                    placeholders.Add(new PlaceholderReference
                    {
                        Name = dr["PlaceholderName"].ToString(),
                        Type = (PlaceholderType)DbUtils.ToInt(dr["TypeId"])

                    });
                }
            }

            return placeholders;
        }

        public static void Update(ContentItem contentItemInfo)
        {
            // SizeScale is a double on the model but is sent through Convert.ToInt32, which rounds
            // to the nearest even integer: 2.5 becomes 2 and 3.5 becomes 4.
            Cybevex.Dal.DataService.Instance().UpdateContentItem(DbUtils.Conn(),
                contentItemInfo.ContentItemGuid,
                contentItemInfo.Description,
                contentItemInfo.Name,
                (int)contentItemInfo.ContentTypeId,
                contentItemInfo.BusinessUnitGuid,
                contentItemInfo.ContentDataGuid,
                Convert.ToInt32(contentItemInfo.SizeScale),
                contentItemInfo.CategoryId,
                contentItemInfo.ProviderName,
                contentItemInfo.ReferenceId,
                contentItemInfo.IsIndexed,
                contentItemInfo.FolderGuid);
        }

        public static void UpdatePlaceholders(Guid contentItemGuid, List<PlaceholderReference> placeHolders)
        {
            // If no item exists, GetContentItem returns null and the next line throws before any
            // placeholder is stored.
            ContentItem item = GetContentItem(contentItemGuid, true);
            // The item is marked indexed and saved first; each placeholder is then written in its
            // own data service call, so a failure partway leaves earlier placeholders stored.
            item.IsIndexed = true;
            Update(item);

            // save each placeholder of the content item
            foreach (PlaceholderReference placeholder in placeHolders)
            {
                // The placeholder type is stored as its integer value, matching the cast back in
                // GetContentItemPlaceholders.
                Cybevex.Dal.DataService.Instance().UpdateContentItemPlaceholder(DbUtils.Conn(), contentItemGuid, placeholder.Name, Convert.ToInt32(placeholder.Type));
            }
        }

        public static void Delete(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteContentItem(DbUtils.Conn(), id);
        }

        public static bool ConfirmUniqueName(Guid businessUnitGuid, Guid contentItemGuid, string name)
        {
            // Loads every item of the unit in both approval states and compares in memory,
            // skipping the item itself by its key so keeping the current name passes; the
            // comparison is ordinal and ignores case, so "Logo" clashes with "LOGO".
            foreach (ContentItem content in GetContentItems(businessUnitGuid, ApprovalState.Both))
            {
                if (content.ContentItemGuid != contentItemGuid)
                {
                    if (string.Compare(content.Name, name, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        public static bool IsFullTextEnabled()
        {
            // Asks the data service on every call; nothing is cached here.
            return Cybevex.Dal.DataService.Instance().IsFullTextEnabled(DbUtils.Conn());
        }

        public static List<Talrarix.Model.Apis.ContentItem> GetDependentContentItems(Guid projectGuid, string version)
        {
            // Builds API model items that carry only the key, stored content version, name,
            // extension and type, not a full ContentItem.
            List<Talrarix.Model.Apis.ContentItem> elements = new List<Talrarix.Model.Apis.ContentItem>();

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDependentContentItems(DbUtils.Conn(), projectGuid, version))
            {
                while (dr.Read())
                {
                    Talrarix.Model.Apis.ContentItem element = new Talrarix.Model.Apis.ContentItem();
                    element.ContentItemGuid = DbUtils.ToGuid(dr["ContentItem_Guid"]);
                    element.Version = DbUtils.ToInt(dr["ContentData_Version"]);
                    element.Name = dr["NameIdentity"].ToString();
                    element.Extension = dr["FileType"].ToString();
                    element.ContentType = (ContentType)DbUtils.ToInt(dr["ContentType_Id"]);
                    elements.Add(element);
                }
            }

            return elements;
        }

        public static void GetVersionInfo(Guid id, out int? version, out DateTime? lastModified)
        {
            // Both outputs start null and stay null when no row exists; version also stays null
            // when its column is DBNull.
            version = null;
            lastModified = null;

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentItemVersionDetails(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    if (dr["ContentData_Version"] != DBNull.Value)
                        version = (int)dr["ContentData_Version"];
                    lastModified = DbUtils.ToNullableUtcDate(dr["Modified_Date"]);
                }
            }
        }

        /// <summary>
        /// Reads the latest version details rather than GetVersionInfo's, and also reports
        /// Import_Date; all three outputs stay null without a row.
        /// </summary>
        public static void GetLatestVersionInfo(Guid id, out int? version, out DateTime? lastModified, out DateTime? importedLastModified)
        {
            version = null;
            lastModified = null;
            importedLastModified = null;

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetLatestContentItemVersionDetails(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    if (dr["ContentData_Version"] != DBNull.Value)
                        version = (int)dr["ContentData_Version"];
                    lastModified = DbUtils.ToNullableUtcDate(dr["Modified_Date"]);
                    importedLastModified = DbUtils.ToNullableUtcDate(dr["Import_Date"]);
                }
            }
        }

        public static void UpdateBinary(string uniqueId, byte[] itemData, string extension, Guid userGuid,string versionComment, int? version, DateTime? importModifiedDate)
        {
            // Hands off to CybevexLibraryProvider with a connection from DbUtils; version and
            // importModifiedDate may be null.
            CybevexLibraryProvider.UpdateBinary(DbUtils.Conn(), uniqueId, itemData, extension, userGuid, versionComment, version, importModifiedDate);
        }

        public static void UpdateText(string uniqueId, string itemData, Guid userGuid, string comment, int? version, DateTime? importModifiedDate)
        {
            CybevexLibraryProvider.UpdateText(DbUtils.Conn(), uniqueId, itemData, userGuid, comment, version, importModifiedDate);
        }
    }
}
