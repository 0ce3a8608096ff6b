/*
 * Checks how SessionProperties reads its settings through the service locator: the session
 * timeout, cookie names built from an optional prefix, and which cookies ClearState expires.
 * UseSettings puts an in-memory configuration behind a ConfigLocator, which returns that
 * configuration whatever is asked for. Each SessionProperties call therefore sees the settings set
 * just before it. ClearState reads HttpContext.Current, so the last test builds a request and
 * response by hand.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using Cybevex.Auth;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

namespace CybevexAuth.Tests
{
    public class SessionPropertiesTests
    {
        private static void UseSettings(Dictionary<string, string> settings)
        {
            IConfigurationRoot config = new ConfigurationBuilder().AddInMemoryCollection(settings).Build();
            // The provider is replaced on every call, so the latest settings win.
            ServiceLocator.SetLocatorProvider(() => new ConfigLocator(config));
        }

        [Fact]
        public void TimeoutIsThirtyMinutesUnlessConfigured()
        {
            UseSettings(new Dictionary<string, string>());
            // An empty configuration gives 30 minutes. A "timeout" of "45" is then read as
            // minutes, not seconds.
            Assert.Equal(TimeSpan.FromMinutes(30), SessionProperties.Timeout());

            UseSettings(new Dictionary<string, string> { { "authentication:settings:timeout", "45" } });
            Assert.Equal(TimeSpan.FromMinutes(45), SessionProperties.Timeout());
        }

        [Fact]
        public void CookieNamesTakeTheConfiguredPrefix()
        {
            UseSettings(new Dictionary<string, string> { { "authentication:settings:cookiePrefix", "Ix" } });
            Assert.Equal("IxAuth", SessionProperties.CookieName());
            // Prefix "Ix" goes in front of each name: "Auth" becomes "IxAuth", the first chunk
            // adds "C1", and the Windows cookie is "IxWAuth".
            Assert.Equal("IxAuthC1", SessionProperties.CookieNameChunk1());
            Assert.Equal("IxWAuth", SessionProperties.WinCookieName());

            // Without a prefix the plain names are used.
            UseSettings(new Dictionary<string, string>());
            Assert.Equal("Auth", SessionProperties.CookieName());
        }

        [Fact]
        public void ClearStateExpiresOnlyTheCookiesTheBrowserSent()
        {
            UseSettings(new Dictionary<string, string> { { "authentication:settings:cookiePrefix", "Ix" } });
            // Gives System.Web the application path an ASP.NET host would set.
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory);
            var request = new HttpRequest("", "http://host/", "");
            // Only "IxAuth" is sent by the browser in this request.
            request.Cookies.Add(new HttpCookie("IxAuth", "a"));
            var response = new HttpResponse(new StringWriter());
            HttpContext.Current = new HttpContext(request, response);

            SessionProperties.ClearState();

            // "TempId" was not sent, so no cookie is written for it; the sent "IxAuth" comes back
            // with an expiry in the past.
            Assert.DoesNotContain("TempId", response.Cookies.AllKeys);
            Assert.True(response.Cookies["IxAuth"].Expires < DateTime.UtcNow);
        }

        /// <summary>
        /// Answers every service request with the one configuration, ignoring the type and key.
        /// </summary>
        private class ConfigLocator : ServiceLocatorImplBase
        {
            private readonly IConfigurationRoot m_Config;
            public ConfigLocator(IConfigurationRoot config) { m_Config = config; }
            protected override object DoGetInstance(Type serviceType, string key) { return m_Config; }
            protected override IEnumerable<object> DoGetAllInstances(Type serviceType) { return new object[] { m_Config }; }
        }
    }
}
