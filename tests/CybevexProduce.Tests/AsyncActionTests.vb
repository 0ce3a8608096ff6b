' One test posts a wrong password to Produce's sign-in page over real HTTP and expects the refusal
' text. The identity extension it plugs in, RemoteDirectoryIdentity, answers only after a real
' await. StartProduce copies the web root with the host assembly and adds Global.asax. It points
' Web.config at the SQL port and registers the extension's assembly-qualified name as the
' Extensions' Directory entry in appsettings.json. Send performs a GET, or a form POST, with one
' CookieContainer, so the anti-forgery cookie from the GET goes with the POST.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Cybevex.Extension.IdentityExtension

''' <summary>
''' Produce from a copy of its web root, under the project's host (stubs/AspNetHost) and SQL Server stand-in
''' (stubs/SqlServer), with a forms identity extension whose check goes on after a real Await.
''' </summary>
Public Class AsyncActionTests

    <Fact>
    Public Sub SignInPageShowsTheRefusalAfterAnAwait()
        Dim baseUrl = StartProduce()
        Dim cookies As New CookieContainer()
        Dim page = Send(baseUrl & "Account/Login", Nothing, cookies)
        ' The regex needs the attributes in the order name, type, value; with no match the token
        ' is empty and the POST carries an empty token.
        Dim token = Regex.Match(page.Item2, "name=""__RequestVerificationToken"" type=""hidden"" value=""([^""]*)""").Groups(1).Value

        ' AccountController.Login awaits the identity extension, then renders its view.
        Dim answer = Send(baseUrl & "Account/Login", "__RequestVerificationToken=" & Uri.EscapeDataString(token) & "&UserName=ann&Password=wrong", cookies)

        ' 200 shows the refusal is rendered as the page itself, not as a redirect or error.
        Assert.Equal(200, answer.Item1)
        Assert.Contains("The user name or password is incorrect.", answer.Item2)
    End Sub

    Private Shared Function StartProduce() As String
        Dim source = ProduceWebRoot.Source
        Dim root = ProduceWebRoot.Copy("ProduceWebRoot", GetType(AspNetHost.Host))
        IO.File.Copy(Path.Combine(source, "Global.asax"), Path.Combine(root, "Global.asax"))
        IO.File.WriteAllText(Path.Combine(root, "Web.config"), IO.File.ReadAllText(Path.Combine(source, "Web.config")).Replace("127.0.0.1,1433;", "127.0.0.1," & ProduceWebRoot.StandIn.Port & ";"))
        ' The inserted entry ends with a comma, so the original Extensions object must hold at
        ' least one member after it.
        IO.File.WriteAllText(Path.Combine(root, "appsettings.json"), IO.File.ReadAllText(Path.Combine(source, "appsettings.json")).Replace("""Extensions"": {", """Extensions"": {" & vbLf & "    ""Directory"": """ & GetType(RemoteDirectoryIdentity).AssemblyQualifiedName & ""","))

        Dim url = "http://127.0.0.1:" & ProduceWebRoot.FreePort() & "/"
        ProduceWebRoot.Host(Of AspNetHost.Host)(root).Start(url)
        Return url
    End Function

    Private Shared Function Send(url As String, form As String, cookies As CookieContainer) As Tuple(Of Integer, String)
        Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.CookieContainer = cookies
        ' A long timeout, as the first request to the new site also starts the application.
        request.Timeout = 180000
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(form)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = DirectCast(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            Return Tuple.Create(CInt(response.StatusCode), reader.ReadToEnd())
        End Using
    End Function

End Class

''' <summary>A forms identity extension that asks a remote directory: the answer (a refusal) comes on another thread.</summary>
Public Class RemoteDirectoryIdentity
    Inherits FormsIdentityExtension

    Public Overrides Property ExtensionIdentity As ExtensionIdentity
        Get
            ' The same id and name on every get; the setter ignores its value.
            Return New ExtensionIdentity With {.Id = New Guid("5f3c2a10-7b1e-4c9d-9a61-2d8e0f4b7c01"), .Name = "Directory"}
        End Get
        Protected Set(value As ExtensionIdentity)
        End Set
    End Property

    Public Overrides Function ProcessUnauthenticatedResponseAsync() As Task(Of ResponseDetails)
        Return Task.FromResult(New ResponseDetails())
    End Function

    Public Overrides Async Function ValidateAndGetUserAsync(username As String, password As String) As Task(Of Guid)
        ' Task.Delay finishes later on a timer, so the method truly suspends; Guid.Empty is the
        ' answer for every name and password, which the test sees as the incorrect-credentials
        ' message.
        Await Task.Delay(50)
        Return Guid.Empty
    End Function
End Class
