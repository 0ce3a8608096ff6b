Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure.Interception
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Claims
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
    Private Shared ReadOnly Form As SearchFormHost = ProduceWebRoot.Host(Of SearchFormHost)(ProduceWebRoot.Copy("SaveWebRoot", GetType(SqlServer.Program)))
    Private Shared ReadOnly Pages As TaskPagesHost = ProduceWebRoot.Host(Of TaskPagesHost)(ProduceWebRoot.Copy("HomeWebRoot", GetType(SqlServer.Program), GetType(DbInterception)))

    <Fact>
    Public Sub SavingTheAnswersSaysSo()
        Dim log = Form.Start()

        Dim page = Form.Post(log, "SaveAnswerFile", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=Ada&Q2=3&Q4=no&hidSaveDescription=Order+for+Ada")

        Assert.Contains("<h2>Customer</h2>", page)
        Assert.Contains("<p>Progress saved.</p>", page)
    End Sub

    <Fact>
    Public Sub TaskWithAnInProgressAnswerFileOffersItsDelete()
        Dim page = Pages.Index()

        Assert.Contains("<form action=""/Home/DeleteInProgress/21"" method=""post"">", page)
    End Sub

    <Fact>
    Public Sub FormPageSaysTheTaskWasReassignedOrIsNoLongerTheUsers()
        Assert.Contains("<p>Task successfully reassigned.</p>", Pages.FormPage(True, False))
        Assert.Contains("<p>No longer owns this task.</p>", Pages.FormPage(False, True))
    End Sub

    <Fact>
    Public Sub FormPageListsItsStepsAndKeepsItsPlaceOnAReload()
        Dim log = Form.Start()
        Dim fields = "hidLogGuid=" & log.ToString() & "&hidCurrentPage=2&hidCurrentRepeat=0&custAction="

        Dim nextPage = Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=Ada&Q2=3&Q4=no")
        Assert.Contains("<button type=""submit"" formaction=""/Wizard/ReloadPage"" name=""hidNextGroup"" value=""0"" onclick=""this.form.elements.hidNextRepeatIndex.value = -1"">Customer</button>", nextPage)
        Assert.DoesNotContain("data-keep-scroll=""1""", nextPage)
        Assert.Contains("data-keep-scroll=""1""", Form.Post(log, "ReloadPage", fields))
        Assert.Contains("<h2>Customer</h2>", Form.Post(log, "ReloadPage", fields & "&hidNextGroup=0&hidNextRepeatIndex=-1"))
        Dim emptied = "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=&Q2=3&Q4=no"
        Assert.Contains(">Customer</button> Invalid</li>", Form.Post(log, "ReloadPage", emptied & "&hidNextGroup=2&hidNextRepeatIndex=-1"))
        Assert.Contains("<script>document.write('\x3cp\x3eArchived\x3c\x2fp\x3e');</script>", Pages.FormPage(False, False))
    End Sub

    <Fact>
    Public Sub FinishPageShowsWhatTheControllerSetForIt()
        Dim documents = Pages.FinishPage(False)
        Assert.Contains("<title>Order form - Download</title>", documents)
        Assert.DoesNotContain("<h1>", documents)
        Assert.Contains("<p>Some content in the documents has expired.</p>", documents)
        Assert.Contains("<p><strong>Actions</strong>Mail sent</p>", documents)
        Assert.Contains("<h2>Download</h2>", documents)
        Assert.Contains("<h3>2 Files To Download</h3>", documents)
        Assert.Contains("<input type=""hidden"" name=""ShowWorkflow"" value=""False"" />", documents)
        Assert.Contains("<p class=""sign"">Sign here</p>", documents)
        Assert.Contains("gtag('config', 'G-1A2B3C');", documents)
        Assert.Contains("<a href=""/wizard/e0000000-0000-0000-0000-0000000000e1/"">Restart</a>", documents)
        Dim workflow = Pages.FinishPage(True)
        Assert.Contains("<h2>Order form - Approve</h2>", workflow)
        Assert.Contains("<p>Thank you.</p>", workflow)
        Assert.DoesNotContain("Restart", workflow)
    End Sub

    <Fact>
    Public Sub SearchPagePicksARowIntoTheFormPageField()
        Dim log = Form.StartProducts()

        Dim page = Form.Post(log, "ReloadPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=1&hidCurrentRepeat=0&custAction=")
        Assert.Contains("<input id=""Q3_hidSelectedIndex"" name=""Q3_hidSelectedIndex""", page)
        Dim search = Regex.Match(page, "wiz.openModal\('large', '/(Data/Search)\?([^']*&amp;Data=Q3_hidSelectedIndex)'\)")
        Assert.True(search.Success)
        Assert.Matches("<button type=""button"" onclick=""parent.document.getElementById\('Q3_hidSelectedIndex'\).value = 1; parent.wiz.closeLargeModal\(\)"">1</button></td> <td>[0-9a-f-]{36}</td>  <td>P-200</td>  <td>Oak dowel</td>",
                       Form.Page(search.Groups(1).Value, HttpUtility.HtmlDecode(search.Groups(2).Value)))
    End Sub

    <Fact>
    Public Sub ProgressPageAsksForItsJobsStatus()
        Dim log = Form.Start()
        Dim job = Guid.NewGuid()

        Dim page = Form.Page("GenerateProgress/Index", "jobGuid=" & job.ToString() & "&logGuid=" & log.ToString())

        Assert.Contains("<p data-status=""/GenerateProgress/CheckStatus?jobGuid=" & job.ToString() & """>", page)
    End Sub
End Class

''' <summary>
''' FormHost's user and actions, with a form session whose first page's section holds two products and whose second page
''' asks for one of them with a data question of Search display (the form's own section as its data); and the other
''' controllers' pages run by MVC in the same session.
''' </summary>
Public Class SearchFormHost
    Inherits FormHost

    Private Session As IHttpSessionState

    ''' <summary>FormHost's new form session; the user's session is kept for the other controllers' pages.</summary>
    Public Shadows Function Start() As Guid
        Dim log = MyBase.Start()
        Session = SessionStateUtility.GetHttpSessionStateFromContext(HttpContext.Current)
        Return log
    End Function

    Public Function StartProducts() As Guid
        Dim log = Start()
        Dim xtf = <Cybevex_TemplateFile version="2.5.0">
                      <HeaderInfo><TemplateGuid>a0000000-0000-0000-0000-000000000004</TemplateGuid><Name>Product order</Name><TemplateTypeId>1</TemplateTypeId></HeaderInfo>
                      <WizardInfo>
                          <BookmarkGroup ID="1" Guid="b4000000-0000-0000-0000-000000000001" Name="Products">
                              <Question ID="1" Guid="c4000000-0000-0000-0000-000000000001" Text="Code" TypeId="7"><Answer ID="1" Guid="d4000000-0000-0000-0000-000000000001" Name="Code"/></Question>
                              <Question ID="2" Guid="c4000000-0000-0000-0000-000000000002" Text="Name" TypeId="7"><Answer ID="2" Guid="d4000000-0000-0000-0000-000000000002" Name="Name"/></Question>
                              <Layout>
                                  <Section Guid="e4000000-0000-0000-0000-000000000001" Title="Products" Repeated="True">
                                      <Column Guid="f4000000-0000-0000-0000-000000000001" Title="Code"><Layout><Control Guid="c4000000-0000-0000-0000-000000000001"/></Layout></Column>
                                      <Column Guid="f4000000-0000-0000-0000-000000000002" Title="Name"><Layout><Control Guid="c4000000-0000-0000-0000-000000000002"/></Layout></Column>
                                  </Section>
                              </Layout>
                          </BookmarkGroup>
                          <BookmarkGroup ID="2" Guid="b4000000-0000-0000-0000-000000000002" Name="Order">
                              <Question ID="3" Guid="c4000000-0000-0000-0000-000000000003" Text="Product" TypeId="14" DisplayType="4" DataServiceGuid="6a4af944-0563-4c95-aba1-ddf2da4337b1" DataObjectGuid="e4000000-0000-0000-0000-000000000001" DisplayField="Q2">
                                  <Answer ID="3" Guid="d4000000-0000-0000-0000-000000000003" Name="Product" FieldName="Q2"/>
                              </Question>
                              <Layout><Control Guid="c4000000-0000-0000-0000-000000000003"/></Layout>
                          </BookmarkGroup>
                      </WizardInfo>
                  </Cybevex_TemplateFile>
#Disable Warning BC40000
        Dim wizard As New Cybevex.QAWizard.WizardSession(New Cybevex.QAWizard.Design.WizardController(Guid.Empty).CreateFromXTF(xtf.ToString(), False), New Cybevex.QAWizard.WizardLoadProperties())
#Enable Warning BC40000
        wizard.ProjectLog = log
        wizard.ProjectGroupGuid = New Guid("e0000000-0000-0000-0000-0000000000e1")
        Dim products = wizard.Pages(0).Children.OfType(Of Cybevex.QAWizard.Section)().Single()
        products.AddRepeatedInstance(1)
        For Each row In {"P-100 Copper pipe", "P-200 Oak dowel"}.Select(Function(text, i) New With {text, i})
            Dim cells = products.Rows(row.i).GetAllNonRepeatingQuestions().ToList()
            cells(0).Value = row.text.Substring(0, 5)
            cells(1).Value = row.text.Substring(6)
        Next
        wizard.CurrentPageIndex = 1
        Cybevex.Produce.General.SetWizardSession(New HttpSessionStateWrapper(HttpContext.Current.Session), log, wizard)
        Return log
    End Function

    ''' <summary>The answer of the action at this path (controller/action) to a GET with this query, run by MVC.</summary>
    Public Function Page(path As String, query As String) As String
        Dim output As New StringWriter()
        Dim http As New HttpContext(New SimpleWorkerRequest(path, query, output))
        http.User = HttpContext.Current.User
        SessionStateUtility.AddHttpSessionStateToContext(http, Session)
        HttpContext.Current = http
        Dim route As New RouteData()
        route.Values("controller") = path.Split("/"c)(0)
        route.Values("action") = path.Split("/"c)(1)
        Dim request As New RequestContext(New HttpContextWrapper(http), route)
        ControllerBuilder.Current.GetControllerFactory().CreateController(request, path.Split("/"c)(0)).Execute(request)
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

    Private Shared ReadOnly RunId As New Guid("40000000-0000-0000-0000-000000000401")

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub New()
        ProduceWebRoot.StartApplication("Web.config")
        Dim relay = AnswerFileListRelay.Start(ProduceWebRoot.StandIn.Port)
        Dim locator As New Cybevex.QAWizard.Design.BasicIocLocator(New Kernel(relay))
        ServiceLocator.SetLocatorProvider(Function() locator)
        DbInterception.Add(New OpenTask())
    End Sub

    Public Function Index() As String
        Dim output As New StringWriter()
        Dim http = SignedIn("Home/Index", output)
        Dim route As New RouteData()
        route.Values("controller") = "Home"
        route.Values("action") = "Index"
        DirectCast(New Cybevex.Produce.HomeController(), IController).Execute(New RequestContext(New HttpContextWrapper(http), route))
        http.Response.Flush()
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The form page (TestForm.xtf) as WizardController's save leaves it (RenderCurrentPage) after it reassigned the task
    ''' or found the task done.
    ''' </summary>
    Public Function FormPage(hasReassigned As Boolean, taskCompleted As Boolean) As String
        Dim http = SignedIn("Wizard/SaveAnswerFile", New StringWriter())
        Dim model As New Cybevex.Produce.PageViewModel(ProduceWebRoot.FormSession("TestForm.xtf"), 0, "Finish") With {.HasReassigned = hasReassigned, .ShowTaskCompletedMessage = taskCompleted,
            .StateProviderCustomUI = Microsoft.Security.Application.Encoder.JavaScriptEncode("<p>Archived</p>")}
        Dim route As New RouteData()
        route.Values("controller") = "Wizard"
        route.Values("action") = "SaveAnswerFile"
        Dim controller As New Cybevex.Produce.WizardController()
        controller.ControllerContext = New ControllerContext(New RequestContext(New HttpContextWrapper(http), route), controller)
        Dim view = ViewEngines.Engines.FindPartialView(controller.ControllerContext, "Page").View
        Using writer As New StringWriter()
            view.Render(New ViewContext(controller.ControllerContext, view, New ViewDataDictionary(model), New TempDataDictionary(), writer), writer)
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' The finish page (its view in the layout) as WizardController's Finish leaves it for a form of group e0000000-...-e1
    ''' whose documents were made (two to download, the download page title Download), or whose workflow moved on to Approve.
    ''' </summary>
    Public Function FinishPage(showWorkflow As Boolean) As String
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
        Dim route As New RouteData()
        route.Values("controller") = "Wizard"
        route.Values("action") = "Finish"
        Dim controller As New Cybevex.Produce.WizardController()
        controller.ControllerContext = New ControllerContext(New RequestContext(New HttpContextWrapper(http), route), controller)
        Dim view = ViewEngines.Engines.FindView(controller.ControllerContext, "Finish", Nothing).View
        Using writer As New StringWriter()
            view.Render(New ViewContext(controller.ControllerContext, view, New ViewDataDictionary(model), New TempDataDictionary(), writer), writer)
            Return writer.ToString()
        End Using
    End Function

    Private Shared Function SignedIn(page As String, output As StringWriter, Optional query As String = "") As HttpContext
        Dim http As New HttpContext(New SimpleWorkerRequest(page, query, output))
        Dim user As New ClaimsPrincipal(New ClaimsIdentity({
            New Claim(ClaimTypes.NameIdentifier, "a0000000-0000-0000-0000-0000000000a1", ClaimValueTypes.String, "Talrarix"),
            New Claim("BusinessUnit", "b0000000-0000-0000-0000-0000000000b1", ClaimValueTypes.String, "Talrarix"),
            New Claim("UserId", "7", ClaimValueTypes.String, "Talrarix"),
            New Claim("http://schemas.microsoft.com/accesscontrolservice/2010/07/claims/identityprovider", "Forms")}, "Forms"))
        http.User = user
        Threading.Thread.CurrentPrincipal = user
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
            If Not text.Contains("(0 = [Extent1].[AssignedType])") Then Return
            Dim values As New Dictionary(Of String, Object) From {
                {"AssignedType", 0}, {"ActionListStateId", New Guid("20000000-0000-0000-0000-000000000202")}, {"DateCreatedUtc", Date.UtcNow},
                {"StateName", "Approve"}, {"StateGuid", Guid.NewGuid()}, {"RunID", RunId}, {"LockedByUserGuid", Guid.Empty}, {"AllowReassign", False},
                {"AllowCancellation", False}, {"ProjectGroupGuid", New Guid("e0000000-0000-0000-0000-0000000000e1")}, {"DateCreatedUtc1", Date.UtcNow},
                {"Name", "Order form"}, {"MatchProjectVersion", False}}
            ' The columns the query selects, in its order; the others are NULL.
            Dim table As New DataTable()
            For Each column As Match In Regex.Matches(text.Substring(0, text.IndexOf("FROM")), "AS \[(\w+)\]")
                table.Columns.Add(column.Groups(1).Value, GetType(Object))
            Next
            table.Rows.Add(table.Columns.Cast(Of DataColumn)().Select(Function(c) If(values.ContainsKey(c.ColumnName), values(c.ColumnName), DBNull.Value)).ToArray())
            interceptionContext.Result = table.CreateDataReader()
        End Sub
    End Class

    ''' <summary>
    ''' A relay to the SQL Server stand-in that answers a call of spAnswer_AnswerFileList itself, with the in-progress
    ''' answer file of the run; the relay's port.
    ''' </summary>
    Private Class AnswerFileListRelay
        Public Shared Function Start(standInPort As Integer) As Integer
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim accept As New Threading.Thread(Sub()
                                                   Do
                                                       Dim client = listener.AcceptTcpClient()
                                                       Dim server As New TcpClient("127.0.0.1", standInPort)
                                                       Dim toClient As New Threading.Thread(Sub() server.GetStream().CopyTo(client.GetStream())) With {.IsBackground = True}
                                                       toClient.Start()
                                                       Dim fromClient As New Threading.Thread(Sub() Relay(client.GetStream(), server.GetStream())) With {.IsBackground = True}
                                                       fromClient.Start()
                                                   Loop
                                               End Sub) With {.IsBackground = True}
            accept.Start()
            Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        End Function

        ''' <summary>Forwards each message (packets up to the one marked last) unless it is the list's call.</summary>
        Private Shared Sub Relay(client As Stream, server As Stream)
            Dim message As New MemoryStream()
            Dim header(7) As Byte
            While Read(client, header)
                Dim body((header(2) * 256 + header(3)) - 9) As Byte
                If Not Read(client, body) Then Return
                message.Write(header, 0, 8)
                message.Write(body, 0, body.Length)
                If (header(1) And 1) = 0 Then Continue While
                Dim packets = message.ToArray()
                message.SetLength(0)
                If header(0) = 3 AndAlso Text.Encoding.Unicode.GetString(packets).Contains("spAnswer_AnswerFileList") Then
                    Dim reply = AnswerFileList()
                    client.Write(reply, 0, reply.Length)
                Else
                    server.Write(packets, 0, packets.Length)
                End If
            End While
        End Sub

        Private Shared Function Read(stream As Stream, buffer As Byte()) As Boolean
            Dim done = 0
            While done < buffer.Length
                Dim n = stream.Read(buffer, done, buffer.Length - done)
                If n <= 0 Then Return False
                done += n
            End While
            Return True
        End Function

        ''' <summary>
        ''' The list's columns (GUIDs as uniqueidentifier, the others nvarchar, NULL where the list's reader allows it) with
        ''' one row, the procedure's return status and its end, in one reply packet.
        ''' </summary>
        Private Shared Function AnswerFileList() As Byte()
            Dim guids As New Dictionary(Of String, Guid) From {{"AnswerFile_Guid", New Guid("30000000-0000-0000-0000-000000000303")}, {"RunID", RunId}}
            Dim columns = {"AnswerFile_ID", "AnswerFile_Guid", "Description", "InProgress", "RunDate", "User_Guid", "Template_Name", "Template_Group_Guid", "FirstLaunchTimeUtc", "MatchProjectVersion", "RunID"}
            Dim reply As New List(Of Byte) From {&H81, CByte(columns.Length), 0}
            For Each column In columns
                reply.AddRange(New Byte() {0, 0, 0, 0, 1, 0})
                reply.AddRange(If(guids.ContainsKey(column), New Byte() {&H24, 16}, New Byte() {&HE7, 0, 1, 9, 4, &HD0, 0, &H34}))
                reply.Add(CByte(column.Length))
                reply.AddRange(Text.Encoding.Unicode.GetBytes(column))
            Next
            reply.Add(&HD1)
            For Each column In columns
                If guids.ContainsKey(column) Then
                    reply.Add(16)
                    reply.AddRange(guids(column).ToByteArray())
                ElseIf column = "AnswerFile_ID" Then
                    reply.AddRange(New Byte() {4, 0, CByte(AscW("2"c)), 0, CByte(AscW("1"c)), 0})
                Else
                    reply.AddRange(New Byte() {&HFF, &HFF})
                End If
            Next
            ' The end of the rows (one), the return status 0, the end of the call.
            reply.AddRange(New Byte() {&HFF, &H11, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, &H79, 0, 0, 0, 0, &HFE, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0})
            Dim length = reply.Count + 8
            reply.InsertRange(0, New Byte() {4, 1, CByte(length \ 256), CByte(length Mod 256), 0, 0, 1, 0})
            Return reply.ToArray()
        End Function
    End Class
End Class
