Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Picking rows of a data question (DataForm.xtf: a Dropdown with one pick, a List with several, both listing the
''' form's own products section) as the form page posts them, through WizardController's binder.
''' </summary>
Public Class DataListTests
    Private Shared ReadOnly Form As DataFormHost = ProduceWebRoot.Host(Of DataFormHost)(ProduceWebRoot.Copy("DataWebRoot", GetType(SqlServer.Program)))

    <Fact>
    Public Sub DropdownLeftEmptyShowsItsMessageThenThePicksReachTheAnswers()
        Dim log = Form.StartProducts()

        Dim page = Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=1&hidCurrentRepeat=0&custAction=")
        Assert.Matches("<span id=""error_Q3"" class=""wrn""> \S", page)

        ' The page's own fields, with the third product picked and the second and fourth extras checked; then back on
        ' that page, the first extra alone.
        Form.Post(log, "NextPage", Picks(page, "1", "3"))
        Assert.Equal({"Steel bracket", "P-300", "Oak dowel|Brass hinge"}, Form.Answers(3, 4, 5))

        page = Form.Post(log, "PreviousPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=2&hidCurrentRepeat=0&custAction=")
        Form.Post(log, "NextPage", Picks(page, "0"))
        Assert.Equal("Copper pipe", Form.Answers(5)(0))
    End Sub

    <Fact>
    Public Sub ExportedLineItemsKeepACommaInsideItsField()
        Form.StartProducts()
        Assert.Contains("""P-100"",""Pipe, copper""", Form.ExportProducts("Pipe, copper"))
    End Sub

    Private Shared Function Picks(page As String, ParamArray extras As String()) As String
        Dim fields = Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" value=""([^""]*)""").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value)).ToList()
        fields.Add(Regex.Match(page, "<input type=""radio"" name=""([^""]+)"" value=""2""").Groups(1).Value & "=2")
        Dim extrasName = Regex.Match(page, "<input type=""checkbox"" name=""([^""]+)""").Groups(1).Value
        fields.AddRange(extras.Select(Function(e) extrasName & "=" & e))
        Return String.Join("&", fields)
    End Function
End Class

''' <summary>FormHost's user and actions, with a form session of DataForm.xtf whose products section holds four rows.</summary>
Public Class DataFormHost
    Inherits FormHost

    Private Wizard As Cybevex.QAWizard.WizardSession

    Public Function StartProducts() As Guid
        Dim log = Start()
        Wizard = ProduceWebRoot.FormSession("DataForm.xtf")
        Wizard.ProjectLog = log
        Wizard.ProjectGroupGuid = New Guid("e0000000-0000-0000-0000-0000000000e1")
        Dim products = Wizard.Pages(0).Children.OfType(Of Cybevex.QAWizard.Section)().Single()
        Dim rows = {"P-100 Copper pipe", "P-200 Oak dowel", "P-300 Steel bracket", "P-400 Brass hinge"}
        For i = 0 To rows.Length - 1
            If i > 0 Then products.AddRepeatedInstance(i)
            Dim cells = products.Rows(i).GetAllNonRepeatingQuestions().ToList()
            cells(0).Value = rows(i).Substring(0, 5)
            cells(1).Value = rows(i).Substring(6)
        Next
        Wizard.CurrentPageIndex = 1
        Cybevex.Produce.General.SetWizardSession(New HttpSessionStateWrapper(HttpContext.Current.Session), log, Wizard)
        Return log
    End Function

    ''' <summary>The line items that WizardSupport's ExportItems gives for the products section, its first name set to this.</summary>
    Public Function ExportProducts(firstName As String) As String
        Dim products = Wizard.Pages(0).Children.OfType(Of Cybevex.QAWizard.Section)().Single()
        products.Rows(0).GetAllNonRepeatingQuestions()(1).Value = firstName
        Wizard.CurrentPageIndex = 0
        Dim output As New IO.StringWriter()
        Dim http = Request("WizardSupport/ExportItems", Nothing, output)
        Dim controller As New Cybevex.Produce.WizardSupportController()
        controller.ControllerContext = New Mvc.ControllerContext(New HttpContextWrapper(http), New Routing.RouteData(), controller)
        controller.ExportItems(Wizard.ProjectLog.ToString(), products.WizardFragment.InstanceId, products.SectionGuid, Nothing)
        http.Response.Flush()
        Return output.ToString()
    End Function

    ''' <summary>The values the answers of these ids give the document.</summary>
    Public Function Answers(ParamArray ids As Integer()) As String()
        Return ids.Select(Function(id) Wizard.Questions.SelectMany(Function(q) q.Answers).First(Function(a) a.ID = id).OutputValue(False).ToString()).ToArray()
    End Function
End Class
