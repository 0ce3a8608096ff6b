/*
 * Turns the flat list of content folders fetched for a business unit and user into a nested tree,
 * and renders that tree as JSON. The constructor takes folders whose parent id is Guid.Empty as
 * roots. Each ContentFolderBranch then builds its children by searching the same full list for
 * folders that name it as parent, recursively, so a folder whose parent is not in the list never
 * appears. The JSON methods emit name, id, canEdit and a nested folders array for each node.
 */
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.AdminApiControllers.Models
{
    public class ContentFolderTree
    {
        public List<ContentFolderBranch> Folders { get; set; } = new List<ContentFolderBranch>();

        public ContentFolderTree(Guid businessUnitGuid, Guid userGuid)
        {
            var folders = ContentFolderController.GetContentFolders(businessUnitGuid, userGuid).AsQueryable();
            foreach (var cf in folders.Where(x => x.ParentFolderGuid == Guid.Empty))
            {
                Folders.Add(new ContentFolderBranch(cf, folders));
            }
        }

        public JObject ContentFolderTreeToJObject()
        {
            return new JObject
            {
                { "folders", new JArray(Folders.Select(folder => folder.FolderBranchToJObject())) }
            };
        }
    }

    public class ContentFolderBranch
    {
        public ContentFolder Folder { get; set; }
        public List<ContentFolderBranch> ChildFolders { get; set; }

        public ContentFolderBranch()
        {
            Folder = new ContentFolder();
            ChildFolders = new List<ContentFolderBranch>();
        }

        public ContentFolderBranch(ContentFolder folder, IQueryable<ContentFolder> allContentFolders)
        {
            this.Folder = folder;
            this.ChildFolders = PopulateChildFoldersRecursive(this.Folder, allContentFolders);
        }

        private List<ContentFolderBranch> PopulateChildFoldersRecursive(ContentFolder folder, IQueryable<ContentFolder> allContentFolders)
        {
            var childFolders = new List<ContentFolderBranch>();

            // Every branch scans the whole list, so a tree of n folders performs about n searches
            // of n items each.
            foreach (var cf in allContentFolders.Where(x => x.ParentFolderGuid == folder.FolderGuid))
            {
                childFolders.Add(new ContentFolderBranch(cf, allContentFolders));
            }

            return childFolders;
        }

        public JObject FolderBranchToJObject()
        {
            return new JObject
            {
                { "name", Folder.Name },
                { "id", Folder.FolderGuid },
                { "canEdit", Folder.CanEdit },
                { "folders", GetChildFoldersRecursive(ChildFolders) }
            };
        }

        /// <summary>
        /// Builds the same name, id, canEdit and folders shape as FolderBranchToJObject for each
        /// child, recursing until a branch has no children, where folders becomes an empty array.
        /// </summary>
        private JArray GetChildFoldersRecursive(List<ContentFolderBranch> childFolderList)
        {
            return new JArray(childFolderList.Select(childfolder => new JObject
            {
                { "name", childfolder.Folder.Name },
                { "id", childfolder.Folder.FolderGuid },
                { "canEdit", childfolder.Folder.CanEdit },
                { "folders", GetChildFoldersRecursive(childfolder.ChildFolders) }
            }));
        }
    }
}
