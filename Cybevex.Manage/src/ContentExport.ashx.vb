Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports System.Web.SessionState

''' <summary>
''' Sends one version of a content item to the browser as a download, either as UTF-8 text or as raw
''' bytes. IReadOnlySessionState gives the handler read-only session access.
''' </summary>
Public Class ContentExport
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' A missing id, or one that is not a GUID, throws here, before the Try block below.
        Dim contentItemID As String = context.Request.QueryString("id").ToString()
        Dim item As ContentItem = ContentItemController.GetContentItem(New Guid(contentItemID), False)
        ' Both the ContentLibrary permission and a business unit match are required.
        If Not UserSettings.HasAccess(Permissions.ContentLibrary) OrElse item.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            context.Response.Redirect("~/AccessDenied.aspx")
        End If

        Try
            context.Response.ClearHeaders()
            ' Unformatted text is fetched as a string. Every other type is fetched as bytes using
            ' the item's ReferenceId.
            If item.ContentTypeId = ContentType.UnformattedText Then
                Dim content As String = Cybevex.Library.LibraryService.GetText(item.ProviderName, contentItemID, context.Request.QueryString("version").ToString)

                context.Response.ContentType = "text/plain;charset=utf-8"
                ' The attachment disposition makes the browser save the response instead of
                ' displaying it.
                context.Response.AddHeader("Content-Disposition", "attachment")
                context.Response.Write(content)
            Else
                Dim content As Byte() = Cybevex.Library.LibraryService.GetData(item.ProviderName, contentItemID, item.ReferenceId, context.Request.QueryString("version").ToString)

                context.Response.ContentType = "application/octet-stream"
                context.Response.AddHeader("Content-Disposition", "attachment")

                context.Response.BinaryWrite(content)
            End If

            ' The audit entry is written only after the content has been written to the response.
            AuditLogger.LogEvent("Export Content Item", "Content Item Guid: " & contentItemID & " | Content Item Version: #" & context.Request.QueryString("version"))
        Catch ex As Exception
            ' On failure, the exception is logged and the buffered output is cleared, so the
            ' client gets a bare 500.
            EventLogController.LogException("Export Content Item error: ", ex)
            context.Response.Clear()
            context.Response.StatusCode = 500
        End Try
    End Sub

    ''' <summary>
    ''' The handler keeps no per-request fields, so ASP.NET may reuse one instance across requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

End Class
