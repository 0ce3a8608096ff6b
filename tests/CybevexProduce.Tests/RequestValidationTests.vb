''' <summary>
''' Answers holding markup characters, posted to WizardController (ValidateInput(False)) as the form page posts them, in
''' an ASP.NET application domain over a copy of the web root with its Web.config.
''' </summary>
Public Class RequestValidationTests
    Private Shared ReadOnly Form As FormHost = ProduceWebRoot.Host(Of FormHost)(ProduceWebRoot.Copy("ValidationWebRoot", GetType(SqlServer.Program)))

    <Fact>
    Public Sub AnswerWithMarkupCharactersGoesOnAndComesBackAsTyped()
        Dim log = Form.Start()

        Dim nextPage = Form.Post(log, "NextPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=0&hidCurrentRepeat=0&custAction=&Q1=Smith+%3CLtd%3E&Q2=3&Q4=no")
        Dim previous = Form.Post(log, "PreviousPage", "hidLogGuid=" & log.ToString() & "&hidCurrentPage=2&hidCurrentRepeat=0&custAction=")

        Assert.Contains("<h2>Items</h2>", nextPage)
        Assert.Contains("value=""Smith &lt;Ltd&gt;""", previous)
    End Sub
End Class
