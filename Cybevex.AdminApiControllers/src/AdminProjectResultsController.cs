/*
 * Returns one page of submissions for a project in the caller's business unit as JSON, filtered by
 * optional route segments for dates, status and state. OData $skip and $top are applied by hand to
 * the returned DataTable. When rows remain beyond the page, an "@nextLink" carrying the next $skip
 * and the same $top is added.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using Cybevex.Controller;
using Cybevex.ApiControllers.Common;
using System.Web.OData.Query;
using Cybevex.Model;

namespace Cybevex.AdminApiControllers
{
    [RoutePrefix("api/v1/admin/projectResults")]

    [BearerTokenAuthorize()]
    public class AdminProjectResultsController : ApiController
    {
        [Route("{id}/{startdate?}/{finishdate?}/{status?}/{state?}", Name = "GetAdminProjectResultsById")]
        public async Task<JObject> Get(Guid id, ODataQueryOptions<JObject> queryOptions, DateTime? startdate = null, DateTime? finishdate = null, string status = "", string state = "")
        {
            // The caller needs both Publish and Design. Lacking either one gives 403.
            if (!UserSettings.HasAccess(Permissions.Publish) || !UserSettings.HasAccess(Permissions.Design))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            var project = ProjectController.GetProject(id);
            if (project == null || project.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            var allSubmissions = await ProjectResults.GetSubmissions(project, startdate, finishdate, status, state, Controller.SchemaType.Manage);

            // The page starts as the full result, and skip records how many rows were passed over.
            DataTable page = allSubmissions;
            int skip = 0;
            if (page.Rows.Count > 0 && queryOptions.Skip != null)
            {
                if (page.Rows.Count > queryOptions.Skip.Value)
                {
                    // CopyToDataTable throws on an empty sequence. This branch runs only when rows
                    // remain, and the other branches use Clone, which keeps the columns with no
                    // rows.
                    page = page.AsEnumerable().Skip(queryOptions.Skip.Value).CopyToDataTable();
                    skip = queryOptions.Skip.Value;
                }
                else
                {
                    // Skipping past the end leaves an empty page, and skip is set to the row count
                    // so that no next link is produced.
                    skip = page.Rows.Count;
                    page = page.Clone();
                }
            }

            int top;
            if (page.Rows.Count > 0 && queryOptions.Top != null)
            {
                if (queryOptions.Top.Value > 0)
                {
                    page = page.AsEnumerable().Take(queryOptions.Top.Value).CopyToDataTable();
                    top = queryOptions.Top.Value;
                }
                else
                {
                    top = 0;
                    // A $top of zero or less yields an empty page that keeps its columns.
                    page = page.Clone();
                }
            }
            else
            {
                // Without $top, or with an empty page, top is the number of rows left after
                // skipping.
                top = page.Rows.Count;
            }
            
            var jarray = await ProjectResults.GetJsonResult(project.ProjectGuid, project.Name, page);

            // Worked example: with 25 rows, $skip=10 and $top=5, rows 10 to 14 are returned. Since
            // 15 is less than 25, the link carries $skip=15 and $top=5.
            if ((skip + top) < allSubmissions.Rows.Count)
            {

                // The next page starts right after this one, and top keeps the page size.
                skip += top;

                // The link is built from the request path, which carries the id and the optional
                // filters, and only $skip and $top are appended.
                var routeUrl = Request.RequestUri.GetLeftPart(UriPartial.Path);
                var next = new Uri(Request.RequestUri, routeUrl).AbsoluteUri;
                next += "?$skip=" + skip.ToString() + "&$top=" + top.ToString();

                jarray["@nextLink"] = next;
            }

            return jarray;

        }
    }
}
