using Newtonsoft.Json.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;

namespace Cybevex.ApiControllers.Common
{
    /// <summary>
    /// Helps create structured error responses.
    /// </summary>
    public class ErrorHelper
    {
        /// <summary>
        /// Property name under which the nested error object is stored.
        /// </summary>
        public const string InnerExceptionName = "innererror";

        /// <summary>
        /// Creates response exception with specified code and message.
        /// </summary>
        /// <param name="code">code to include in the response.</param>
        /// <param name="message">Message to include in the response.</param>
        /// <returns>A JSON object with code and message properties.</returns>
        public static JObject Create(string code, string message, string target = null)
        {
            JObject json = new JObject();

            json["code"] = code;
            json["message"] = message;
            // Target is left out entirely when null or empty, so clients must treat it as
            // optional.
            if (!string.IsNullOrEmpty(target))
            {
                json["target"] = target;
            }
            return json;
        }

        /// <summary>
        /// Creates response exception with specified code and message.
        /// </summary>
        /// <param name="code">code to include in the response.</param>
        /// <param name="message">Message to include in the response.</param>
        /// <returns>A JSON object with code and message properties.</returns>
        public static JObject Create(string code, string message, string target, string innerCode, string innerMessage)
        {
            // Builds the outer error first, then nests the inner one, e.g. {code, message,
            // target?, innererror: {code, message}}.
            JObject innerError = Create(code, message, target);
            innerError[InnerExceptionName] = CreateInner(innerCode, innerMessage);

            return innerError;
        }

        /// <summary>
        /// Creates inner exception code and message
        /// </summary>
        public static JObject CreateInner(string code, string message)
        {
            // Inner errors never carry a target.
            return new JObject()
            {
                ["code"] = code,
                ["message"] = message
            };
        }

        /// <summary>
        /// Creates an API ResponseMessageResult containing the structured error.
        /// </summary>
        /// <param name="controller">Current API controller</param>
        /// <param name="message">Message to include in the response.</param>
        /// <returns>ResponseMessageResult with exception information included</returns>
        public static IHttpActionResult CreateBadArgument(ApiController controller, string message, string target, string innerCode, string innerMessage)
        {
            // The reply is always status 400 with a UTF-8 JSON body whose outer code is
            // "BadArgument".
            JObject expObj = ErrorHelper.Create("BadArgument", message, target, innerCode, innerMessage);
            HttpResponseMessage resp = new HttpResponseMessage(HttpStatusCode.BadRequest)
            {
                Content = new StringContent(expObj.ToString(), Encoding.UTF8, "application/json")
            };

            return new ResponseMessageResult(resp);
        }

        /// <summary>
        /// Creates an API ResponseMessageResult containing the structured error.
        /// </summary>
        /// <param name="controller">Current API controller</param>
        /// <param name="message">Message to include in the response.</param>
        /// <returns>ResponseMessageResult with exception information included</returns>
        public static IHttpActionResult CreateBadArgument(ApiController controller, string message, string target)
        {
            // Wraps the shared response so an action can return it directly as its result.
            return new ResponseMessageResult(CreateBadArgumentResponse(controller, message, target));
        }

        /// <summary>
        /// Creates an HttpResponseException containing the structured error.
        /// </summary>
        /// <param name="controller">Current API controller</param>
        /// <param name="message">Message to include in the response.</param>
        /// <returns>HttpResponseException with exception information included</returns>
        public static System.Web.Http.HttpResponseException CreateBadArgumentException(ApiController controller, string message, string target)
        {
            // Throwing this from an action ends the request with the same 400 body, even where the
            // method cannot return a result.
            return new HttpResponseException(CreateBadArgumentResponse(controller, message, target));
        }

        /// <summary>
        /// Creates a response message containing the structured error.
        /// </summary>
        /// <param name="controller">Current API controller</param>
        /// <param name="message">Message to include in the response.</param>
        /// <returns>HttpResponseMessage with exception information included</returns>
        private static HttpResponseMessage CreateBadArgumentResponse(ApiController controller, string message, string target)
        {
            // Used by both the result form and the exception form, so the two always send an
            // identical body.
            JObject expObj = ErrorHelper.Create("BadArgument", message, target);
            HttpResponseMessage resp = new HttpResponseMessage(HttpStatusCode.BadRequest)
            {
                Content = new StringContent(expObj.ToString(), Encoding.UTF8, "application/json")
            };

            return resp;
        }
    }
}
