/*
 * Lists the forms the calling user can open, grouped by folder, as JSON. The user's available
 * project groups are joined to their folder and project records, grouped by folder and sorted by
 * folder name, then by project name within each folder.
 */
using System.Linq;
using System.Web.Http;
using Cybevex.ApiControllers.Common;
using Cybevex.Data.Service;
using Newtonsoft.Json.Linq;

namespace Cybevex.ApiControllers
{
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/client/forms")]
    public class FormsController : ApiController
    {
        [Route("")]
        public JObject Get()
        {
            // The same catalog is passed to the service and used for both joins below.
            var catalog = new CybevexCatalog();
            var projectGroupService = new ProjectGroupService(catalog);
            // Only project groups available to the user are listed, so folders that contain none
            // of them are left out.
            var projectGroups = projectGroupService.Available(UserSettings.UserGuid).ToList();

            // Inner joins drop any project group whose folder or project record is missing.
            var folderWithForms = projectGroups
                       .Join(catalog.Folders, folderProjects => folderProjects.FolderGuid, folder => folder.FolderGuid, (folderProjects, folder) => new { folderProjects, folder })
                       .Join(catalog.Projects, g => g.folderProjects.ContentGuid, project => project.ProjectGuid, (g, project) => new { g, project })
                       .GroupBy(g => g.g.folder, g => new { g.g.folderProjects, projectName = g.project.Name })
                       .OrderBy(g => g.Key.Name);

            // A user with no available project groups gets {"folders": []}.
            var result = new JObject();
            result.Add("folders",
                    new JArray(
                        folderWithForms.Select(g =>
                        {
                            var folder = new JObject();
                            // A folder's id is its FolderGuid.
                            folder.Add("id", g.Key.FolderGuid);
                            folder.Add("name", g.Key.Name);
                            folder.Add("forms",
                                new JArray(
                                    g.OrderBy(fg => fg.projectName)
                                        .Select(fg =>
                                        {
                                            var folderEntry = new JObject();
                                            // A form's id is the project group's GUID, not the
                                            // project's, while its name comes from the project.
                                            folderEntry.Add("id", fg.folderProjects.ProjectGroupGuid);
                                            folderEntry.Add("name", fg.projectName);

                                            return folderEntry;
                                        })
                                    )
                                );
                            return folder;
                        })));

            // Shape example: {"folders":[{"id":…,"name":"A","forms":[{"id":…,"name":"X"}]}]}.
            return result;
        }
    }
}
