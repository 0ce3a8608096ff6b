/*
 * Exercises the admin Web API controllers through ApiTestHost's in-memory server. It checks route
 * coverage, the swagger description, permission and licence refusals, and request validation. Each
 * test signs in a principal with chosen permissions on the current thread, sends one request and
 * reads the status code or the JSON error's "target" field. Tests run one at a time because the
 * principal, the licence cache and SqlStandIn's dump are static.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web.Http;
using Cybevex.ApiControllers.Common.Tests;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.AdminApiControllers.Tests
{
    public class AdminApiTests
    {
        public AdminApiTests()
        {
            // The controllers' assembly must be loaded before the routes are mapped.
            Assert.NotNull(typeof(AdminSwaggerController).Assembly);
        }

        private static StringContent Json(string json)
        {
            return new StringContent(json, Encoding.UTF8, "application/json");
        }

        /// <summary>
        /// A 400 is asserted first, so a wrong status fails here rather than on a missing field; a
        /// body without "target" yields null.
        /// </summary>
        private static async Task<string> ErrorTarget(HttpResponseMessage response)
        {
            Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
            return (string)JObject.Parse(await response.Content.ReadAsStringAsync())["target"];
        }

        [Fact]
        public void EveryAdminControllerIsReachedByARoute()
        {
            // Every concrete ApiController type in the assembly that holds AdminSwaggerController
            // is collected.
            var controllers = typeof(AdminSwaggerController).Assembly.GetTypes().Where(t => typeof(ApiController).IsAssignableFrom(t) && !t.IsAbstract).ToList();
            var config = new HttpConfiguration();
            config.MapHttpAttributeRoutes();
            config.EnsureInitialized();

            // The API explorer gives one description per routed action. Projecting each to its
            // controller type and removing duplicates leaves the controllers that at least one
            // attribute route reaches.
            var routed = config.Services.GetApiExplorer().ApiDescriptions.Select(d => d.ActionDescriptor.ControllerDescriptor.ControllerType).Distinct().ToList();

            Assert.NotEmpty(controllers);
            // Except leaves each controller with no route, so the result must be empty; NotEmpty
            // above stops the test from passing when no controller is found.
            Assert.Empty(controllers.Except(routed));
        }

        [Fact]
        public async Task SwaggerDescriptionIsServed()
        {
            var response = await ApiTestHost.Client().GetAsync("api/v1/admin/swagger");
            var swagger = JObject.Parse(await response.Content.ReadAsStringAsync());
            Assert.Equal("/api/v1/admin", (string)swagger["basePath"]);
        }

        [Fact]
        public async Task UserListNeedsTheUserPermission()
        {
            ApiTestHost.SignIn(Permissions.Design);
            var response = await ApiTestHost.Client().GetAsync("api/v1/admin/users");
            Assert.Equal(HttpStatusCode.Forbidden, response.StatusCode);
        }

        [Fact]
        public async Task WorkflowNeedsTheWorkflowModule()
        {
            ApiTestHost.SignIn(Permissions.Workflow);
            // Unlicensed caches an empty License under the business unit's key, so the module
            // check refuses even though the Workflow permission is held.
            ApiTestHost.Unlicensed();
            var response = await ApiTestHost.Client().DeleteAsync("api/v1/admin/workflow/" + Guid.NewGuid());
            Assert.Equal(HttpStatusCode.Forbidden, response.StatusCode);
            Assert.Equal("Unlicensed Workflow module", await response.Content.ReadAsStringAsync());
        }

        [Theory]
        [InlineData("api/v1/admin/groups", Permissions.User)]
        [InlineData("api/v1/admin/datasources", Permissions.Datasources)]
        [InlineData("api/v1/admin/customFields", Permissions.Design)]
        public async Task CreationNeedsAName(string route, Permissions permission)
        {
            ApiTestHost.SignIn(permission);
            // The body has a location but no name, so validation is expected to name "name".
            var response = await ApiTestHost.Client().PostAsync(route, Json("{\"location\":\"User\"}"));
            Assert.Equal("name", await ErrorTarget(response));
        }

        [Theory]
        [InlineData("api/v1/admin/contentfolders/", "spContent_UpdateContentFolder")]
        [InlineData("api/v1/admin/publishfolders/", "spProjectGrp_UpdateFolder")]
        public async Task AFolderWithAnUnknownGroupIsNotSaved(string route, string saveProcedure)
        {
            ApiTestHost.SignIn(Permissions.Publish);
            // The dump is emptied first so that Received sees only what this request sent.
            SqlStandIn.Clear();
            var request = new HttpRequestMessage(new HttpMethod("PATCH"), route + Guid.NewGuid()) { Content = Json("{\"name\":\"Letters\",\"groups\":[\"Sales\"]}") };
            var response = await ApiTestHost.Client().SendAsync(request);
            Assert.Equal("groups[0]", await ErrorTarget(response));
            // Received searches the dump for the hex of the procedure name's UTF-16 bytes, so
            // false means no call carrying that name reached the database.
            Assert.False(SqlStandIn.Received(saveProcedure));
        }
    }
}
