' Streams a project export to the browser as a file download, taking the project GUID and an
' optional version from the query string. The project is loaded first so the handler can check the
' user's permission and business unit. It then writes the export into the response and records an
' audit entry.
Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller

Public Class ProjectExport : Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Try
            Dim myProject As Project = ProjectController.GetProject(New Guid(context.Request.QueryString("ID")))

            ' Both Design permission and a matching business unit are required. Response.Redirect
            ' ends the response by default, so a denied user never reaches the export.
            If Not UserSettings.HasAccess(Permissions.Design) OrElse myProject.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                AuditLogger.LogAccessDeniedEvent
                context.Response.Redirect("~/AccessDenied.aspx")
            End If

            context.Response.ContentType = "application/octet-stream"
            context.Response.AddHeader("Content-Disposition", "attachment;")

            ' The export is written directly to the output stream. A missing version is passed on
            ' unchanged, and the audit text below records it as the latest version.
            ProjectController.ExportProjectToStream(UserSettings.BusinessUnit, New Guid(context.Request.QueryString("ID")), context.Request.QueryString("version"), UserSettings.TenantKey, context.Response.OutputStream)

            AuditLogger.LogEvent("Export Project", "Project Guid: " & context.Request.QueryString("ID") & " | Project Name: " & myProject.Name.Trim & " | Project Version: " & If(String.IsNullOrEmpty(context.Request.QueryString("version")), "latest version", "#" & context.Request.QueryString("version")))

        Catch ex As Exception
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' False, so ASP.NET does not reuse one handler instance across requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
