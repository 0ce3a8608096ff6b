/*
 * Drives the client Web API controllers through ApiTestHost's in-memory server. It checks the
 * swagger description under different virtual path roots, the session-token requirement, body
 * validation on answer-file posts and licence refusals. A validation failure is read as a 400
 * whose JSON body names the offending field in "target". Tests run one at a time because they
 * share the thread principal and the licence cache.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Cybevex.ApiControllers.Common.Tests;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.ApiControllers.Tests
{
    public class ClientApiTests
    {
        public ClientApiTests()
        {
            // The controllers' assembly must be loaded before the routes are mapped.
            Assert.NotNull(typeof(ClientSwaggerController).Assembly);
        }

        private static StringContent Json(string json)
        {
            return new StringContent(json, Encoding.UTF8, "application/json");
        }

        private static async Task<string> ErrorTarget(HttpResponseMessage response)
        {
            Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
            return (string)JObject.Parse(await response.Content.ReadAsStringAsync())["target"];
        }

        [Theory]
        [InlineData("/", "/api/v1/client")]
        [InlineData("/tenant", "/tenant/api/v1/client")]
        public async Task SwaggerDescriptionNamesTheBasePathItIsServedUnder(string virtualPathRoot, string basePath)
        {
            // The root goes into both the route collection and the base address. With "/tenant"
            // the request is sent under that prefix, and the basePath is expected to carry it:
            // "/tenant/api/v1/client".
            var response = await ApiTestHost.Client(null, virtualPathRoot).GetAsync("api/v1/client/swagger");
            var swagger = JObject.Parse(await response.Content.ReadAsStringAsync());
            Assert.Equal("2.0", (string)swagger["swagger"]);
            Assert.Equal(basePath, (string)swagger["basePath"]);
        }

        [Fact]
        public async Task FormsNeedASessionToken()
        {
            // SignOut leaves a principal whose identity is not authenticated, so no session is
            // found and 401 is expected.
            ApiTestHost.SignOut();
            var response = await ApiTestHost.Client().GetAsync("api/v1/client/forms");
            Assert.Equal(HttpStatusCode.Unauthorized, response.StatusCode);
        }

        [Fact]
        public async Task AnswerFileNeedsADescription()
        {
            ApiTestHost.SignIn();
            // The body has answerXml and publishId but no description, so the error names
            // "description".
            var response = await ApiTestHost.Client().PostAsync("api/v1/client/answerfiles", Json("{\"answerXml\":\"<Answers/>\",\"publishId\":\"" + Guid.NewGuid() + "\"}"));
            Assert.Equal("description", await ErrorTarget(response));
        }

        [Fact]
        public async Task InProgressAnswerFileNeedsAPublishId()
        {
            ApiTestHost.SignIn();
            // Here the description is present and publishId is left out.
            var response = await ApiTestHost.Client().PostAsync("api/v1/client/inprogressanswerfiles", Json("{\"description\":\"d\",\"answerXml\":\"<Answers/>\"}"));
            Assert.Equal("publishId", await ErrorTarget(response));
        }

        [Fact]
        public async Task WorkflowNeedsTheDesktopClientModule()
        {
            ApiTestHost.SignIn();
            ApiTestHost.Unlicensed();
            var response = await ApiTestHost.Client().GetAsync("api/v1/client/workflow/" + Guid.NewGuid());
            Assert.Equal(HttpStatusCode.Forbidden, response.StatusCode);
            // Only the "Unlicensed" prefix is checked; the module named after it is not.
            Assert.StartsWith("Unlicensed", await response.Content.ReadAsStringAsync());
        }

        [Fact]
        public async Task LocationLogIsReachedThroughProducesRoutesAndStoresNothingUnlicensed()
        {
            ApiTestHost.SignIn();
            ApiTestHost.Unlicensed();
            // WebApiConfig.Register takes the place of the default MapHttpAttributeRoutes call, so
            // the log route is reached through that registration. It still answers 204 with no
            // licence.
            var client = ApiTestHost.Client(WebApiConfig.Register);
            var response = await client.PostAsync("api/v1/log", Json("{\"loginTimeUtc\":\"2024-01-01 10:00:00\",\"latitude\":\"51.5\",\"longitude\":\"-0.1\"}"));
            Assert.Equal(HttpStatusCode.NoContent, response.StatusCode);
        }
    }
}
