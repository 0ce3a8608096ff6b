Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure.Interception
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Mvc
Imports System.Web.Routing
Imports System.Web.SessionState
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Practices.ServiceLocation

''' <summary>
''' What the controllers set for a page and its view shows: the form page after a save and its step list (WizardController,
''' TestForm.xtf), the finish page and the home page's task list (HomeController), in ASP.NET application domains over
''' copies of the web root.
''' </summary>
Public Class ViewMessageTests
    ''' <summary>
    ''' The host is built once for the whole class, in the application domain that
    ''' ProduceWebRoot.Host opens over the SaveWebRoot copy. Every test here shares it, so each test
    ''' calls Start for a log of its own rather than relying on a fresh one.
    ''' </summary>
    Private Shared ReadOnly Form As SearchFormHost = ProduceWebRoot.Host(Of SearchFormHost)(ProduceWebRoot.Copy("SaveWebRoot", GetType(SqlServer.Program)))
    ''' <summary>
    ''' The task pages get their own copy, HomeWebRoot. The extra types passed are the ones whose
    ''' code TaskPagesHost calls inside that domain: DbInterception for OpenTask, and SqlRelay for
    ''' the answer-file list.
    ''' </summary>
    Private Shared ReadOnly Pages As TaskPagesHost = ProduceWebRoot.Host(Of TaskPagesHost)(ProduceWebRoot.Copy("HomeWebRoot", GetType(SqlServer.Program), GetType(DbInterception), GetType(Cybevex.Controller.Tests.SqlRelay)))

    <Fact>
    Public Sub SavingTheAnswersSaysSo()
        ' Start returns the form's log guid. Each Post passes it both as its argument and again in
        ' the hidLogGuid field.
        Dim log = Form.Start()

        ' This posts page 0's answers with a save description. The asserts expect the answer to
        ' stay on the Customer page and show the save message, not move to the next page.
        Dim page = Form.Post(log, "SaveAnswerFile", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=Ada&Q2=3&Q4=no&hidSaveDescription=Order+for+Ada")

        Assert.Contains("<h2>Customer</h2>", page)
        Assert.Contains("<p>Progress saved.</p>", page)
    End Sub

    <Fact>
    Public Sub TaskWithAnInProgressAnswerFileOffersItsDelete()
        ' The relay's answer-file row (id 21) and OpenTask's task carry the same RunId. The
        ' asserted form posts to DeleteInProgress with that row's id.
        Dim page = Pages.Index()

        Assert.Contains("<form action=""/Home/DeleteInProgress/21"" method=""post"">", page)
    End Sub

    <Fact>
    Public Sub FormPageSaysTheTaskWasReassignedOrIsNoLongerTheUsers()
        ' Each call turns on one flag and leaves the other off, so the two messages are checked
        ' apart.
        Assert.Contains("<p>Task successfully reassigned.</p>", Pages.FormPage(True, False))
        Assert.Contains("<p>No longer owns this task.</p>", Pages.FormPage(False, True))
    End Sub

    <Fact>
    Public Sub FormPageListsItsStepsAndKeepsItsPlaceOnAReload()
        Dim log = Form.Start()
        ' These fields post from page 2, the page that NextPage from page 0 leads to. They carry
        ' no answers and are reused by the reloads below.
        Dim fields = "hidLogGuid=" & log.ToString() & "&hidCurrentPage=2&hidCurrentRepeat=0&custAction="

        Dim nextPage = Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=Ada&Q2=3&Q4=no")
        ' Each step renders as a submit button to ReloadPage carrying its group in hidNextGroup.
        ' Its onclick sets hidNextRepeatIndex to -1 before the post.
        Assert.Contains("<button type=""submit"" formaction=""/Wizard/ReloadPage"" name=""hidNextGroup"" value=""0"" onclick=""this.form.elements.hidNextRepeatIndex.value = -1"">Customer</button>", nextPage)
        ' A page reached by NextPage has no keep-scroll marker; the ReloadPage answer on the next
        ' line has one.
        Assert.DoesNotContain("data-keep-scroll=""1""", nextPage)
        Assert.Contains("data-keep-scroll=""1""", Form.Post(log, "ReloadPage", fields))
        ' With hidNextGroup=0 the reload goes to group 0, whose heading is Customer.
        Assert.Contains("<h2>Customer</h2>", Form.Post(log, "ReloadPage", fields & "&hidNextGroup=0&hidNextRepeatIndex=-1"))
        ' These are page 0's answers with Q1 left blank. Reloading toward group 2 then shows the
        ' Customer step as Invalid in the step list.
        Dim emptied = "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=&Q2=3&Q4=no"
        Assert.Contains(">Customer</button> Invalid</li>", Form.Post(log, "ReloadPage", emptied & "&hidNextGroup=2&hidNextRepeatIndex=-1"))
        ' StateProviderCustomUI holds "<p>Archived</p>" after JavaScriptEncode, so the view's
        ' document.write carries <, > and / as \x3c, \x3e and \x2f.
        Assert.Contains("<script>document.write('\x3cp\x3eArchived\x3c\x2fp\x3e');</script>", Pages.FormPage(False, False))
    End Sub

    <Fact>
    Public Sub FinishPageShowsWhatTheControllerSetForIt()
        ' False takes the documents branch of FinishPage: DocFinishVisible, AllowRestart, the
        ' Download title and two files.
        Dim documents = Pages.FinishPage(False)
        Assert.Contains("<title>Order form - Download</title>", documents)
        ' HeaderVisible follows showWorkflow, so it is false here and no h1 is expected.
        Assert.DoesNotContain("<h1>", documents)
        Assert.Contains("<p>Some content in the documents has expired.</p>", documents)
        ' ActionTroubleshootingText holds markup, and the page shows it as markup, not encoded.
        Assert.Contains("<p><strong>Actions</strong>Mail sent</p>", documents)
        Assert.Contains("<h2>Download</h2>", documents)
        Assert.Contains("<h3>2 Files To Download</h3>", documents)
        ' ShowWorkflow keeps its default on this branch, so the hidden field reads False.
        Assert.Contains("<input type=""hidden"" name=""ShowWorkflow"" value=""False"" />", documents)
        Assert.Contains("<p class=""sign"">Sign here</p>", documents)
        Assert.Contains("gtag('config', 'G-1A2B3C');", documents)
        ' The Restart link carries the GroupID from the query that FinishPage gives SignedIn.
        Assert.Contains("<a href=""/wizard/e0000000-0000-0000-0000-0000000000e1/"">Restart</a>", documents)
        ' True takes the workflow branch: ProjectData becomes the h2 and WorkflowMessage the
        ' paragraph. AllowRestart is left unset, so no Restart link is expected.
        Dim workflow = Pages.FinishPage(True)
        Assert.Contains("<h2>Order form - Approve</h2>", workflow)
        Assert.Contains("<p>Thank you.</p>", workflow)
        Assert.DoesNotContain("Restart", workflow)
    End Sub

    <Fact>
    Public Sub SearchPagePicksARowIntoTheFormPageField()
        ' The log from StartProducts is one whose page 1 holds the data question Q5, as the
        ' asserts below show.
        Dim log = Form.StartProducts()

        Dim page = Form.Post(log, "ReloadPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=1&hidCurrentRepeat=0&custAction=")
        Assert.Contains("<input id=""Q5_hidSelectedIndex"" name=""Q5_hidSelectedIndex""", page)
        ' Group 1 takes the search path and group 2 the query up to its Data parameter. The query
        ' sits in an attribute as &amp;, so it is HTML-decoded before Page sends the GET.
        Dim search = Regex.Match(page, "wiz.openModal\('large', '/(Data/Search)\?([^']*&amp;Data=Q5_hidSelectedIndex)'\)")
        Assert.True(search.Success)
        ' The row button writes its index, 1, into the parent's Q5_hidSelectedIndex and closes the
        ' modal. The guid column is matched by pattern, not by value.
        Assert.Matches("<button type=""button"" onclick=""parent.document.getElementById\('Q5_hidSelectedIndex'\).value = 1; parent.wiz.closeLargeModal\(\)"">1</button></td> <td>[0-9a-f-]{36}</td>  <td>P-200</td>  <td>Oak dowel</td>",
                       Form.Page(search.Groups(1).Value, HttpUtility.HtmlDecode(search.Groups(2).Value)))
    End Sub

    <Fact>
    Public Sub AutoCompleteOfAFormNoLongerOpenListsNothing()
        Form.Start()
        ' The same fresh guid is used as fragment, question and log, so nothing started here
        ' matches it. The expected answer is an empty JSON array.
        Dim closed = Guid.NewGuid().ToString()

        Assert.Equal("[]", Form.Page("Data/AutoComplete", "term=a&fragmentGuid=" & closed & "&questionId=" & closed & "&logGuid=" & closed))
    End Sub

    <Fact>
    Public Sub ProgressPageAsksForItsJobsStatus()
        Dim log = Form.Start()
        Dim job = Guid.NewGuid()

        ' A fresh job guid is used, so the CheckStatus URL in the page can only have come from
        ' this request's query.
        Dim page = Form.Page("GenerateProgress/Index", "jobGuid=" & job.ToString() & "&logGuid=" & log.ToString())

        Assert.Contains("<p data-status=""/GenerateProgress/CheckStatus?jobGuid=" & job.ToString() & """>", page)
    End Sub
End Class

''' <summary>DataFormHost's form sessions, and the other controllers' pages run by MVC in the same session.</summary>
Public Class SearchFormHost
    Inherits DataFormHost

    ''' <summary>The answer of the action at this path (controller/action) to a GET with this query, run by MVC.</summary>
    Public Function Page(path As String, query As String) As String
        ' The response is written into output, which Page returns after the flush.
        Dim output As New StringWriter()
        Dim http As New HttpContext(New SimpleWorkerRequest(path, query, output))
        ' The new request takes the current context's user and session, so the controller runs in
        ' the same form session that the host's posts use.
        http.User = HttpContext.Current.User
        SessionStateUtility.AddHttpSessionStateToContext(http, SessionStateUtility.GetHttpSessionStateFromContext(HttpContext.Current))
        ' The current context is replaced, so code reading HttpContext.Current sees this request.
        HttpContext.Current = http
        Dim route As New RouteData()
        ' The path splits on "/" into controller and action. A path with no slash throws
        ' IndexOutOfRangeException at index 1.
        route.Values("controller") = path.Split("/"c)(0)
        route.Values("action") = path.Split("/"c)(1)
        Dim request As New RequestContext(New HttpContextWrapper(http), route)
        ' MVC's own controller factory resolves the controller by name, and Execute runs the
        ' action through to its result.
        ControllerBuilder.Current.GetControllerFactory().CreateController(request, path.Split("/"c)(0)).Execute(request)
        ' Flush pushes the buffered response into output before it is read.
        http.Response.Flush()
        Return output.ToString()
    End Function
End Class

''' <summary>
''' Runs in the web root's application domain, for a signed-in user: Home/Index run by MVC, with the user's open task (its
''' run 40000000-...-401) that Entity Framework reads and the user's in-progress answer file of that run (id 21) in the
''' answer file list (spAnswer_AnswerFileList); and the form page rendered by its view.
''' </summary>
Public Class TaskPagesHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The relay's answer-file row and OpenTask's task both carry this run.
    ''' </summary>
    Private Shared ReadOnly RunId As New Guid("40000000-0000-0000-0000-000000000401")

    ''' <summary>
    ''' Returning Nothing gives the remoting object an unlimited lease, so the proxy held by the
    ''' test class does not expire between tests.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub New()
        ProduceWebRoot.StartApplication("Web.config")
        ' The relay answers spAnswer_AnswerFileList with one row: id 21, a guid, RunId, and null
        ' in the other columns. What Start returns goes to Kernel as the port its connection
        ' string points at.
        Dim relay = Cybevex.Controller.Tests.SqlRelay.Start(ProduceWebRoot.StandIn.Port, "spAnswer_AnswerFileList",
            {"AnswerFile_ID", "AnswerFile_Guid", "Description", "InProgress", "RunDate", "User_Guid", "Template_Name", "Template_Group_Guid", "FirstLaunchTimeUtc", "MatchProjectVersion", "RunID"},
            {21, New Guid("30000000-0000-0000-0000-000000000303"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, RunId})
        ' ServiceLocator then resolves Produce's services through Kernel, with the connection
        ' string it binds.
        Dim locator As New Cybevex.QAWizard.Design.BasicIocLocator(New Kernel(relay))
        ServiceLocator.SetLocatorProvider(Function() locator)
        ' The interceptor is added for the whole domain. It changes only the commands its filter
        ' matches.
        DbInterception.Add(New OpenTask())
    End Sub

    Public Function Index() As String
        Dim output As New StringWriter()
        Dim http = SignedIn("Home/Index", output)
        Dim route As New RouteData()
        route.Values("controller") = "Home"
        route.Values("action") = "Index"
        ' HomeController is created and executed directly, not through the controller factory.
        DirectCast(New Cybevex.Produce.HomeController(), IController).Execute(New RequestContext(New HttpContextWrapper(http), route))
        http.Response.Flush()
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The form page (TestForm.xtf) as WizardController's save leaves it (RenderCurrentPage) after it reassigned the task
    ''' or found the task done.
    ''' </summary>
    Public Function FormPage(hasReassigned As Boolean, taskCompleted As Boolean) As String
        ' Only the request matters here; Render writes the view into its own writer.
        Dim http = SignedIn("Wizard/SaveAnswerFile", New StringWriter())
        Dim model As New Cybevex.Produce.PageViewModel(ProduceWebRoot.FormSession("TestForm.xtf"), 0, "Finish") With {.HasReassigned = hasReassigned, .ShowTaskCompletedMessage = taskCompleted,
            .StateProviderCustomUI = Microsoft.Security.Application.Encoder.JavaScriptEncode("<p>Archived</p>")}
        ' The "Page" view is found as a partial, so no layout wraps it.
        Return Render(http, "SaveAnswerFile", Function(context) ViewEngines.Engines.FindPartialView(context, "Page"), model)
    End Function

    ''' <summary>
    ''' The finish page (its view in the layout) as WizardController's Finish leaves it for a form of group e0000000-...-e1
    ''' whose documents were made (two to download, the download page title Download), or whose workflow moved on to Approve.
    ''' </summary>
    Public Function FinishPage(showWorkflow As Boolean) As String
        ' The query gives the request a fresh JobGuid and the GroupID that the Restart link shows.
        Dim http = SignedIn("Wizard/Finish", New StringWriter(), "JobGuid=" & Guid.NewGuid().ToString() & "&GroupID=e0000000-0000-0000-0000-0000000000e1")
        Dim model As New Cybevex.Produce.FinishViewModel With {.HeaderVisible = showWorkflow, .ProjectName = "Order form", .DefaultTitle = "Order form - Download",
            .ExpiredContentVisible = True, .ActionTroubleshootingText = "<strong>Actions</strong>Mail sent", .GoogleAnalyticsCode = "G-1A2B3C",
            .CustomUIText = "<p class=""sign"">Sign here</p>", .CreatedDocuments = New Cybevex.Model.DocumentCollection()}
        If showWorkflow Then
            model.ShowWorkflow = True
            model.WorkflowFinishVisible = True
            model.WorkflowDoneVisible = True
            model.ProjectData = "Order form - Approve"
            model.WorkflowMessage = "Thank you."
        Else
            model.DocFinishVisible = True
            model.AllowRestart = True
            model.PageTitle = "Download"
            model.DownloadCount = 2
            model.FileSummaryHeading = "2 Files To Download"
        End If
        ' FindView is given no master name, so the view's own layout applies.
        Return Render(http, "Finish", Function(context) ViewEngines.Engines.FindView(context, "Finish", Nothing), model)
    End Function

    ''' <summary>The view that WizardController's action finds, rendered with the model for the request.</summary>
    Private Shared Function Render(http As HttpContext, action As String, find As Func(Of ControllerContext, ViewEngineResult), model As Object) As String
        ' With controller Wizard in the route, MVC's view lookup searches the Wizard and Shared
        ' view folders for the name that find asks for.
        Dim route As New RouteData()
        route.Values("controller") = "Wizard"
        route.Values("action") = action
        Dim controller As New Cybevex.Produce.WizardController()
        controller.ControllerContext = New ControllerContext(New RequestContext(New HttpContextWrapper(http), route), controller)
        ' If no view is found, View is Nothing and the next step throws.
        Dim view = find(controller.ControllerContext).View
        Using writer As New StringWriter()
            ' ViewDataDictionary(model) makes the model the view's Model. The same writer goes to
            ' the ViewContext and to Render.
            view.Render(New ViewContext(controller.ControllerContext, view, New ViewDataDictionary(model), New TempDataDictionary(), writer), writer)
            Return writer.ToString()
        End Using
    End Function

    Private Shared Function SignedIn(page As String, output As StringWriter, Optional query As String = "") As HttpContext
        Dim http As New HttpContext(New SimpleWorkerRequest(page, query, output))
        ' FormHost.SignIn sets the user on the request before it becomes the current context.
        FormHost.SignIn(http)
        HttpContext.Current = http
        Return http
    End Function

    ''' <summary>Produce's own services, with its data layer on the relay.</summary>
    Private Class Kernel
        Inherits Cybevex.Produce.ProduceServiceModule
        Private ReadOnly Port As Integer

        Public Sub New(port As Integer)
            Me.Port = port
        End Sub

        Public Overrides Sub Load()
            MyBase.Load()
            BindSingleton(GetType(IConfigurationRoot), New ConfigurationBuilder().AddInMemoryCollection(
                New Dictionary(Of String, String) From {{"ConnectionStrings:DefaultConnection", "Server=127.0.0.1," & Port & ";Database=Cybevex;User Id=sa;Password=x;"}}).Build())
        End Sub
    End Class

    ''' <summary>Answers Entity Framework's read of the user's open tasks with one task of the run.</summary>
    Private Class OpenTask
        Inherits DbCommandInterceptor

        Public Overrides Sub ReaderExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of DbDataReader))
            Dim text = command.CommandText
            ' Only Entity Framework's open-task query contains this filter; every other reader
            ' keeps its real result.
            If Not text.Contains("(0 = [Extent1].[AssignedType])") Then Return
            ' The values are keyed by the column aliases the query selects.
            Dim values As New Dictionary(Of String, Object) From {
                {"AssignedType", 0}, {"ActionListStateId", New Guid("20000000-0000-0000-0000-000000000202")}, {"DateCreatedUtc", Date.UtcNow},
                {"StateName", "Approve"}, {"StateGuid", Guid.NewGuid()}, {"RunID", RunId}, {"LockedByUserGuid", Guid.Empty}, {"AllowReassign", False},
                {"AllowCancellation", False}, {"ProjectGroupGuid", New Guid("e0000000-0000-0000-0000-0000000000e1")}, {"DateCreatedUtc1", Date.UtcNow},
                {"Name", "Order form"}, {"MatchProjectVersion", False}}
            ' The columns the query selects, in its order; the others are NULL.
            Dim table As New DataTable()
            ' Aliases are read from the SELECT part before the first FROM. For example,
            ' "[Extent1].[Name] AS [Name]" gives a column named Name. With no FROM, IndexOf
            ' returns -1 and Substring throws.
            For Each column As Match In Regex.Matches(text.Substring(0, text.IndexOf("FROM")), "AS \[(\w+)\]")
                table.Columns.Add(column.Groups(1).Value, GetType(Object))
            Next
            ' One row is added, with each column's value from the dictionary or DBNull.
            table.Rows.Add(table.Columns.Cast(Of DataColumn)().Select(Function(c) If(values.ContainsKey(c.ColumnName), values(c.ColumnName), DBNull.Value)).ToArray())
            ' Setting Result replaces the reader that Entity Framework receives.
            interceptionContext.Result = table.CreateDataReader()
        End Sub
    End Class
End Class
