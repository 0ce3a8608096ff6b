/*
 * Checks the built-in identity extensions against made-up web requests. Request sets
 * HttpContext.Current to a request for the given URL and captures its output in a StringWriter.
 * Each test then asks an identity to validate a user or to process the request. The static
 * constructor loads the IdentityBuiltin extensions, registers the SAML and forms identities, and
 * touches the cache and the SQL client factory before any request context exists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using System.Web;
using Cybevex.Extension.BuiltinTests;
using Cybevex.Extension.IdentityExtension;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;
using ES = Cybevex.ExtensionService.ExtensionService;

namespace Cybevex.Extension.IdentityBuiltin.Tests
{
    public class IdentityTests
    {
        static IdentityTests()
        {
            TestSetup.LoadProduceExtensions("Cybevex.Extension.IdentityBuiltin");
            // Produce's start registers the identities itself (forms authentication mode).
            ES.RegisterIdentityExtension(new SamlIdentity("Produce"));
            ES.RegisterIdentityExtension(new TalrarixFormsIdentity());
            // Mono reads these through the web configuration once a request context exists, so
            // they are made ready before the first request below.
            System.Runtime.Caching.MemoryCache.Default.ToString();
            System.Data.Common.DbProviderFactories.GetFactory("System.Data.SqlClient");
        }

        /// <summary>
        /// Each call replaces HttpContext.Current, so only the latest request is current; the
        /// returned writer receives whatever the response writes.
        /// </summary>
        private static StringWriter Request(string url)
        {
            var response = new StringWriter();
            HttpContext.Current = new HttpContext(new HttpRequest("", url, ""), new HttpResponse(response));
            return response;
        }

        [Fact]
        public async Task TheFormsIdentityRefusesAnUnknownUser()
        {
            Request("http://localhost/Account/Login");

            var forms = ES.ActiveFormsIdentityExtension();

            Assert.IsType<TalrarixFormsIdentity>(forms);
            // An unknown user gives Guid.Empty rather than an exception.
            Assert.Equal(Guid.Empty, await forms.ValidateAndGetUserAsync("nobody", "secret"));
        }

        [Fact]
        public async Task LdapRefusesAnEmptyPassword()
        {
            // An empty password is refused with Guid.Empty.
            Assert.Equal(Guid.Empty, await new LDAPIdentity().ValidateAndGetUserAsync("ann", ""));
        }

        [Fact]
        public void LdapKeepsTheConfiguredServerForALoginWithADomain()
        {
            // The locator is swapped only around the constructor and restored straight after.
            // LDAPIdentity must therefore read its settings while being built, and the later
            // GetLdapPath call works on what it kept.
            var locator = ServiceLocator.Current;
            var module = new Cybevex.Common.Web.ServiceModule();
            module.BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                { "Authentication:LDAP:LdapPath", "LDAP://{{domain}}/DC={{domain}},DC=example" }
            }).Build());
            var configured = new BasicIocLocator(module);
            ServiceLocator.SetLocatorProvider(() => configured);
            var identity = new LDAPIdentity();
            ServiceLocator.SetLocatorProvider(() => locator);

            // m_Settings is private, so the field and its GetLdapPath method are reached by
            // reflection.
            var settings = typeof(LDAPIdentity).GetField("m_Settings", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(identity);
            var path = settings.GetType().GetMethod("GetLdapPath").Invoke(settings, new object[] { "CORP" });

            // The expected path has an empty host and "CORP" only in the DC part: the
            // server-position placeholder is not filled from the login's domain.
            Assert.Equal("LDAP:///DC=CORP,DC=example", path);
        }

        [Fact]
        public async Task SamlAnswersAMissingResponseWithTheFailurePage()
        {
            var response = Request("http://localhost/Account/SamlAuthenticate");

            var details = await new SamlIdentity("Produce").ProcessRequestAsync();
            // Flush pushes the buffered response into the StringWriter; before it, the page text
            // may not be there to check.
            HttpContext.Current.Response.Flush();

            Assert.Equal(RequestAction.Handled, details.RequestAction);
            Assert.Contains("<div style=\"text-align:center\">Your Cybevex login information is not valid.\nPlease seek technical support.</div>", response.ToString());
        }

        [Fact]
        public async Task WindowsLeavesARequestWithoutWindowsSignInAlone()
        {
            Request("http://localhost/Home");

            var details = await new WindowsIdentity().ProcessRequestAsync();

            // A request without Windows sign-in passes on with no login identity.
            Assert.Equal(RequestAction.Continue, details.RequestAction);
            Assert.Null(details.LoginIdentity);
        }
    }
}
