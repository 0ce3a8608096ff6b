/*
 * Imports one or more project definitions from an import file into a content folder and returns an
 * ImportResults that records either success or the reason for failure. It first checks the user's
 * edit right on the folder, then fills in project names from the file when none are supplied. Each
 * name is matched against the user's existing projects to decide whether to overwrite it or to
 * stop. Only after every name passes the existence and lock checks is the file handed to
 * ProjectController.ImportProjectDefinitions, whose return value and two known exceptions are
 * mapped to failure types.
 */
using System;
using Cybevex.Upgrade.Packaging;
using Cybevex.Controller;
using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// ProjectImportHelper Class.
    /// </summary>
    public class ProjectImportHelper
    {
        /// <summary>
        /// Imports the specified settings.
        /// </summary>
        /// <param name="settings">The settings.</param>
        /// <param name="importFile">The import file.</param>
        /// <param name="auditCallback">The audit callback.</param>
        /// <param name="importedVersionText">The imported version number.</param>
        /// <returns>Import results.</returns>
        /// <exception cref="System.Exception">User does not have permission edit content within this folder</exception>
        public static ImportResults Import(ImportSettings settings, byte[] importFile, Action<AuditLog> auditCallback, string importedVersionText)
        {
            ProjectCollection projects;
            ImportResults results = new ImportResults();
            string lockedByName = null;
            Project lockedProject = null;

            // A missing edit right is the only failure raised as an exception; every other failure
            // is returned through results.
            if (!ContentFolderController.UserCanEdit(settings.FolderGuid, settings.UserGuid))
            {
                throw new Exception("User does not have permission edit content within this folder");
            }

            //Look for existing projects.
            projects = ProjectController.GetProjects(settings.UserGuid);

            // When names are read from the file, a supplied ProjectName replaces only the first of
            // them.
            if (settings.ProjectNames == null || settings.ProjectNames.Count == 0)
            {
                //Get names from import file if none provided
                settings.ProjectNames = ProjectController.GetProjectNames(importFile);
                if (!string.IsNullOrEmpty(settings.ProjectName))
                {
                    //Overwrite first name from import with the one provided
                    settings.ProjectNames[0].Name = settings.ProjectName;
                }
            }

            // A non-empty ProjectGuid always targets the first name, whether that list came from
            // the settings or from the file.
            if (settings.ProjectGuid != Guid.Empty)
            {
                settings.ProjectNames[0].DestinationProjectGuid = settings.ProjectGuid;
            }

            foreach (ImportSettings.ProjectDetail detail in settings.ProjectNames)
            {
                // Names not bound to the target GUID are compared case-insensitively with the
                // user's projects. A match becomes the overwrite destination, or, without
                // OverwriteProject, ends the import with ProjectAlreadyExists. In that case the
                // fragment flag and the name are the message parameters.
                if (settings.ProjectGuid == Guid.Empty || settings.ProjectGuid != detail.DestinationProjectGuid)
                {
                    string newName = detail.Name;
                    foreach (Project proj in projects)
                    {
                        if (proj.Name.Equals(newName, StringComparison.CurrentCultureIgnoreCase))
                        {
                            if (settings.OverwriteProject)
                            {
                                detail.DestinationProjectGuid = proj.ProjectGuid;
                                lockedByName = proj.LockedBy;
                                lockedProject = proj;
                                break;
                            }
                            else
                            {
                                results.FailureType = ImportFailure.ProjectAlreadyExists;
                                results.FailureMsgParameters = new[] { proj.IsProjectFragment.ToString(), proj.Name };
                                return results;
                            }
                        }
                    }
                }
                else
                {
                    // The explicit target keeps its stored name, replacing whatever name the file
                    // or the settings gave.
                    Project proj = ProjectController.GetProject(settings.ProjectGuid);
                    detail.Name = proj.Name;
                    lockedByName = proj.LockedBy;
                    lockedProject = proj;
                }

                // An overwrite is blocked only when the lock holder resolves to a user other than
                // the importer. A lock name that finds no user lets the import go on.
                if (settings.OverwriteProject && !string.IsNullOrEmpty(lockedByName) && UserController.FindUserByUsername(lockedByName)?.UserGuid is Guid lockedByGuid && lockedByGuid != settings.UserGuid)
                {
                    results.FailureType = ImportFailure.ProjectLockedByAnotherUser;
                    results.FailureMsgParameters = new[] { lockedProject.IsProjectFragment.ToString(), lockedProject.Name, lockedByName };
                    return results;
                }
            }

            try
            {
                bool returnResult = ProjectController.ImportProjectDefinitions(
                    settings.BusinessUnit,
                    settings.ProjectNames,
                    importFile,
                    settings.OverwriteContentItems,
                    settings.UserGuid,
                    auditCallback,
                    settings.TenantKey,
                    settings.ImportComment,
                    settings.FolderGuid,
                    importedVersionText);

                // A false return maps to InvalidFile. On success, the reported GUID is the first
                // detail's destination as it stands after the import call.
                if (returnResult)
                {
                    results.IsSuccess = true;
                    results.ProjectGuid = settings.ProjectNames[0].DestinationProjectGuid;
                }
                else
                {
                    results.FailureType = ImportFailure.InvalidFile;
                }
            }
            catch (XtfVersionException)
            {
                // Only this exception and the one below are turned into failure types; any other
                // exception propagates to the caller.
                results.FailureType = ImportFailure.InvalidVersion;
            }
            catch (TooManyDSForBasicException)
            {
                results.FailureType = ImportFailure.TooManyDataSourcesForBasicLicence;
            }
            return results;
        }
    }
}
