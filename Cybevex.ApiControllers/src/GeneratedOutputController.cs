namespace Cybevex.ApiControllers
{
    using Cybevex.ApiControllers.Common;
    using Cybevex.Controller;
    using Cybevex.Model;
    using Newtonsoft.Json.Linq;
    using System;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Threading.Tasks;
    using System.Web.Http;
    using System.Web.Http.Results;

    /// <summary>
    /// Generated output
    /// </summary>
    /// <example>GET /api/v1/client/generatedoutput/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/client/generatedoutput")]
    public class GeneratedOutputController : ApiController
    {
        /// <summary>
        /// Gets a list of project documents within the same job.
        /// </summary>
        /// <param name="id">Outcome job id</param>
        /// <example>GET /api/v1/client/generatedoutput/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
        /// <response code="200">Success</response>
        /// <response code="400">Bad Request</response>
        /// <response code="404">Outcome does not exist</response>
        [Route("{id:guid}", Name = "GetGeneratedOutput")]
        public JObject Get(Guid id)
        {
            // Documents are looked up by job id together with the caller's user guid, so the list
            // is limited to what that lookup returns for this user.
            DocumentCollection documentCollection = DocumentController.GetDocumentsByJobId(id, UserSettings.UserGuid);
            // The route name must stay in step with the Route attribute's Name on the list action,
            // or link generation fails.
            var resource = Url.Link("GetGeneratedOutput", new { id = id.ToString() });

            // Builds ".../generatedoutput/{id}/file/" so each entry's link matches the file
            // download route below.
            string resourceLocation = new Uri(resource).AbsoluteUri + "/file/";

            JObject responseObj = new JObject();
            responseObj.Add("files", new JArray(documentCollection.Select(doc =>
            {
                JObject file = new JObject();
                file.Add("filename", doc.DisplayName + doc.Extension);
                // The extension goes into the query string because the download route needs it to
                // pick which rendering of the document to stream.
                file.Add("resourceLocation", resourceLocation + doc.DocumentId.ToString() + "?extension=" + doc.Extension);
                return file;
            })));

            return responseObj;
        }

        /// <summary>
        /// Gets file from specified outcome.
        /// </summary>
        /// <param name="id">Outcome job id</param>
        /// <param name="fileId">FileId for the file to be downloaded</param>
        /// <param name="extension">File extension to be downloaded</param>
        /// <example>GET /api/v1/client/generatedoutput/15cc21dc-4923-4a63-9273-673ac8c4611d/file/866a6064-8e82-4683-a977-51896f11d123?extension=.pdf</example>
        /// <response code="200">Success</response>
        /// <response code="400">Bad Request</response>
        /// <response code="404">Outcome does not exist</response>
        [Route("{id:guid}/file/{fileId:guid}")]
        public async Task<IHttpActionResult> Get(Guid id, Guid fileId, string extension)
        {
            System.IO.Stream documentStream = null;
            try
            {
                // Any failure while opening the stream is swallowed and reported as 404, so a
                // missing file, wrong owner and storage error all look the same to callers.
                documentStream = await DocumentController.GetStreamAsync(UserSettings.UserGuid, fileId, extension, id);
            }
            catch { }
            if (documentStream == null)
            {
                return NotFound();
            }

            var response = new HttpResponseMessage(HttpStatusCode.OK);
            // The stream is handed to the response content, which is disposed with the response
            // after sending.
            response.Content = new StreamContent(documentStream);
            response.Content.Headers.ContentType =
                new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");

            return new ResponseMessageResult(response);
        }
    }
}
