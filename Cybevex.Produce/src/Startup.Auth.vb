' Sets up the OWIN pipeline, in which forwarded-header handling, pre-auth work, authentication,
' post-auth work and Web Forms run in that order. Authentication depends on the web.config
' authentication mode: Windows mode adds only a cookie and the custom auth middleware, while other
' modes set up cookie auth with optional OpenID Connect twice, once on a separate /api branch and
' once for the rest. OpenID Connect is added only when a ClientId is configured, and its sign-ins
' are stored in the ApplicationCookie built by CreateCookieOptions.
Imports System.Configuration
Imports System.IdentityModel.Tokens
Imports System.Web.Configuration
Imports Talrarix.MvcControllers.Middleware
Imports Cybevex.Auth
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Owin
Imports ConfigurationManager = System.Configuration.ConfigurationManager

Public Class Startup

    Public Sub ConfigureAuth(app As IAppBuilder)
        ' Settings come from the IConfigurationRoot registered with the service locator, which has
        ' to be set up before this runs.
        Dim config As IConfigurationRoot = Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance(Of IConfigurationRoot)()

        app.SetDefaultSignInAsAuthenticationType(CookieAuthenticationDefaults.AuthenticationType)

        If CType(ConfigurationManager.GetSection("system.web/authentication"), AuthenticationSection).Mode = System.Web.Configuration.AuthenticationMode.Windows Then
            Dim windowsCookieOptions = CreateCookieOptions()
            ' An empty LoginPath stops unauthenticated requests from being redirected to
            ' /Account/Login.
            windowsCookieOptions.LoginPath = New PathString()
            app.UseCookieAuthentication(windowsCookieOptions)
            app.Use(GetType(CustomAuthMiddleware))
        Else
            ' Clearing the map keeps incoming token claims under their original short names
            ' instead of mapped URI claim types.
            JwtSecurityTokenHandler.InboundClaimTypeMap.Clear()

            ' Requests under /api take this branch and do not return to the main pipeline, so the
            ' branch adds its own custom and post-auth middleware.
            app.Map(
                "/api", Sub(api)
                            Dim apiCookieOptions = CreateCookieOptions()
                            apiCookieOptions.LoginPath = New PathString()
                            api.UseCookieAuthentication(apiCookieOptions)
                            If Not String.IsNullOrEmpty(config("Authentication:OpenIDConnect:ClientId")) Then
                                Dim openIdOptions = CreateOpenIdConnectOptions(config)
                                ' In passive mode OpenID Connect acts on /api only when a
                                ' challenge names it, not on every 401.
                                openIdOptions.AuthenticationMode = Microsoft.Owin.Security.AuthenticationMode.Passive
                                api.UseOpenIdConnectAuthentication(openIdOptions)
                            End If
                            api.Use(GetType(CustomAuthMiddleware))
                            api.Use(GetType(TalrarixPostAuthMiddleware))
                        End Sub)


            ' Enable the application to use cookies to store information for the signed in user
            app.UseCookieAuthentication(CreateCookieOptions())

            'add OpenIDConnect support
            If Not String.IsNullOrEmpty(config("Authentication:OpenIDConnect:ClientId")) Then
                app.UseOpenIdConnectAuthentication(CreateOpenIdConnectOptions(config))
            End If

            app.Use(GetType(CustomAuthMiddleware))
        End If
    End Sub

    Private Function CreateCookieOptions() As CookieAuthenticationOptions
        Return New CookieAuthenticationOptions() With {
                      .AuthenticationType = "ApplicationCookie",
                      .LoginPath = New PathString("/Account/Login"),
                      .CookieName = SessionProperties.CookieName(),
                      .ExpireTimeSpan = SessionProperties.Timeout(),
                      .SlidingExpiration = True
                    }
    End Function

    Private Function CreateOpenIdConnectOptions(config As IConfigurationRoot) As OpenIdConnectAuthenticationOptions
        Dim scope = config("Authentication:OpenIDConnect:Scope")
        Dim responseType = config("Authentication:OpenIDConnect:ResponseType")

        ' Unset values fall back to the "openid profile" scope and the hybrid "code id_token"
        ' response type.
        If String.IsNullOrEmpty(scope) Then scope = "openid profile"
        If String.IsNullOrEmpty(responseType) Then
            responseType = "code id_token"
        End If

        Dim options As OpenIdConnectAuthenticationOptions = New OpenIdConnectAuthenticationOptions() With {
            .ClientId = config("Authentication:OpenIDConnect:ClientId"),
            .ClientSecret = config("Authentication:OpenIDConnect:ClientSecret"),
            .Authority = config("Authentication:OpenIDConnect:Authority"),
            .MetadataAddress = config("Authentication:OpenIDConnect:MetadataAddress")
        }
        options.AuthenticationType = "OpenIdConnect"
        options.AuthenticationMode = Microsoft.Owin.Security.AuthenticationMode.Active
        ' This must match the cookie AuthenticationType so validated sign-ins are written to that
        ' cookie.
        options.SignInAsAuthenticationType = "ApplicationCookie"
        options.ResponseType = responseType
        options.Scope = scope
        ' With this off, the sign-in cookie expires on the sliding Timeout from
        ' CreateCookieOptions rather than on the identity token's lifetime.
        options.UseTokenLifetime = False
        options.Notifications = New OpenIdConnectAuthenticationNotifications() With {
            .RedirectToIdentityProvider = AddressOf OpenIdConnectNotifications.RedirectToIdentityProvider,
            .SecurityTokenValidated = AddressOf OpenIdConnectNotifications.SecurityTokenValidated
        }

        Return options
    End Function

    Public Sub Configuration(app As IAppBuilder)
        app.Use(GetType(ForwardedHeadersMiddleware))
        app.Use(GetType(TalrarixPreAuthMiddleware))
        ConfigureAuth(app)
        app.Use(GetType(TalrarixPostAuthMiddleware))
        app.Use(GetType(WebFormsMiddleware))
    End Sub

End Class
