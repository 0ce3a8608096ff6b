' Serves the signed-in user's documents over a web API and streams a single document's bytes. The
' caller's user GUID is read from the current HTTP context on every request, and each query only
' returns documents with that owner. Both list actions join each document to its queued job so the
' result can carry the job's project group. They drop action-only documents and sort newest first.
Imports Cybevex.Model
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Extension
Imports System.Net.Http

<TokenAuthorize()>
Public Class DocumentsController
    Inherits ApiController

    ''' <summary>
    ''' A single catalog instance serves every action of this controller instance, and the returned
    ''' queries are built on it.
    ''' </summary>
    Private db As New Data.Service.CybevexCatalog

    ' GET: api/Documents/guid
    Public Function [Get](ByVal id As Guid) As IQueryable(Of Talrarix.Model.Apis.Document)
        Dim userGuid As Guid = HttpContext.Current.User.UserGuid()

        ' The inner join drops documents whose JobId has no queued job. The owner filter makes
        ' another user's job id return an empty list rather than an error.
        Return (From doc In db.Documents
                Join job In db.QueuedJobs On doc.JobId Equals job.JobId
                Where doc.UserGuid = userGuid And
                    doc.JobId = id And doc.ActionOnly = False
                Order By doc.DateCreatedUtc Descending
                Select New Talrarix.Model.Apis.Document With {
                    .DateCreatedUtc = doc.DateCreatedUtc,
                    .DisplayName = doc.DisplayName,
                    .DocumentId = doc.DocumentId,
                    .Extension = doc.Extension,
                    .JobId = doc.JobId,
                    .ProjectGroupGuid = job.ProjectGroupGuid
        }).AsQueryable
    End Function

    ''' <summary>
    ''' This returns the same projection as the job-scoped Get, but across all of the caller's jobs.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of Talrarix.Model.Apis.Document)
        Dim userGuid As Guid = HttpContext.Current.User.UserGuid()

        Return (From doc In db.Documents
                Join job In db.QueuedJobs On doc.JobId Equals job.JobId
                Where doc.UserGuid = userGuid And
                    doc.ActionOnly = False
                Order By doc.DateCreatedUtc Descending
                Select New Talrarix.Model.Apis.Document With {
                    .DateCreatedUtc = doc.DateCreatedUtc,
                    .DisplayName = doc.DisplayName,
                    .DocumentId = doc.DocumentId,
                    .Extension = doc.Extension,
                    .JobId = doc.JobId,
                    .ProjectGroupGuid = job.ProjectGroupGuid
        }).AsQueryable
    End Function

    <HttpGet>
    Public Async Function Binary(id As Guid, documentId As Guid, extension As String) As Task(Of HttpResponseMessage)
        ' Here id is the job id and goes last, after the user, document and extension.
        Dim stream = Await Controller.DocumentController.GetStreamAsync(
            HttpContext.Current.User.UserGuid(),
            documentId,
            extension,
            id)
        ' A missing stream becomes a 404 instead of an empty 200 body.
        If stream Is Nothing Then
            Throw New HttpResponseException(New HttpResponseMessage(Net.HttpStatusCode.NotFound))
        End If
        Dim result = New HttpResponseMessage(Net.HttpStatusCode.OK) With {
            .Content = New StreamContent(stream)
        }
        ' The content type is always octet-stream, whatever the extension.
        result.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")

        Return result
    End Function

End Class
