/*
 * Covers the shared API pieces: forms login through the extension service, the bearer-token and
 * licence-check attributes called directly on a bare HttpActionContext, and the OPTIONS handler.
 * Each login test clears the registered extensions and then registers RejectingFormsIdentity or
 * leaves it out, so the outcome depends only on that test's setup. Tests run one at a time because
 * extensions, the thread principal and the licence cache are static.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Controllers;
using Cybevex.Extension.IdentityExtension;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.ApiControllers.Common.Tests
{
    public class ApiControllersCommonTests
    {
        public ApiControllersCommonTests()
        {
            // The controllers' assembly must be loaded before the routes are mapped.
            Assert.NotNull(typeof(AdminClientLoginController).Assembly);
        }

        /// <summary>
        /// A forms identity extension that turns every user down: ValidateAndGetUserAsync answers
        /// Guid.Empty for any username and password.
        /// </summary>
        private class RejectingFormsIdentity : FormsIdentityExtension
        {
            public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity { Id = Guid.NewGuid(), Name = "Test forms" };

            public override Task<Guid> ValidateAndGetUserAsync(string username, string password)
            {
                // Guid.Empty is what the login below treats as rejected credentials, giving 401.
                return Task.FromResult(Guid.Empty);
            }
        }

        private static Task<HttpResponseMessage> PostLogin(string json)
        {
            return ApiTestHost.Client().PostAsync("api/v1/client/login/forms", new StringContent(json, Encoding.UTF8, "application/json"));
        }

        [Fact]
        public async Task FormsLoginIsRefusedWithoutAFormsIdentity()
        {
            ExtensionService.ExtensionService.ClearExtensions();
            var response = await PostLogin("{\"userName\":\"u\",\"password\":\"p\"}");
            // With no forms identity registered, the forms login route answers 405 Method Not
            // Allowed.
            Assert.Equal(HttpStatusCode.MethodNotAllowed, response.StatusCode);
        }

        [Fact]
        public async Task FormsLoginNamesTheMissingPassword()
        {
            ExtensionService.ExtensionService.ClearExtensions();
            ExtensionService.ExtensionService.RegisterIdentityExtension(new RejectingFormsIdentity());
            // userName is sent without a password; the error body is expected to carry code
            // "BadArgument" and target "password".
            var response = await PostLogin("{\"userName\":\"u\"}");
            Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
            var error = JObject.Parse(await response.Content.ReadAsStringAsync());
            Assert.Equal("BadArgument", (string)error["code"]);
            Assert.Equal("password", (string)error["target"]);
        }

        [Fact]
        public async Task FormsLoginWithRejectedCredentialsIsUnauthorized()
        {
            ExtensionService.ExtensionService.ClearExtensions();
            ExtensionService.ExtensionService.RegisterIdentityExtension(new RejectingFormsIdentity());
            var response = await PostLogin("{\"userName\":\"u\",\"password\":\"wrong\"}");
            Assert.Equal(HttpStatusCode.Unauthorized, response.StatusCode);
        }

        [Theory]
        [InlineData(null, "Missing Authorization-Token")]
        [InlineData("Bearer not-a-session-id", "Invalid Authorization-Token")]
        public async Task BearerTokenIsRequiredAndMustBeASessionId(string authorization, string message)
        {
            ApiTestHost.SignOut();
            // The attribute runs on a context that holds only an empty request, with no routing or
            // controller behind it.
            var context = new HttpActionContext { ControllerContext = new HttpControllerContext { Request = new HttpRequestMessage() } };
            // In the null case no header is added, so the attribute sees no Authorization at all
            // and reports it missing.
            if (authorization != null) context.Request.Headers.TryAddWithoutValidation("Authorization", authorization);

            new BearerTokenAuthorizeAttribute().OnAuthorization(context);

            Assert.Equal(HttpStatusCode.Unauthorized, context.Response.StatusCode);
            // Both refusals carry a "Bearer" WWW-Authenticate challenge along with their message.
            Assert.Equal("Bearer", context.Response.Headers.WwwAuthenticate.ToString());
            Assert.Equal(message, await context.Response.Content.ReadAsStringAsync());
        }

        [Fact]
        public async Task LicenseCheckRefusesABusinessUnitWithoutTheModule()
        {
            ApiTestHost.SignIn();
            ApiTestHost.Unlicensed();
            var context = new HttpActionContext { ControllerContext = new HttpControllerContext { Request = new HttpRequestMessage() } };

            // The refusal is read from context.Response afterwards, so the attribute sets a 403
            // response on the context instead of returning one.
            new LicenseCheckAttribute(CybevexModule.Workflow).OnActionExecuting(context);

            Assert.Equal(HttpStatusCode.Forbidden, context.Response.StatusCode);
            Assert.Equal("Unlicensed Workflow module", await context.Response.Content.ReadAsStringAsync());
        }

        [Fact]
        public async Task OptionsPreflightIsAnsweredWithOk()
        {
            // The callback takes the place of the default route mapping, so routes are mapped here
            // and AllowOptionsHandler is added as a message handler.
            var client = ApiTestHost.Client(config =>
            {
                config.MapHttpAttributeRoutes();
                config.MessageHandlers.Add(new AllowOptionsHandler());
            });
            var response = await client.SendAsync(new HttpRequestMessage(HttpMethod.Options, "api/v1/client/login/forms"));
            // An OPTIONS request to the login route comes back 200.
            Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        }
    }
}
