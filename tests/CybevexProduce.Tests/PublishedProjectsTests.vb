Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure.Interception
Imports System.Security.Claims
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Tests PublishedProjectsController and the platform service against rows supplied by the
''' interceptor registered in the shared constructor; every test sees the same folder, two forms and
''' two projects.
''' </summary>
Public Class PublishedProjectsTests
    Private Shared ReadOnly UserGuid As New Guid("a0000000-0000-0000-0000-0000000000a1")
    ''' <summary>
    ''' Every Form row and the Folder row carry this guid, which ties both published forms to the
    ''' one folder the first test expects.
    ''' </summary>
    Private Shared ReadOnly FolderGuid As New Guid("f0000000-0000-0000-0000-0000000000f1")

    Shared Sub New()
        ' Produce's data layer reaches the SQL Server stand-in (an empty database) run in this process;
        ' the rows of the published forms are handed to Entity Framework in place of its empty answers.
        ProduceWebRoot.UseServices()
        ' With a request context, System.Web reads configuration for the application these name (the test's folder at /).
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' The collection initializer calls RowsInterceptor.Add once per pair, which is why that
        ' class implements IEnumerable; once added, the interceptor stays registered for the
        ' domain and sees every Entity Framework query these tests make.
        DbInterception.Add(New RowsInterceptor From {
            {"[dbo].[Template_Group]", {Form("e0000000-0000-0000-0000-0000000000e1", "a0000000-0000-0000-0000-000000000001"),
                                        Form("e0000000-0000-0000-0000-0000000000e2", "a0000000-0000-0000-0000-000000000002")}},
            {"[dbo].[Folder]", {New Dictionary(Of String, Object) From {{"Folder_Guid", FolderGuid}, {"Folder_Name", "Fixture Folder"}, {"Business_Unit_GUID", Guid.Empty}}}},
            {"[dbo].[Template]", {Project("a0000000-0000-0000-0000-000000000001", "Order form"), Project("a0000000-0000-0000-0000-000000000002", "Leave request")}}})
    End Sub

    <Fact>
    Public Sub ListsTheFormsTheUserMayOpen()
        Dim controller = New PublishedProjectsController()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/api/v1/publishedprojects", ""), New HttpResponse(New IO.StringWriter())) With {
            .User = New GenericPrincipal(New GenericIdentity(UserGuid.ToString()), Nothing)}

        ' Both forms share FolderGuid, so Single expects exactly one folder; the expected names,
        ' Leave request before Order form, reverse the order of the Template rows.
        Dim folder = Assert.Single(controller.Get().ToList())

        Assert.Equal("Fixture Folder", folder.Name)
        Assert.Equal({"Leave request", "Order form"}, folder.ProjectGroups.Select(Function(g) g.Name).ToArray())
    End Sub

    <Fact>
    Public Sub AFormTheUserMayNotOpenIsNotFound()
        Dim controller = New PublishedProjectsController()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/api/v1/publishedprojects", ""), New HttpResponse(New IO.StringWriter())) With {
            .User = New GenericPrincipal(New GenericIdentity(UserGuid.ToString()), Nothing)}

        ' e9 is neither of the two Template_Group guids given above, though the interceptor still
        ' answers a Template_Group query with both rows, since it ignores the query's parameters.
        Dim answer = Assert.Throws(Of Web.Http.HttpResponseException)(Function() controller.DetailedVersion(New Guid("e0000000-0000-0000-0000-0000000000e9"), Date.UtcNow))

        Assert.Equal(Net.HttpStatusCode.NotFound, answer.Response.StatusCode)
    End Sub

    <Fact>
    Public Sub ThePlatformServiceRefusesTheAnswerFileOfAFormTheUserMayNotOpen()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/platform.asmx", ""), New HttpResponse(New IO.StringWriter())) With {
            .User = New ClaimsPrincipal(New ClaimsIdentity({New Claim(ClaimTypes.NameIdentifier, UserGuid.ToString(), Nothing, "Talrarix"),
                                                            New Claim("BusinessUnit", Guid.Empty.ToString(), Nothing, "Talrarix")}, "Cookies"))}

        Dim answer = Assert.Throws(Of ArgumentException)(Function() New platform().GetAnswerFile(13))

        Assert.Equal("User does not have permission to use this document", answer.Message)
    End Sub

    ''' <summary>
    ''' One Template_Group row: the group and its project guid, the shared folder, zero ID and
    ''' flags, and each listed setting False; any selected column not set here reads as NULL.
    ''' </summary>
    Private Shared Function Form(groupGuid As String, projectGuid As String) As Dictionary(Of String, Object)
        Dim row = New Dictionary(Of String, Object) From {{"Template_Group_Guid", New Guid(groupGuid)}, {"Template_Guid", New Guid(projectGuid)},
            {"Folder_Guid", FolderGuid}, {"Template_Group_ID", 1}, {"FeatureFlags", 0}, {"TroubleshootingMode", 0}}
        For Each flag In {"AllowPreview", "HideNavigationPane", "EnforcePublishPeriod", "MatchProjectVersion", "UpdateDocumentFields", "EnforceValidation",
                          "ShowFormActivity", "AllowSave", "AutoCreateInProgressForms", "AllowRestart", "OfflineDataSources", "LogPageTransition", "IsHomePage"}
            row(flag) = False
        Next
        Return row
    End Function

    Private Shared Function Project(projectGuid As String, name As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"Template_Guid", New Guid(projectGuid)}, {"Name", name}, {"Template_ID", 1}, {"Template_Type_ID", 1},
            {"Business_Unit_GUID", Guid.Empty}, {"Template_Version", "1.0"}, {"FeatureFlags", 0}, {"IsMajorVersion", True}}
    End Function

    ''' <summary>
    ''' Answers a query on a table named here with these rows (by the column names the query selects; others are NULL),
    ''' as SQL Server would, whose reader holds the connection while the rows are read.
    ''' </summary>
    Private Class RowsInterceptor
        Inherits DbCommandInterceptor
        Implements IEnumerable
        Private ReadOnly m_Rows As New Dictionary(Of String, Dictionary(Of String, Object)())

        Public Sub Add(table As String, rows As Dictionary(Of String, Object)())
            ' The key ends in " AS " so a table name that prefixes another stays apart: "FROM
            ' [dbo].[Template] AS " is not found in "FROM [dbo].[Template_Group] AS [Extent1]".
            m_Rows.Add("FROM " & table & " AS ", rows)
        End Sub

        Public Overrides Sub ReaderExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of DbDataReader))
            ' Runs of whitespace, line breaks included, become one space so the keys and " FROM "
            ' match however Entity Framework lays out its SQL.
            Dim text = Regex.Replace(command.CommandText, "\s+", " ")
            Dim rows = m_Rows.FirstOrDefault(Function(r) text.Contains(r.Key)).Value
            If rows Is Nothing OrElse interceptionContext.Result Is Nothing Then Return
            Dim table = New DataTable()
            ' Only the select list before the first " FROM " is scanned, so "SELECT
            ' [Extent1].[Name] AS [Name], [Extent1].[Template_ID] AS [Template_ID] FROM
            ' [dbo].[Template] AS [Extent1]" gives the columns Name and Template_ID, not Extent1.
            For Each column As Match In Regex.Matches(text.Substring(0, text.IndexOf(" FROM ")), "AS \[(\w+)\]")
                table.Columns.Add(column.Groups(1).Value, GetType(Object))
            Next
            For Each row In rows
                ' Values go in column order; a key the query does not select is dropped.
                table.Rows.Add(table.Columns.Cast(Of DataColumn)().Select(Function(c) If(row.ContainsKey(c.ColumnName), row(c.ColumnName), DBNull.Value)).ToArray())
            Next
            ' The stand-in's reader is left open: it holds the connection until Entity Framework closes it.
            interceptionContext.Result = table.CreateDataReader()
        End Sub

        ''' <summary>
        ''' Needed only so the shared constructor's collection initializer compiles; it enumerates
        ''' the keyed rows.
        ''' </summary>
        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Rows.GetEnumerator()
        End Function
    End Class
End Class
