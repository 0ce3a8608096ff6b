/*
 * Serves the swagger.json embedded in this assembly as the API definition. When the request
 * arrived on a path other than the default swagger path, the JSON is parsed and its basePath is
 * rewritten so the definition points at the prefix actually used.
 */
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Web.Http;
using System.Web.Http.Results;

namespace Cybevex.ApiControllers
{
    /// <summary>
    /// Client Swagger definition controller.
    /// </summary>
    /// <example>GET /api/v1/client/swagger</example>
    [RoutePrefix("api/v1/client/swagger")]
    public class ClientSwaggerController : ApiController
    {
        /// <summary>
        /// Returns the Swagger definition for client endpoints
        /// </summary>
        /// <remarks>
        /// Gets the API definition.
        /// </remarks>
        /// <returns>Contents of swagger.json.</returns>
        [Route("")]
        public IHttpActionResult Get()
        {
            string swaggerJson = GetEmbeddedContent("Cybevex.ApiControllers.swagger.json");

            // On the default path the embedded text is returned unparsed.
            if (!Url.Request.RequestUri.AbsolutePath.Equals("/api/v1/client/swagger", StringComparison.OrdinalIgnoreCase))
            {
                JObject obj = JObject.Parse(swaggerJson);
                // Replace strips every "/swagger" in the path; for example,
                // "/tenant/api/v1/client/swagger" gives basePath "/tenant/api/v1/client".
                obj["basePath"] = Url.Request.RequestUri.AbsolutePath.Replace("/swagger", "");
                swaggerJson = obj.ToString();
            }
            
            var response = new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(swaggerJson, Encoding.UTF8, "application/json")
            };
            return new ResponseMessageResult(response);
        }

        private string GetEmbeddedContent(string resourceName)
        {
            // The resource name must match the embedded file's namespace-qualified name.
            using (Stream resStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
            {
                StreamReader reader = new StreamReader(resStream);
                return reader.ReadToEnd();
            }
        }
    }
}
