Imports Cybevex.Model
Imports Cybevex.Controller
Imports Talrarix.MvcControllers
Imports System.Web
Imports System.Web.SessionState

Public Class GetFragment
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    ''' <summary>
    ''' Sends a content item's stored data as a binary attachment, after checking ContentLibrary
    ''' permission and that the item belongs to the user's business unit.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim ctlItemGuid As String = context.Request.QueryString("Guid").ToString
        Dim bResponse As Byte()

        Dim dciItem As ContentItem = ContentItemController.GetContentItem(New Guid(ctlItemGuid), False)

        ' A user without the permission, or an item from another business unit, leads to an
        ' access-denied log entry and a redirect.
        If UserSettings.HasAccess(Permissions.ContentLibrary) = False OrElse dciItem.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            AuditLogger.LogAccessDeniedEvent()
            context.Response.Redirect("~/AccessDenied.aspx")
        End If

        bResponse = Library.LibraryService.GetData(dciItem.ProviderName, ctlItemGuid, dciItem.ReferenceId, Date.MaxValue)

        Try
            ' Clears earlier headers so only the octet-stream type and attachment disposition go
            ' out. Any error while writing is caught and ignored.
            context.Response.ClearHeaders()

            context.Response.ContentType = "application/octet-stream"
            context.Response.AddHeader("Content-Disposition", "attachment")

            context.Response.BinaryWrite(bResponse)
        Catch

        End Try
    End Sub
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' ASP.NET may reuse one instance across requests; the handler keeps no per-request
            ' fields.
            Return True
        End Get
    End Property

End Class
