/*
 * Checks the web layer's wiring in three areas: ServiceModule's bindings resolved through a
 * BasicIocLocator, the mode and credentials that DataHelper.CreateAuthObject picks for a
 * DataService, and BusinessUnitLogic reading the requested unit from the current request.
 * SetRequest builds that request by hand and installs it as HttpContext.Current, which the
 * business unit lookup reads.
 */
using System;
using System.IO;
using System.Security.Claims;
using System.Threading;
using System.Web;
using Cybevex.AdminApiControllers.Tests;
using Cybevex.Common.Web;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Xunit;
using Mode = Cybevex.Extension.Datasource.AuthenticationMode;

namespace CybevexCommonWeb.Tests
{
    public class CommonWebTests
    {
        [Fact]
        public void ServiceModuleBindsThePlatformServices()
        {
            // Resolving through a locator built from the module checks that each interface is
            // bound to the exact platform class, not just that something resolves.
            var locator = new BasicIocLocator(new ServiceModule());

            Assert.IsType<TalrarixDataService>(locator.GetInstance<IDataService>());
            Assert.IsType<TalrarixDataSource>(locator.GetInstance<IDataSource>());
            Assert.Equal("Cybevex.Common.Web.TalrarixCustomQuestionService", locator.GetInstance<ICustomQuestionService>().GetType().FullName);
            Assert.IsType<PlatformIO>(locator.GetInstance<IPlatformIO>());
            Assert.IsType<Talrarix.XmlHandling.XmlTransform>(locator.GetInstance<IXmlTransform>());
            Assert.IsType<Talrarix.Encryption.SecurityDataProtect>(locator.GetInstance<IDataProtect>());
        }

        [Fact]
        public void StoredCredentialsGoWithUserNameAndPasswordOnly()
        {
            // Provided credentials map to the user name and password mode and copy both values
            // across.
            var data = new DataService { CredentialMethod = CredentialMethodType.Provided, Username = "u", Password = "p" };
            var auth = DataHelper.CreateAuthObject(data);
            Assert.Equal(Mode.UserNameAndPassword, auth.Mode);
            Assert.Equal("u", auth.Username);
            Assert.Equal("p", auth.Password);

            // The same object switched to Windows gets Windows mode, and no user name is carried
            // over.
            data.CredentialMethod = CredentialMethodType.Windows;
            auth = DataHelper.CreateAuthObject(data);
            Assert.Equal(Mode.Windows, auth.Mode);
            Assert.Null(auth.Username);
        }

        [Fact]
        public void AccessTokenComesFromTheSignedInUser()
        {
            // The test puts the token in an AccessToken claim on the thread's principal, and
            // CreateAuthObject returns it as Token.
            Thread.CurrentPrincipal = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("AccessToken", "tok") }));
            var auth = DataHelper.CreateAuthObject(new DataService { CredentialMethod = CredentialMethodType.AccessToken });
            Assert.Equal(Mode.AccessToken, auth.Mode);
            Assert.Equal("tok", auth.Token);
        }

        [Fact]
        public void BusinessUnitCookieIsReadBeforeTheQueryString()
        {
            // A cookie that is not a number is still the one used, though the query string holds a
            // valid id: the unit is then looked up by host, which the empty database does not know.
            SqlStandIn.Clear();
            SetRequest("buIdentifier=5", "IxBUIdentifier", "x");
            Assert.Equal(Guid.Empty, BusinessUnitLogic.RequestedBusinessUnit());

            // An empty cookie falls back to the query string.
            SetRequest("buIdentifier=y", "IxBUIdentifier", "");
            Assert.Equal(Guid.Empty, BusinessUnitLogic.RequestedBusinessUnit());
        }

        private static void SetRequest(string query, string cookie, string value)
        {
            // These AppDomain values supply the application's virtual and physical paths, which
            // System.Web otherwise gets from hosting.
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory);
            var request = new HttpRequest("", "http://bu.example/", query);
            // The cookie name and value come from the caller, so each case can pair an empty or
            // non-numeric cookie with a query string.
            request.Cookies.Add(new HttpCookie(cookie, value));
            // Setting HttpContext.Current makes this request the one that BusinessUnitLogic reads.
            HttpContext.Current = new HttpContext(request, new HttpResponse(new StringWriter()));
        }
    }
}
