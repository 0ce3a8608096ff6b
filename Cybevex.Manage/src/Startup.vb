' Builds the OWIN pipeline for the site: Configuration places ConfigureAuth between the pre- and
' post-authentication middleware, and ConfigureAuth picks its setup from the authentication mode
' in web.config. In Windows mode one cookie middleware without a login redirect is used.
' Otherwise, requests under /api get their own branch with passive OpenID Connect, while the rest
' get a cookie with a login page and active OpenID Connect. Each cookie middleware gets fresh
' options from CreateCookieOptions, and OpenID Connect is added only when a client ID is
' configured.
Imports Cybevex.Auth
Imports Microsoft.AspNet.Identity
Imports Microsoft.IdentityModel.Protocols
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Owin

Public Class Startup
    Public Sub ConfigureAuth(app As IAppBuilder)
        Dim configFile = Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance(Of Microsoft.Extensions.Configuration.IConfigurationRoot)()

        ' Enable the application to use a cookie to store information for the signed in user
        ' This is required for all authentication methods.

        Dim authSettings As System.Web.Configuration.AuthenticationSection
        authSettings = System.Configuration.ConfigurationManager.GetSection("system.web/authentication")
        ' Fallback sign-in type for middleware that names none; the OpenID Connect options set
        ' their own.
        app.SetDefaultSignInAsAuthenticationType(CookieAuthenticationDefaults.AuthenticationType)

        If (authSettings.Mode = System.Web.Configuration.AuthenticationMode.Windows) Then
            Dim cookieOptions = CreateCookieOptions()
            ' An empty login path stops the cookie middleware from turning 401 responses into
            ' redirects to a login page.
            cookieOptions.LoginPath = New PathString()
            app.UseCookieAuthentication(cookieOptions)
            app.Use(GetType(Talrarix.MvcControllers.Middleware.CustomAuthMiddleware))
        Else
            ' Keeps JWT claim names as the token issues them instead of mapping them to long claim
            ' type URIs.
            System.IdentityModel.Tokens.Jwt.JwtSecurityTokenHandler.DefaultInboundClaimTypeMap.Clear()

            ' Requests under /api run only this branch, so later middleware in the main pipeline,
            ' including the post-auth middleware added in Configuration, never sees them; the
            ' branch therefore adds its own.
            app.Map("/api",
                    Sub(api)
                        Dim apiCookieOptions = CreateCookieOptions()
                        apiCookieOptions.LoginPath = New PathString()
                        api.UseCookieAuthentication(apiCookieOptions)
                        If Not String.IsNullOrEmpty(configFile("Authentication:OpenIDConnect:ClientId")) Then
                            Dim oidcOptions = CreateOpenIdConnectOptions(configFile)
                            ' Passive mode means the API never redirects to the identity provider
                            ' automatically on a 401, only on an explicit challenge.
                            oidcOptions.AuthenticationMode = AuthenticationMode.Passive
                            api.UseOpenIdConnectAuthentication(oidcOptions)
                        End If

                        api.Use(GetType(Talrarix.MvcControllers.Middleware.CustomAuthMiddleware))

                        api.Use(GetType(TalrarixPostAuthMiddleware))
                    End Sub)


            app.UseCookieAuthentication(CreateCookieOptions())

            If Not String.IsNullOrEmpty(configFile("Authentication:OpenIDConnect:ClientId")) Then
                app.UseOpenIdConnectAuthentication(CreateOpenIdConnectOptions(configFile))
            End If

            app.Use(GetType(Talrarix.MvcControllers.Middleware.CustomAuthMiddleware))
        End If
    End Sub

    Private Function CreateCookieOptions() As CookieAuthenticationOptions
        Dim delegateApplyRedirect = New CookieAuthenticationProvider()
        Dim originalApplyRedirect = delegateApplyRedirect.OnApplyRedirect
        delegateApplyRedirect.OnApplyRedirect = Sub(context)
                                                    Dim uri = New Uri(context.RedirectUri, UriKind.Absolute)
                                                    context.RedirectUri = uri.PathAndQuery
                                                    originalApplyRedirect(context)
                                                End Sub

        ' Cookie name and lifetime come from SessionProperties, sliding expiration renews the
        ' cookie on activity, and the chunking manager splits a large cookie across several.
        Return New CookieAuthenticationOptions With {
            .AuthenticationType = DefaultAuthenticationTypes.ApplicationCookie,
            .LoginPath = New PathString("/Account/Login"),
            .CookieName = SessionProperties.CookieName,
            .ExpireTimeSpan = SessionProperties.Timeout,
            .SlidingExpiration = True,
            .Provider = delegateApplyRedirect,
            .CookieManager = New Microsoft.Owin.Host.SystemWeb.SystemWebChunkingCookieManager()
        }
    End Function

    Private Function CreateOpenIdConnectOptions(config As Microsoft.Extensions.Configuration.IConfigurationRoot) As Microsoft.Owin.Security.OpenIdConnect.OpenIdConnectAuthenticationOptions
        Dim scope As String = config("Authentication:OpenIDConnect:Scope")
        Dim responseType As String = config("Authentication:OpenIDConnect:ResponseType")
        ' A missing or empty scope or response type falls back to openid profile and code
        ' id_token.
        If (String.IsNullOrEmpty(scope)) Then
            scope = "openid profile"
        End If
        If (String.IsNullOrEmpty(responseType)) Then
            responseType = "code id_token"
        End If

        ' Signs in as the application cookie so the cookie middleware stores the identity, and
        ' UseTokenLifetime False keeps the cookie's own expiry instead of the token's.
        Return New OpenIdConnectAuthenticationOptions() With {
            .ClientId = config("Authentication:OpenIDConnect:ClientId"),
            .ClientSecret = config("Authentication:OpenIDConnect:ClientSecret"),
            .Authority = config("Authentication:OpenIDConnect:Authority"),
            .MetadataAddress = config("Authentication:OpenIDConnect:MetadataAddress"),
        .AuthenticationType = "OpenIdConnect",
        .AuthenticationMode = AuthenticationMode.Active,
        .SignInAsAuthenticationType = DefaultAuthenticationTypes.ApplicationCookie,
        .ResponseType = responseType,
        .Scope = scope,
        .UseTokenLifetime = False,
        .CookieManager = New Microsoft.Owin.Host.SystemWeb.SystemWebCookieManager(),
        .Notifications = New OpenIdConnectAuthenticationNotifications() With {
        .RedirectToIdentityProvider = AddressOf Talrarix.MvcControllers.Middleware.OpenIdConnectNotifications.RedirectToIdentityProvider,
        .SecurityTokenValidated = AddressOf Talrarix.MvcControllers.Middleware.OpenIdConnectNotifications.SecurityTokenValidated
        }
        }
    End Function

    ''' <summary>
    ''' Order matters: pre-auth middleware runs before any authentication, and the post-auth and web
    ''' forms middleware run after it.
    ''' </summary>
    Public Sub Configuration(app As IAppBuilder)
        app.Use(GetType(Talrarix.MvcControllers.Middleware.ForwardedHeadersMiddleware))
        app.Use(GetType(TalrarixPreAuthMiddleware))

        ConfigureAuth(app)

        app.Use(GetType(TalrarixPostAuthMiddleware))
        app.Use(GetType(Talrarix.MvcControllers.Middleware.WebFormsMiddleware))
    End Sub
End Class
