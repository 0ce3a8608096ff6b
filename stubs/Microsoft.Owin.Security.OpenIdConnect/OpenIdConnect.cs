// Stand-in for Microsoft.Owin.Security.OpenIdConnect (Katana's OpenID Connect sign-in middleware) and for
// Microsoft.IdentityModel.Protocols.OpenIdConnectMessage. A challenge (401 in active mode, or an explicit
// challenge) sends the browser to the provider's authorize endpoint, after the RedirectToIdentityProvider
// notification. The provider's answer is not accepted: without the token library no id_token can be
// validated, so nobody is ever signed in through it. The message carries only the fields callers use.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Protocols;
using Microsoft.Owin;
using Microsoft.Owin.Infrastructure;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.Infrastructure;
using Microsoft.Owin.Security.Notifications;
using Microsoft.Owin.Security.OpenIdConnect;
using Owin;

namespace Microsoft.IdentityModel.Protocols
{
    public class OpenIdConnectMessage
    {
        public string IssuerAddress { get; set; }
        public string ClientId { get; set; }
        public string RedirectUri { get; set; }
        public string PostLogoutRedirectUri { get; set; }
        public string ResponseType { get; set; }
        public string ResponseMode { get; set; }
        public string Scope { get; set; }
        public string State { get; set; }
        public string Nonce { get; set; }
        public string Prompt { get; set; }
        public string LoginHint { get; set; }
        public string DomainHint { get; set; }
        public string IdTokenHint { get; set; }
        public string RequestType { get; set; }

        /// <summary>The authorize address with the set fields as query values.</summary>
        public string CreateAuthenticationRequestUrl()
        {
            var values = new Dictionary<string, string>
            {
                { "client_id", ClientId }, { "redirect_uri", RedirectUri }, { "response_type", ResponseType },
                { "response_mode", ResponseMode }, { "scope", Scope }, { "state", State }, { "nonce", Nonce },
                { "prompt", Prompt }, { "login_hint", LoginHint }, { "domain_hint", DomainHint }, { "id_token_hint", IdTokenHint }
            };
            string query = string.Join("&", values.Where(v => !string.IsNullOrEmpty(v.Value))
                .Select(v => Uri.EscapeDataString(v.Key) + "=" + Uri.EscapeDataString(v.Value)));
            return IssuerAddress + (IssuerAddress != null && IssuerAddress.Contains("?") ? "&" : "?") + query;
        }
    }
}

namespace Microsoft.Owin.Security.OpenIdConnect
{
    public static class OpenIdConnectAuthenticationDefaults
    {
        public const string AuthenticationType = "OpenIdConnect";
    }

    public class OpenIdConnectAuthenticationNotifications
    {
        public Func<RedirectToIdentityProviderNotification<OpenIdConnectMessage, OpenIdConnectAuthenticationOptions>, Task> RedirectToIdentityProvider { get; set; }
        public Func<SecurityTokenValidatedNotification<OpenIdConnectMessage, OpenIdConnectAuthenticationOptions>, Task> SecurityTokenValidated { get; set; }
        public Func<AuthenticationFailedNotification<OpenIdConnectMessage, OpenIdConnectAuthenticationOptions>, Task> AuthenticationFailed { get; set; }
    }

    public class OpenIdConnectAuthenticationOptions : AuthenticationOptions
    {
        public OpenIdConnectAuthenticationOptions() : base(OpenIdConnectAuthenticationDefaults.AuthenticationType)
        {
            AuthenticationMode = AuthenticationMode.Active;
            ResponseType = "code id_token";
            Scope = "openid profile";
            Notifications = new OpenIdConnectAuthenticationNotifications();
        }

        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string Authority { get; set; }
        public string MetadataAddress { get; set; }
        public string RedirectUri { get; set; }
        public string PostLogoutRedirectUri { get; set; }
        public string ResponseType { get; set; }
        public string Scope { get; set; }
        public string SignInAsAuthenticationType { get; set; }
        public bool UseTokenLifetime { get; set; }
        public ICookieManager CookieManager { get; set; }
        public OpenIdConnectAuthenticationNotifications Notifications { get; set; }
    }

    public static class OpenIdConnectAuthenticationExtensions
    {
        public static IAppBuilder UseOpenIdConnectAuthentication(this IAppBuilder app, OpenIdConnectAuthenticationOptions options)
        {
            return app.Use(typeof(OpenIdConnectAuthenticationMiddleware), app, options);
        }
    }

    public class OpenIdConnectAuthenticationMiddleware : AuthenticationMiddleware<OpenIdConnectAuthenticationOptions>
    {
        /// <summary>
        /// The app argument is ignored; the library's middleware uses it to fill an empty
        /// SignInAsAuthenticationType with the app's default sign-in type.
        /// </summary>
        public OpenIdConnectAuthenticationMiddleware(OwinMiddleware next, IAppBuilder app, OpenIdConnectAuthenticationOptions options) : base(next, options)
        {
        }

        protected override AuthenticationHandler<OpenIdConnectAuthenticationOptions> CreateHandler()
        {
            return new OpenIdConnectAuthenticationHandler();
        }
    }

    /// <summary>
    /// Only challenges are handled here: unlike the library, a sign-out is not sent on to the
    /// provider's end-session endpoint with PostLogoutRedirectUri.
    /// </summary>
    internal class OpenIdConnectAuthenticationHandler : AuthenticationHandler<OpenIdConnectAuthenticationOptions>
    {
        /// <summary>No provider answer is accepted (see the file's top).</summary>
        protected override Task<AuthenticationTicket> AuthenticateCoreAsync()
        {
            return Task.FromResult<AuthenticationTicket>(null);
        }

        protected override async Task ApplyResponseChallengeAsync()
        {
            if (Response.StatusCode != 401 || Helper.LookupChallenge(Options.AuthenticationType, Options.AuthenticationMode) == null)
            {
                return;
            }

            // The library takes the authorize address from the provider's discovery metadata, not
            // from Authority plus "/authorize".
            string authority = (Options.Authority ?? string.Empty).TrimEnd('/');
            // Unlike the library, this stub sets no State, Nonce or nonce cookie, and ResponseMode
            // stays empty rather than form_post.
            var message = new OpenIdConnectMessage
            {
                IssuerAddress = authority + "/authorize",
                ClientId = Options.ClientId,
                RedirectUri = Options.RedirectUri ?? Request.Scheme + "://" + Request.Host + Request.PathBase + "/",
                ResponseType = Options.ResponseType,
                Scope = Options.Scope,
                RequestType = "Authentication"
            };

            var notification = new RedirectToIdentityProviderNotification<OpenIdConnectMessage, OpenIdConnectAuthenticationOptions>(Context, Options)
            {
                ProtocolMessage = message
            };
            if (Options.Notifications?.RedirectToIdentityProvider != null)
            {
                await Options.Notifications.RedirectToIdentityProvider(notification);
            }

            if (!notification.HandledResponse)
            {
                Response.Redirect(notification.ProtocolMessage.CreateAuthenticationRequestUrl());
            }
        }
    }
}
