/*
 * Returns the Swagger document embedded in this assembly as UTF-8 JSON with status 200. When the
 * endpoint is reached under a different path, Get rewrites basePath to match that path, so clients
 * call the prefix they fetched the document from.
 */
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using System.Web.Http.Results;
using Newtonsoft.Json.Linq;

namespace Cybevex.AdminApiControllers
{
    [RoutePrefix("api/v1/admin/swagger")]
    public class AdminSwaggerController : ApiController
	{
        [Route("")]
        public IHttpActionResult Get()
        {
            string json = GetEmbeddedContent("Cybevex.AdminApiControllers.swagger.json");

            if (!Url.Request.RequestUri.AbsolutePath.Equals("/api/v1/admin/swagger", System.StringComparison.OrdinalIgnoreCase))
            {
                var sw = JObject.Parse(json);
                // For example, a request to /tenant/api/v1/admin/swagger yields basePath
                // /tenant/api/v1/admin; Replace removes every "/swagger" in the path.
                sw["basePath"] = Url.Request.RequestUri.AbsolutePath.Replace("/swagger", "");
                json = sw.ToString();
            }

            return new ResponseMessageResult(new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(json, Encoding.UTF8, "application/json")
            });
        }

        private string GetEmbeddedContent(string resourceName)
        {
            using (Stream stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
            using (StreamReader reader = new StreamReader(stream))
                return reader.ReadToEnd();
        }
    }
}
