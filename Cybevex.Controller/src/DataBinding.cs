/*
 * Builds sorted lists of project groups, answer files and documents for one user, ready for
 * display. Each public Bind method fetches its list through another controller, then reads a sort
 * expression of the form "Property Direction". It splits that expression on a single space and
 * sorts the list in place with an ObjectComparer built from the property name and the upper-cased
 * direction, which defaults to ASC. When no property is given, the project list keeps the order it
 * was fetched in and only groups folders, while the answer file and document lists sort newest
 * first by a date property.
 */
using System.Collections.Generic;
using Cybevex.Model;
using System;
using System.Data.Common;
using System.Linq;

namespace Cybevex.Controller
{
    /// <summary>
    /// DataBinding Class.
    /// </summary>
    public class DataBinding
    {
        /// <summary>
        /// Binds the project group list.
        /// </summary>
        /// <param name="userGuid">The user GUID.</param>
        /// <param name="searchTerm">The search term.</param>
        /// <param name="sortExpression">The sort expression.</param>
        /// <returns>A project group list</returns>
        public static List<ProjectListItem> BindProjectList(Guid userGuid, string searchTerm, string sortExpression)
        {
            List<ProjectListItem> pgList;

            string propName = null;

            if (searchTerm == null)
            {
                searchTerm = string.Empty;
            }

            pgList = ProjectGroupController.GetProjectGroupsFolderList(userGuid, searchTerm, false);

            // With no sort expression the list is not sorted here. The "FolderName,Name" marker
            // only switches on the folder blanking pass below, so the order stays the one
            // GetProjectGroupsFolderList returned.
            if(string.IsNullOrEmpty(sortExpression))
            {
                propName = "FolderName,Name";
            }
            else
            {
                // For "Name DESC" the split gives ["Name", "DESC"], so the list is sorted by Name
                // descending; for "Name" alone the direction falls back to ASC.
                string[] expList = sortExpression.Split(' ');
                string direction = null;
                propName = expList[0];

                if (expList.Length > 1)
                {
                    direction = expList[1];
                }
                else
                {
                    direction = "ASC";
                }

                ObjectComparer<ProjectListItem> oc = new ObjectComparer<ProjectListItem>(propName, direction.ToUpper());
                pgList.Sort(oc);
            }

            // This pass also runs when a caller passes "FolderName,Name" as the sort expression,
            // after the list has been sorted with that string as the property name.
            if (propName == "FolderName,Name")
            {
                string folderName = "";
                // Clears FolderName on each item whose folder equals the folder last recorded, so
                // only the first item of a run shows it. Folders A, A, B become A, "", B. The
                // items themselves are changed, not copies.
                foreach (ProjectListItem item in pgList)
                {
                    if (item.FolderName == folderName)
                    {
                        item.FolderName = string.Empty;
                    }
                    else
                    {
                        folderName = item.FolderName;
                    }
                }
            }

            return pgList; 
        }

        /// <summary>
        /// Binds the In Progress answer file list.
        /// </summary>
        /// <param name="userGuid">The user GUID.</param>
        /// <param name="sortExpression">The sort expression.</param>
        /// <returns>In Progress answer file List</returns>
        public static List<AnswerFile> BindInProgressList(Guid userGuid, string sortExpression)
        {
            List<AnswerFile> afList = GetInProgressList(userGuid);

            string[] expList = sortExpression.Split(' ');
            string propName = expList[0];
            string direction = null;

            if (expList.Length > 1)
            {
                direction = expList[1];
            }
            else
            {
                direction = "ASC";
            }

            // An empty sort expression splits to one empty string and lands here. The direction is
            // overwritten as well, so " ASC" also sorts by RunDateUtc descending.
            if (string.IsNullOrEmpty(propName))
            {
                propName = "RunDateUtc";
                direction = "DESC";
            }

            ObjectComparer<AnswerFile> oc = new ObjectComparer<AnswerFile>(propName, direction.ToUpper());
            afList.Sort(oc);

            return afList;
        }

        private static List<AnswerFile> GetInProgressList(Guid userGuid)
        {
            var returnValue = (AnswerFileController.GetInProgressAnswerFiles(userGuid)).ToList();
            return returnValue;
        }

        /// <summary>
        /// Binds the answer file list.
        /// </summary>
        /// <param name="userGuid">The user GUID.</param>
        /// <param name="sortExpression">The sort expression.</param>
        /// <returns>Answer file list</returns>
        public static List<AnswerFile> BindAnswerFileList(Guid userGuid, string sortExpression)
        {
            List<AnswerFile> afList = GetAnswerFileList(userGuid);

            string[] expList = sortExpression.Split(' ');
            string propName = expList[0];
            string direction = null;

            if (expList.Length > 1)
            {
                direction = expList[1];
            }
            else
            {
                direction = "ASC";
            }

            // Same defaulting as the in-progress list: with no property name the newest RunDateUtc
            // comes first, whatever direction was given.
            if (string.IsNullOrEmpty(propName))
            {
                propName = "RunDateUtc";
                direction = "DESC";
            }

            ObjectComparer<AnswerFile> oc = new ObjectComparer<AnswerFile>(propName, direction.ToUpper());
            afList.Sort(oc);

            return afList;
        }

        private static List<AnswerFile> GetAnswerFileList(Guid userGuid)
        {
            var returnValue = (AnswerFileController.GetAnswerFiles(userGuid)).ToList();
            return returnValue;
        }

        /// <summary>
        /// Binds the document list.
        /// </summary>
        /// <param name="userGuid">The user GUID.</param>
        /// <param name="sortExpression">The sort expression.</param>
        /// <returns>Document List</returns>
        public static List<Document> BindDocumentList(Guid userGuid, string sortExpression)
        {
            List<Document> afList = GetDocumentList(userGuid);

            string[] expList = sortExpression.Split(' ');
            string propName = expList[0];
            string direction = null;

            if (expList.Length > 1)
            {
                direction = expList[1];
            }
            else
            {
                direction = "ASC";
            }

            // With no property name, documents are sorted by DateCreatedUtc, newest first,
            // regardless of any direction supplied.
            if (string.IsNullOrEmpty(propName))
            {
                propName = "DateCreatedUtc";
                direction = "DESC";
            }

            ObjectComparer<Document> oc = new ObjectComparer<Document>(propName, direction.ToUpper());
            afList.Sort(oc);

            return afList;
        }

        private static List<Document> GetDocumentList(Guid userGuid)
        {
            // Guid.Empty is passed as the job id argument, alongside the user GUID.
            return DocumentController.GetDocumentsByJobId(Guid.Empty, userGuid).ToList();
        }
    }
}
