Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks

Public Class PrepareImageController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Echoes the first part of a multipart upload straight back as the response body.
    ''' </summary>
    Public Async Function Post() As Task(Of HttpResponseMessage)
        Dim provider = New MultipartMemoryStreamProvider()

        ' Read the MIME multipart asynchronously.
        Await Request.Content.ReadAsMultipartAsync(provider)
        ' Only the first part is used: the loop returns on its first pass. Any later parts are
        ' ignored.
        For Each part In provider.Contents
            Return New HttpResponseMessage(HttpStatusCode.OK) With {
                .Content = New StreamContent(Await part.ReadAsStreamAsync())
            }
        Next

        ' Reached only when the request has no parts at all.
        Return New HttpResponseMessage(HttpStatusCode.BadRequest)
    End Function
End Class
