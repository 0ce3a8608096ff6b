' Lists the user's projects returned for "Publish", keeping those whose type matches the Type
' query value. Type 1 also keeps type 6 projects. PrepareName JavaScript-encodes names for client
' script.
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Microsoft.Security.Application

Public Class SelectProject
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' When a write-back target is given with Type 1, the clear button is hidden on the
            ' client.
            If Request.QueryString("WriteBackId") <> "" And Request.QueryString("Type") = "1" Then
                ClientScript.RegisterStartupScript(Me.GetType(), "WriteBackId", "document.getElementById('btnClear').style.display = 'none';", True)
            End If

            Dim projs As Cybevex.Model.ProjectCollection = ProjectController.GetProjects(Talrarix.MvcControllers.UserSettings.UserGuid, "Publish")
            ' Type must be an integer string, because CInt throws on anything else.
            Dim type As Integer = CInt(Request.QueryString("Type"))

            'We link Survey projects with smart document projects
            For i As Integer = projs.Count - 1 To 0 Step -1
                Dim proj As Cybevex.Model.Project = projs(i)
                ' Type 1 keeps projects of type 1 and 6; Type 2 keeps only type 2.
                If proj.ProjectTypeId <> type AndAlso (type <> 1 OrElse proj.ProjectTypeId <> 6) Then
                    projs.Remove(proj)
                End If
            Next

            rpProjects.DataSource = projs
            rpProjects.DataBind()
        End If
    End Sub

    Public Function PrepareName(folder As Cybevex.Model.Project) As String
        Return Encoder.JavaScriptEncode(folder.Name)
    End Function

End Class
