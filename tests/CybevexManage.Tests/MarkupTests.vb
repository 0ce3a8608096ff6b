Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports Cybevex.Manage

''' <summary>
''' Manage's markup against the code it is compiled with: the master page's menu, the binding functions only markup
''' can call, the pickers' hand-over to PublishProject, and the global resource texts the markup reads.
''' </summary>
Public Class MarkupTests

    Private Shared ReadOnly WebRoot As String = FindWebRoot()

    Private Shared Function FindWebRoot() As String
        Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While folder IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(folder.FullName, "Cybevex.Manage", "src"))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, "Cybevex.Manage", "src")
    End Function

    Private Shared Function Markup(fileName As String) As String
        Return File.ReadAllText(Path.Combine(WebRoot, fileName))
    End Function

    <Fact>
    Public Sub EachMenuLinkOfTheMasterLeadsToAPageOfManageWithAResourceText()
        ' ProduceLink gets the Produce address from the code; WebDesignLink has no page in Manage.
        Dim links = Regex.Matches(Markup("ManageMaster.Master"), "<asp:HyperLink ID=""(\w+)""(.*?) />").Cast(Of Match)().
            Where(Function(m) m.Groups(1).Value <> "ProduceLink" AndAlso m.Groups(1).Value <> "WebDesignLink").ToList()

        Assert.Equal(15, links.Count)
        For Each link In links
            Dim target = Regex.Match(link.Groups(2).Value, "NavigateUrl=""~/([^""]+)""")
            Assert.True(target.Success, link.Groups(1).Value & " has no target")
            Assert.True(File.Exists(Path.Combine(WebRoot, target.Groups(1).Value.Split("?"c)(0))) OrElse
                        target.Groups(1).Value = "Account/LogOff", link.Groups(1).Value & " leads to " & target.Groups(1).Value)
            Assert.Matches("Text=""<%\$ Resources:Strings, \w+ %>""", link.Groups(2).Value)
        Next
    End Sub

    <Fact>
    Public Sub EachBindingFunctionNoCodeCallsIsCalledByItsMarkup()
        Dim code = String.Join(vbLf, Directory.GetFiles(WebRoot, "*.vb", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        Dim markupFiles = Directory.GetFiles(WebRoot, "*.as?x", SearchOption.AllDirectories).
            Concat(Directory.GetFiles(WebRoot, "*.Master")).Select(AddressOf File.ReadAllText).ToList()
        Dim pageTypes = GetType(BasePage).Assembly.GetTypes().Where(Function(t) GetType(TemplateControl).IsAssignableFrom(t))
        Dim missing As New List(Of String)

        For Each pageType In pageTypes
            Dim ownMarkup = markupFiles.FirstOrDefault(Function(m) m.Contains("Inherits=""Cybevex.Manage." & pageType.Name & """"))
            If ownMarkup Is Nothing Then Continue For
            For Each method In pageType.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If Not (method.IsPublic OrElse method.IsFamily) OrElse method.IsSpecialName Then Continue For
                If method.ReturnType IsNot GetType(String) AndAlso method.ReturnType IsNot GetType(Integer) Then Continue For
                ' Called from code: its name stands in the Visual Basic files more than once (declaration and call).
                If Regex.Matches(code, "\b" & method.Name & "\b").Count > 1 Then Continue For
                If Not ownMarkup.Contains(method.Name & "(") Then missing.Add(pageType.Name & "." & method.Name)
            Next
        Next

        Assert.Empty(missing)
    End Sub

    <Fact>
    Public Sub ThePickersHandTheChoiceToTheFunctionsPublishProjectDefinesAndItsCodeCalls()
        Dim publish = Markup("PublishProject.aspx")
        Dim publishCode = File.ReadAllText(Path.Combine(WebRoot, "PublishProject.aspx.vb"))

        Assert.Matches("opener\.saveFolder\(id, name\)", Markup("SelectFolder.aspx"))
        Assert.Matches("opener\.saveProject\(projectType, id, name\)", Markup("SelectProject.aspx"))
        Assert.Matches("pick\('<%# Eval\(""FolderGuid""\) %>', <%# PrepareName\(", Markup("SelectFolder.aspx"))
        Assert.Matches("pick\('<%# Eval\(""ProjectGuid""\) %>', <%# PrepareName\(", Markup("SelectProject.aspx"))
        For Each called In {"saveFolder", "saveProject", "setProjectType", "pageChange", "confirmRemove", "chkDocx_OnClick", "rdoPDFA_OnClick"}
            Assert.Contains(called & "(", publishCode)
            Assert.Contains("function " & called & "(", publish)
        Next
        For Each field In {"hidFolderId", "hidTemplateId", "hidLayoutId", "hidProjectType", "hidUpdateTemplate", "hidUpdateLayout"}
            Assert.Contains("Request.Form(""" & field & """)", publishCode)
            Assert.Contains("name=""" & field & """", publish)
        Next
    End Sub

    <Fact>
    Public Sub EachResourceTheMarkupReadsIsServedFromTheGlobalResources()
        Dim provider = New GlobalResourceProviderFactory().CreateGlobalResourceProvider("Strings")
        Dim keys = Directory.GetFiles(WebRoot, "*.*", SearchOption.AllDirectories).
            Where(Function(f) Regex.IsMatch(f, "\.(aspx|ascx|Master)$")).
            SelectMany(Function(f) Regex.Matches(File.ReadAllText(f), "<%\$ Resources:Strings, (\w+) %>").Cast(Of Match)()).
            Select(Function(m) m.Groups(1).Value).Distinct().ToList()

        Assert.NotEmpty(keys)
        For Each key In keys
            Assert.False(String.IsNullOrEmpty(TryCast(provider.GetObject(key, CultureInfo.InvariantCulture), String)), key)
        Next
    End Sub
End Class
