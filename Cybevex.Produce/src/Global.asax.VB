Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Cybevex.Extension
Imports Cybevex.QAWizard.Design
Imports System.Web.Configuration
Imports Cybevex.Extension.IdentityBuiltin
Imports Cybevex.ApiControllers
Imports Cybevex.Common
Imports Talrarix.MvcControllers
Imports System.Web.Helpers
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.ExtensionService
Imports Cybevex.License
Imports Microsoft.Practices.ServiceLocation
Imports Microsoft.Extensions.Configuration
Imports System.Runtime.CompilerServices
Imports ConfigurationBuilder = Microsoft.Extensions.Configuration.ConfigurationBuilder
Imports ConfigurationManager = System.Configuration.ConfigurationManager
Public Class Global_asax
  Inherits System.Web.HttpApplication

  Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
    ' Fires when the application is started
    ViewEngines.Engines.Clear()
    ViewEngines.Engines.Add(New RazorViewEngine())

    Dim module_ As New ProduceServiceModule()

    Dim configurationBuilder = New ConfigurationBuilder()

    configurationBuilder.SetBasePath(Server.MapPath("~"))

    '1) Update connection strings to latest format
    Dim connectionString As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("ConnectionString")
    If connectionString IsNot Nothing Then
      Dim legacyConString = Common.Functions.GetProviderlessConnectionString(connectionString.ConnectionString)
      Dim dictionary = New Dictionary(Of String, String) From {
        {"ConnectionStrings:DefaultConnection", legacyConString}
      }
      configurationBuilder.AddInMemoryCollection(dictionary)
    End If

    '2) Add provider json setting
    configurationBuilder.AddJsonFile("appsettings.json", optional:=False, reloadOnChange:=True)

    '3) Add environment variables (for azure etc)
    configurationBuilder.AddEnvironmentVariables()

    Dim configuration = configurationBuilder.Build()

    Dim reloadToken = configuration.GetReloadToken()
    reloadToken.RegisterChangeCallback(AddressOf ReloadConfiguration, Nothing)

    module_.BindSingleton(GetType(IConfigurationRoot), configuration)
    Dim provider = New BasicIocLocator(module_)
    ServiceLocator.SetLocatorProvider(Function() provider)

    GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
    FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
    RouteConfig.RegisterRoutes(RouteTable.Routes)
    LicenseOptions.SetLicense()

    InitExtensions()
    JobScheduler.Start()

    AntiForgeryConfig.SuppressXFrameOptionsHeader = True
    MvcHandler.DisableMvcResponseHeader = True
    AuditLogger.AppName = "Produce"
    AuditLogger.SetupLogger()

    'Call htmlsanitizer to preload library for faster response on first request
    Common.HtmlParsing.Sanitize("<br />")
  End Sub

  Private Sub ReloadConfiguration(callback As Object)
    ExtensionService.ExtensionService.ClearExtensions()
    InitExtensions()
  End Sub

  Private Sub InitExtensions()
    Try
      ExtensionService.ExtensionService.LoadExtensions()

      Dim authentication = DirectCast(ConfigurationManager.GetSection("system.web/authentication"), AuthenticationSection)
      If authentication.Mode = AuthenticationMode.Windows Then
        If Not ExtensionService.ExtensionService.HasIdentityExtensions Then ExtensionService.ExtensionService.RegisterIdentityExtension(New WindowsIdentity)
      Else
        If Not ExtensionService.ExtensionService.HasIdentityExtensions Then ExtensionService.ExtensionService.RegisterIdentityExtension(New SamlIdentity("Produce"))
        If ExtensionService.ExtensionService.ActiveFormsIdentityExtension() Is Nothing Then ExtensionService.ExtensionService.RegisterIdentityExtension(New TalrarixFormsIdentity)
      End If

      ExtensionService.ExtensionService.RegisterExtensions()
    Catch ex As Exception
      Dim innerEx = ex

      If TypeOf ex Is ConfigurationErrorsException Then
        If ex.InnerException IsNot Nothing Then
          If TypeOf ex.InnerException Is System.Reflection.TargetInvocationException Then
            If ex.InnerException.InnerException IsNot Nothing Then
              innerEx = ex.InnerException.InnerException
            End If
          End If
        End If
      End If

      EventLogController.Log("Provider Error :" & vbNewLine & vbNewLine & innerEx.Message, EventLevel.Errored)

      Throw innerEx
    End Try
  End Sub

  Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
    ' Fires when the session is started
  End Sub

  Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
    ' Async actions go on with their request after an Await (the runtime's own context wins where there is one).
    If Threading.SynchronizationContext.Current Is Nothing Then Threading.SynchronizationContext.SetSynchronizationContext(New RequestSynchronizationContext(Context))
    Dim cookie As HttpCookie
    If Not String.IsNullOrEmpty(Request.QueryString("lang")) AndAlso IsValidCulture(Request.QueryString("lang")) Then
      System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo(Request.QueryString("lang"), False)
      System.Globalization.CultureInfo.CurrentUICulture = New System.Globalization.CultureInfo(Request.QueryString("lang"), False)
      cookie = New HttpCookie("Culture", Request.QueryString("lang"))
      cookie.Path = "/"
      cookie.Expires = Date.UtcNow.AddMonths(2)
      cookie.HttpOnly = True
      Response.Cookies.Add(cookie)
      cookie = New HttpCookie("Language", Request.QueryString("lang"))
      cookie.Path = "/"
      cookie.Expires = Date.UtcNow.AddMonths(2)
      cookie.HttpOnly = True
      Response.Cookies.Add(cookie)
    Else
      Dim cultureCookie As String = Nothing
      Dim languageCookie As String = Nothing

      If Request.Cookies("Language") IsNot Nothing AndAlso Not String.IsNullOrEmpty(Request.Cookies("Language").Value) Then
        languageCookie = Request.Cookies("Language").Value
      End If

      If Request.Cookies("Culture") IsNot Nothing AndAlso Not String.IsNullOrEmpty(Request.Cookies("Culture").Value) Then
        cultureCookie = Request.Cookies("Culture").Value
        If String.IsNullOrEmpty(languageCookie) Then languageCookie = cultureCookie
      End If

      If Not String.IsNullOrEmpty(languageCookie) Then System.Globalization.CultureInfo.CurrentUICulture = New System.Globalization.CultureInfo(languageCookie, False)
      If Not String.IsNullOrEmpty(cultureCookie) Then System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo(cultureCookie, False)
    End If
  End Sub

  Private Function IsValidCulture(name As String) As Boolean
    Dim cultures = System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
    For Each culture In cultures
      If culture.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return True
    Next
    Return False
  End Function

End Class
