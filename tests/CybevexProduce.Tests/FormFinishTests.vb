Imports System.IO
Imports System.Security.Claims
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Mvc
Imports System.Web.Routing
Imports System.Web.SessionState

''' <summary>
''' Filling in and finishing a form (TestForm.xtf) as the form page posts it: WizardController's actions with their
''' binders and filters, the answers rendered by Produce's own views, in an ASP.NET application domain over a copy
''' of the web root, with the data layer on the SQL Server stand-in (an empty database).
''' </summary>
Public Class FormFinishTests
    Private Shared ReadOnly Form As FormHost = ProduceWebRoot.Host(Of FormHost)(ProduceWebRoot.Copy("FormWebRoot", GetType(SqlServer.Program)))

    <Fact>
    Public Sub RequiredAnswerLeftEmptyShowsTheMessageAndThePageStays()
        Dim log = Form.Start()

        Dim page = Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=&Q2=&Q4=")

        Assert.Contains("<h2>Customer</h2>", page)
        Assert.Matches("<span id=""error_Q1"" class=""wrn""> \S", page)
    End Sub

    <Fact>
    Public Sub GenerateFromTheFinishPageAnswersTheProgressPageScript()
        Dim log = Form.Start()
        Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=Ada&Q2=3&Q4=no")
        Dim finish = Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=2&hidCurrentRepeat=0&custAction=")

        ' The fields the finish page's form posts with its Generate button (no location is known: no cookies).
        Dim fields = Regex.Matches(finish, "<input type=""hidden"" name=""([^""]*)"" value=""([^""]*)""").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value)).ToList()
        Dim generate = Regex.Match(finish, "<button type=""submit"" name=""([^""]+)"" value=""([^""]*)"" formaction=""/Wizard/WizardAction""")
        fields.Add(generate.Groups(1).Value & "=" & generate.Groups(2).Value)
        Dim answer = Form.Post(log, "WizardAction", String.Join("&", fields))

        Assert.Matches("^<script type=""text/javascript"">wiz.formIsDirty=false;window.location='/GenerateProgress\?JobGuid=[0-9a-f-]{36}&", answer)
    End Sub
End Class

''' <summary>
''' Runs in the web root's application domain: one signed-in user's session, and WizardController's actions run by
''' MVC for posted forms, as a request would run them.
''' </summary>
Public Class FormHost
    Inherits MarshalByRefObject

    Private ReadOnly Items As New SessionStateItemCollection()

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub New()
        ProduceWebRoot.StartApplication("Web.config")
        ' The user's business unit is read through the controller's cache (the stand-in database has no rows).
        Runtime.Caching.MemoryCache.Default.Set("b0000000-0000-0000-0000-0000000000b1TenantKey", Talrarix.Encryption.Security.AppEncrypt(Guid.NewGuid().ToString()), DateTimeOffset.MaxValue)
    End Sub

    ''' <summary>A new form session in the user's session, as the QA action leaves it; its project log guid.</summary>
    Public Function Start() As Guid
        Dim wizard = ProduceWebRoot.FormSession("TestForm.xtf")
        wizard.ProjectGroupGuid = New Guid("e0000000-0000-0000-0000-0000000000e1")
        wizard.CurrentPageIndex = 0
        Cybevex.Produce.General.SetWizardSession(New HttpSessionStateWrapper(Request("Wizard/QA", Nothing, New StringWriter()).Session), wizard.ProjectLog, wizard)
        Return wizard.ProjectLog
    End Function

    ''' <summary>The answer of Wizard/{action} to a posted form.</summary>
    Public Function Post(log As Guid, action As String, form As String) As String
        Dim output As New StringWriter()
        Dim http = Request("Wizard/" & action, form, output)
        Dim route As New RouteData()
        route.Values("controller") = "Wizard"
        route.Values("action") = action
        Dim controller As System.Web.Mvc.Async.IAsyncController = New Cybevex.Produce.WizardController()
        controller.EndExecute(controller.BeginExecute(New RequestContext(New HttpContextWrapper(http), route), Nothing, Nothing))
        http.Response.Flush()
        Return output.ToString()
    End Function

    Protected Function Request(page As String, form As String, output As StringWriter) As HttpContext
        Dim http As New HttpContext(New PostRequest(page, form, output))
        SignIn(http)
        SessionStateUtility.AddHttpSessionStateToContext(http, New HttpSessionStateContainer("s", Items, New HttpStaticObjectsCollection(), 20, False, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = http
        Return http
    End Function

    ''' <summary>The request's user (and the thread's): the user of business unit b0000000-...-b1, signed in by forms.</summary>
    Public Shared Sub SignIn(http As HttpContext)
        Dim user As New ClaimsPrincipal(New ClaimsIdentity({
            New Claim(ClaimTypes.NameIdentifier, "a0000000-0000-0000-0000-0000000000a1", ClaimValueTypes.String, "Talrarix"),
            New Claim("BusinessUnit", "b0000000-0000-0000-0000-0000000000b1", ClaimValueTypes.String, "Talrarix"),
            New Claim("UserId", "7", ClaimValueTypes.String, "Talrarix"),
            New Claim("http://schemas.microsoft.com/accesscontrolservice/2010/07/claims/identityprovider", "Forms")}, "Forms"))
        http.User = user
        Threading.Thread.CurrentPrincipal = user
    End Sub

    ''' <summary>A request for the page; a POST of the form when one is given.</summary>
    Private Class PostRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly Body As Byte()

        Public Sub New(page As String, form As String, output As TextWriter)
            MyBase.New(page, "", output)
            If form IsNot Nothing Then Body = Text.Encoding.UTF8.GetBytes(form)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(Body Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If Body IsNot Nothing AndAlso index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If Body IsNot Nothing AndAlso index = HeaderContentLength Then Return Body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class
End Class
