Imports System.IO
Imports System.Security.Claims
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Mvc
Imports System.Web.Routing

''' <summary>
''' The steps the form and home pages offer, as Produce's own views render them from a form session (StepsForm.xtf)
''' in an ASP.NET application domain over a copy of the web root: each control posts to its action with the fields
''' the action and its binder read.
''' </summary>
Public Class ViewStepTests
    ''' <summary>
    ''' The renderer is built once, in the application domain over the ViewsWebRoot copy, and every
    ''' test shares it.
    ''' </summary>
    Private Shared ReadOnly Views As Renderer = ProduceWebRoot.Host(Of Renderer)(ProduceWebRoot.Copy("ViewsWebRoot", GetType(SqlServer.Program)))

    <Fact>
    Public Sub RepeatSectionsPagesAndTabsOfferTheirSteps()
        ' Page 0 holds the repeating section that FormPage gives a repeated instance.
        Dim page = Views.FormPage(0)
        Assert.Contains("name=""Le2000000-0000-0000-0000-000000000001_chkSelect"" value=""0""", page)
        Assert.Contains("formaction=""/Wizard/DeleteSectionRow?fragmentGuid=", page)
        Assert.Contains("formaction=""/Wizard/FillDown?fragmentGuid=", page)
        ' ChangeSort reads custAction as section_path_old_new_fragment, SelectTab as group_path_index_fragment.
        Assert.Matches("formaction=""/Wizard/ChangeSort"" value=""e2000000-0000-0000-0000-000000000001__0_1_[0-9a-f-]{36}""", page)
        ' The SelectTab value is the tab group's guid, an empty path, index 1 and a fragment guid.
        Assert.Matches("formaction=""/Wizard/SelectTab"" value=""e2000000-0000-0000-0000-0000000000a1__1_[0-9a-f-]{36}""", page)
        ' When page 1 is rendered, Renderer makes repeat index 1 current, so the page's own add,
        ' fill-down and delete steps appear.
        Dim repeated = Views.FormPage(1)
        Assert.Contains("formaction=""/Wizard/AddPage""", repeated)
        Assert.Contains("formaction=""/Wizard/FillDownPage""", repeated)
        Assert.Contains("formaction=""/Wizard/DeletePage""", repeated)
        Assert.Contains("formaction=""/Wizard/ChangeSort"" value=""1_1_0""", repeated)
    End Sub

    <Fact>
    Public Sub DataQuestionsLookUpTheirRows()
        ' Page 2 holds the data questions whose grid, popup and autocomplete URLs are checked.
        Dim page = Views.FormPage(2)
        Assert.Matches("data-grid=""/Data/Grid\?fragmentGuid=[0-9a-f-]{36}&amp;questionGuid=c2000000-0000-0000-0000-000000000011&amp;resetData=False&amp;logGuid=", page)
        Assert.Matches("wiz.openModal\('large', '/Wizard/DataPopupWindow/c2000000-0000-0000-0000-000000000012\?fragmentGuid=[0-9a-f-]{36}&amp;LogGuid=[0-9a-f-]{36}&amp;KeyFieldControl=Q12_hidKeyFields&amp;Data=Q12_hidSelectedIndex&amp;TextBox=Q12_txt'\)", page)
        Assert.Contains("id=""Q12_hidSelectedIndex"" name=""Q12_hidSelectedIndex""", page)
        Assert.Matches("data-url=""/Data/AutoComplete\?fragmentGuid=[0-9a-f-]{36}&amp;questionId=c2000000-0000-0000-0000-000000000013&amp;logGuid=", page)
    End Sub

    <Fact>
    Public Sub FileAndInkQuestionsOpenTheirFrames()
        Dim page = Views.FormPage(0)
        Assert.Matches("wiz.openModal\('fullscreen', '/Wizard/ZoomedInInkWindow/c2000000-0000-0000-0000-000000000004\?fragmentGuid=[0-9a-f-]{36}&amp;LogGuid=", page)
        ' The ink question has both a zoom window and an ink upload; question 05 has a content
        ' upload.
        Assert.Matches("/WizardSupport/SelectFile\?logGuid=[0-9a-f-]{36}&amp;FragmentGuid=[0-9a-f-]{36}&amp;QuestionId=c2000000-0000-0000-0000-000000000004&amp;UploadType=ink", page)
        Assert.Matches("/WizardSupport/SelectFile\?logGuid=[0-9a-f-]{36}&amp;FragmentGuid=[0-9a-f-]{36}&amp;QuestionId=c2000000-0000-0000-0000-000000000005&amp;UploadType=content", page)
    End Sub

    <Fact>
    Public Sub RepeatingSectionImportsAndExportsItsRows()
        Dim page = Views.FormPage(0)
        Assert.Matches("wiz.openModal\('large', '/WizardSupport/ImportRepeatedItems\?logGuid=[0-9a-f-]{36}&amp;fragmentGuid=[0-9a-f-]{36}&amp;objectid=e2000000-0000-0000-0000-000000000001'\)", page)
        ' SectionRepeatingViewModel.IsExporting looks for "exportSection" in the URL and the section in the posted objectId.
        Assert.Matches("formaction=""/Wizard/exportSection\?fragmentGuid=[0-9a-f-]{36}"" name=""objectId"" value=""e2000000-0000-0000-0000-000000000001""", page)
    End Sub

    <Fact>
    Public Sub QuestionsAskForHelpCommentsAndCurrencyFormat()
        Dim page = Views.FormPage(0)
        ' The question is not inside a repeat, so repeatPath is empty.
        Assert.Matches("wiz.help\(this, '/WizardSupport/GetHelpText', \{ fragmentGuid: '[0-9a-f-]{36}', questionGuid: 'c2000000-0000-0000-0000-000000000001', logGuid: '[0-9a-f-]{36}', repeatPath: '' \}\)", page)
        Assert.Contains("data-objectid=""f2000000-0000-0000-0000-000000000001""", page)
        Assert.Contains("data-object-help=""/WizardSupport/GetObjectHelpText""", page)
        Assert.Matches("wiz.openModal\('largeDraggable', '/Wizard/CommentsPopupWindow/c2000000-0000-0000-0000-000000000001\?fragmentGuid=", page)
        Assert.Contains("wiz.formatCurrency(this, '/WizardSupport/FormatCurrency', { symbol: '€', positivePattern: 2, negativePattern: 9, decimalPlaces: 2 })", page)
    End Sub

    <Fact>
    Public Sub FormPageOffersSavingAndPreview()
        Dim page = Views.FormPage(0)
        Assert.Matches("wiz.prompt\('/WizardSupport/SavePrompt\?logGuid=[0-9a-f-]{36}', 'savePrompt'\)", page)
        Assert.Contains("formaction=""/Wizard/SaveAnswerFile""", page)
        Assert.Matches("<a href=""/WizardSupport/Preview\?logGuid=[0-9a-f-]{36}"" target=""_blank"">", page)
    End Sub

    <Fact>
    Public Sub HomePageOffersTheUnfinishedFormAndTaskSteps()
        ' The home page shows one task that allows both reassigning and cancelling, and
        ' ShowContinueAlert is on.
        Dim page = Views.HomePage()
        Assert.Contains("<a href=""/Home/ContinueUnfinished"">", page)
        Assert.Contains("wiz.clearUnfinished(this, '/Home/ClearUnfinished')", page)
        Assert.Contains("<a href=""/Home/Reassign/20000000-0000-0000-0000-000000000201"">", page)
        Assert.Contains("<form action=""/Home/AbortForm/20000000-0000-0000-0000-000000000201"" method=""post"">", page)
        Assert.DoesNotContain("/PendingWorkflow", page)
    End Sub

    <Fact>
    Public Sub PagesLinkTheSiteAndFormSkins()
        Assert.Contains("<link rel=""stylesheet"" href=""/Styles/Skin"" />", Views.HomePage())
        ' The form skin link carries the ProjectGroupGuid that FormPage sets.
        Assert.Contains("<link rel=""stylesheet"" href=""/Styles/ProjectSkin/e0000000-0000-0000-0000-0000000000e2"" />", Views.FormPage(0))
    End Sub
End Class

''' <summary>
''' Runs in the web root's application domain: renders a view as an action of Produce would, for a signed-in user.
''' </summary>
Public Class Renderer
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Nothing means an unlimited lease, so the test class's proxy stays valid.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub New()
        ProduceWebRoot.StartApplication("Scripts/wiz.js")
    End Sub

    Public Function FormPage(pageIndex As Integer) As String
        Dim wizard = ProduceWebRoot.FormSession("StepsForm.xtf")
        ' The group guid is what the form skin link carries.
        wizard.ProjectGroupGuid = New Guid("e0000000-0000-0000-0000-0000000000e2")
        ' AllowSave and AllowPreview are turned on, so the save and preview controls render.
        wizard.WizardModel.AllowSave = True
        wizard.WizardModel.AllowPreview = True
        wizard.CurrentPageIndex = pageIndex
        ' Page 1 gets a repeated instance. The next line makes repeat index 1 current only when
        ' page 1 is the page rendered.
        wizard.Pages(1).AddRepeatedInstance(1)
        wizard.CurrentPageRepeatIndex = If(pageIndex = 1, 1, 0)
        ' Single throws unless the first row of page 0 holds exactly one Section.
        Dim lines = wizard.Pages(0).Rows(0).Children.OfType(Of Cybevex.QAWizard.Section)().Single()
        ' A repeated instance is added to the section, so its row controls (select, delete, fill
        ' down, sort) render.
        lines.AddRepeatedInstance(1)
        ' The full "~/" path is given, so view lookup does not depend on the HomeController that
        ' Render builds.
        Return Render("~/Views/Wizard/Page.cshtml", New Cybevex.Produce.PageViewModel(wizard, pageIndex, "Finish"), True)
    End Function

    Public Function HomePage() As String
        Dim task As New Cybevex.Data.Service.TaskListResult With {
            .TaskListStateId = New Guid("20000000-0000-0000-0000-000000000201"), .ProjectGroupGuid = New Guid("e0000000-0000-0000-0000-0000000000e1"),
            .ProjectName = "Order form", .StateName = "Approve", .AllowReassign = True, .AllowCancellation = True}
        ' The project lists are empty, so the page's content comes from the single task and the
        ' continue alert.
        Return Render("~/Views/Home/Index.cshtml", New Cybevex.Produce.HomeViewModel With {
            .ShowContinueAlert = True, .Projects = New List(Of Cybevex.Model.ProjectListItem), .RecentProjects = New List(Of Cybevex.Model.ProjectListItem),
            .TaskListResults = New List(Of Cybevex.Data.Service.TaskListResult) From {task}, .TaskListResultsForGroup = New List(Of Cybevex.Data.Service.TaskListResult)}, False)
    End Function

    Private Shared Function Render(viewPath As String, model As Object, isPartial As Boolean) As String
        ' The request's own output is discarded; the view is written into Render's writer.
        Dim http As New HttpContext(New SimpleWorkerRequest("Home/Index", "", New StringWriter()))
        ' The signed-in user has a NameIdentifier guid and Forms as its identity provider, both in
        ' one Forms identity.
        http.User = New ClaimsPrincipal(New ClaimsIdentity({New Claim(ClaimTypes.NameIdentifier, "a0000000-0000-0000-0000-0000000000a1"), New Claim("http://schemas.microsoft.com/accesscontrolservice/2010/07/claims/identityprovider", "Forms")}, "Forms"))
        HttpContext.Current = http
        Dim route As New RouteData()
        route.Values("controller") = "Home"
        route.Values("action") = "Index"
        Dim controller As New Cybevex.Produce.HomeController()
        Dim context As New ControllerContext(New RequestContext(New HttpContextWrapper(http), route), controller)
        controller.ControllerContext = context
        ' isPartial picks FindPartialView, with no layout, or FindView, which keeps the layout for
        ' full pages such as the home page.
        Dim found = If(isPartial, ViewEngines.Engines.FindPartialView(context, viewPath), ViewEngines.Engines.FindView(context, viewPath, Nothing))
        Using writer As New StringWriter()
            found.View.Render(New ViewContext(context, found.View, New ViewDataDictionary(model), New TempDataDictionary(), writer), writer)
            Return writer.ToString()
        End Using
    End Function
End Class
