' Three tests share one Manage site, started on first use and reached over real HTTP: its SOAP
' authentication and admin services, the API's token check, and the WebDAV verbs of an Office
' save. StartManage builds a fresh folder from the web root's bin, the host assembly, Global.asax
' and the two .asmx files. It rewrites the SQL port in Web.config and appsettings.json to the
' server PageHost starts, then hosts the folder in an ASP.NET application domain on a free port.
Imports System.IO
Imports System.Web.Hosting
Imports System.Web.Services.Protocols
Imports Cybevex.Administration.Proxy
Imports Cybevex.Model

''' <summary>
''' 038's SOAP client (AdminServiceProxy) against Manage's authentication and admin services, served over HTTP from a
''' copy of Manage's web root by the project's host (stubs/AspNetHost) with the data layer on the SQL Server stand-in
''' (an empty database).
''' </summary>
Public Class SoapProxyTests
    ''' <summary>
    ''' Lazy's default mode runs StartManage at most once, and a startup exception is cached, so
    ''' each later test fails with that same exception.
    ''' </summary>
    Private Shared ReadOnly ManageUrl As New Lazy(Of String)(AddressOf StartManage)

    <Fact>
    Public Sub SoapProxyReachesManagesServices()
        Dim baseUrl = ManageUrl.Value
        Dim proxy As New AdminServiceProxy() With {.Url = baseUrl & "authenticationService.asmx"}

        Assert.Equal("forms", proxy.AuthMode())
        ' The empty database has no such user: the service's own refusal.
        Assert.Contains("User Name or Password is invalid.", Assert.Throws(Of SoapException)(Function() proxy.Login("admin", "wrong")).Message)

        proxy.Url = baseUrl & "adminService.asmx"
        ' A random Guid that no sign-in issued, so the admin service refuses it with its session
        ' check.
        proxy.SessionHeaderValue = New SessionHeader() With {.SessionId = Guid.NewGuid()}
        Assert.Contains("Invalid session id", Assert.Throws(Of SoapException)(Function() proxy.GetContentItemList(New ContentItemSearchOptions())).Message)
    End Sub

    <Fact>
    Public Sub TheApiAnswersATokenThatIsNoSessionIdWithBadRequest()
        Using client As New Net.Http.HttpClient()
            ' The value does not parse as a Guid, and the expected answer is BadRequest, not
            ' Unauthorized.
            client.DefaultRequestHeaders.Add("Authorization-Token", "not-a-session-id")
            Assert.Equal(Net.HttpStatusCode.BadRequest, client.GetAsync(ManageUrl.Value & "api/v1/CurrencySymbols").Result.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub WebDavStepsOfAnOfficeSaveAreAnswered()
        Dim url = ManageUrl.Value & "api/v1/documentwebdav/" & Guid.NewGuid().ToString() & "/a.docx"
        Using client As New Net.Http.HttpClient()
            Assert.Equal(Net.HttpStatusCode.OK, client.SendAsync(New Net.Http.HttpRequestMessage(New Net.Http.HttpMethod("PROPPATCH"), url)).Result.StatusCode)
            Dim propFind As New Net.Http.HttpRequestMessage(New Net.Http.HttpMethod("PROPFIND"), url) With {
                .Content = New Net.Http.StringContent("<propfind xmlns=""DAV:""><allprop/></propfind>")}
            ' 207 is WebDAV's Multi-Status, compared as a number.
            Assert.Equal(207, CInt(client.SendAsync(propFind).Result.StatusCode))
            Dim lock As New Net.Http.HttpRequestMessage(New Net.Http.HttpMethod("LOCK"), url) With {
                .Content = New Net.Http.StringContent("<lockinfo xmlns=""DAV:""><owner><href>Smith &amp; Jones</href></owner></lockinfo>")}
            ' The owner is sent escaped; XDocument.Parse needs well-formed XML back, and Single
            ' requires exactly one owner element holding the unescaped text.
            Assert.Equal("Smith & Jones", XDocument.Parse(client.SendAsync(lock).Result.Content.ReadAsStringAsync().Result).Descendants(XNamespace.Get("DAV:") + "owner").Single().Value)
        End Using
    End Sub

    Private Shared Function StartManage() As String
        Dim sqlPort = PageHost.StartSqlStandIn()

        Dim source = PageCodeTests.FindWebRoot()
        Dim root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SoapWebRoot")
        ' Needed because the three named files are copied without overwrite and would throw if
        ' left from an earlier run.
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        ' The host's assembly goes into bin so CreateApplicationHost can load AspNetHost.Host
        ' inside the new domain.
        For Each file In Directory.GetFiles(Path.Combine(source, "bin")).Concat({GetType(AspNetHost.Host).Assembly.Location})
            IO.File.Copy(file, Path.Combine(root, "bin", Path.GetFileName(file)), True)
        Next
        For Each name In {"Global.asax", "authenticationService.asmx", "adminService.asmx"}
            IO.File.Copy(Path.Combine(source, name), Path.Combine(root, name))
        Next
        For Each name In {"Web.config", "appsettings.json"}
            IO.File.WriteAllText(Path.Combine(root, name), IO.File.ReadAllText(Path.Combine(source, name)).Replace("127.0.0.1,1433;", "127.0.0.1," & sqlPort & ";"))
        Next

        Dim url = "http://127.0.0.1:" & PageHost.FreePort() & "/"
        DirectCast(ApplicationHost.CreateApplicationHost(GetType(AspNetHost.Host), "/", root), AspNetHost.Host).Start(url)
        ' The trailing slash lets callers append relative paths.
        Return url
    End Function
End Class
