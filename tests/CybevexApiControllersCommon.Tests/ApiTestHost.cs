using System;
using System.Net.Http;
using System.Runtime.Caching;
using System.Security.Claims;
using System.Threading;
using System.Web.Http;
using Cybevex.Model;

namespace Cybevex.ApiControllers.Common.Tests
{
    /// <summary>
    /// In-memory Web API host with attribute routes, a signed-in principal as the session cookie
    /// gives it, and a business unit licence as LicenseController caches it.
    /// </summary>
    public static class ApiTestHost
    {
        public static readonly Guid BusinessUnit = Guid.NewGuid();
        public static readonly Guid User = Guid.NewGuid();

        public static HttpClient Client(Action<HttpConfiguration> register = null, string virtualPathRoot = "/")
        {
            var config = new HttpConfiguration(new HttpRouteCollection(virtualPathRoot));
            config.IncludeErrorDetailPolicy = IncludeErrorDetailPolicy.Always;
            if (register != null) register(config); else config.MapHttpAttributeRoutes();
            return new HttpClient(new HttpServer(config)) { BaseAddress = new Uri("http://localhost" + virtualPathRoot.TrimEnd('/') + "/") };
        }

        public static void SignIn(params Permissions[] roles)
        {
            var identity = new ClaimsIdentity("Test");
            identity.AddClaim(new Claim("BusinessUnit", BusinessUnit.ToString(), ClaimValueTypes.String, "Talrarix"));
            identity.AddClaim(new Claim(ClaimTypes.NameIdentifier, User.ToString(), ClaimValueTypes.String, "Talrarix"));
            foreach (var role in roles)
            {
                identity.AddClaim(new Claim("HasRole", role.ToString(), ClaimValueTypes.String, "Talrarix"));
            }
            Thread.CurrentPrincipal = new ClaimsPrincipal(identity);
        }

        public static void SignOut()
        {
            Thread.CurrentPrincipal = new ClaimsPrincipal(new ClaimsIdentity());
        }

        /// <summary>The business unit holds no valid licence (as LicenseController caches it): every module check refuses.</summary>
        public static void Unlicensed()
        {
            MemoryCache.Default.Set(BusinessUnit.ToString() + "LicenseV10", new Cybevex.Model.License(), DateTimeOffset.UtcNow.AddMinutes(5));
        }
    }
}
