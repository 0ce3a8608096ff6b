' Serves REST-style endpoints over the calling user's in-progress answer files: list, get
' metadata, create or update metadata, delete, and read or write the XML body. Each per-id action
' loads the record and compares its owner Guid with the current user. A missing record returns
' 404, and a record owned by another user returns 403. Delete is the exception, answering 204 when
' the record is missing. Metadata lookups use GetAnswerFileNoXml without a tenant key, while the
' XML read and all writes use the key from GetTenantKey. Post stores metadata only, and the XML
' arrives separately through the Xml POST action.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Talrarix.MvcControllers

<TokenAuthorize()>
Public Class InProgressAnswerFilesController
    Inherits ApiController
    ' Get: api/InProgressAnswerFiles
    Function [Get]() As IQueryable(Of Talrarix.Model.Apis.AnswerFile)
        ' Only answer files belonging to the caller's Guid are requested.
        Dim answerCollection = Controller.AnswerFileController.GetInProgressAnswerFiles(System.Web.HttpContext.Current.User.UserGuid())

        Dim results =
            From userAnswerFile As Model.AnswerFile In answerCollection
            Select New Talrarix.Model.Apis.AnswerFile() With {
                .AnswerFileGuid = userAnswerFile.AnswerFileGuid,
                .Description = userAnswerFile.Description,
                .ProjectGroupGuid = userAnswerFile.ProjectGroupGuid,
                .RunDateUtc = userAnswerFile.RunDateUtc,
                .FirstLaunchTimeUtc = userAnswerFile.FirstLaunchTimeUtc,
                .RunID = userAnswerFile.RunID
            }

        ' AsQueryable wraps the projected sequence so the action can return IQueryable.
        Return results.AsQueryable()
    End Function

    ' GET: api/InProgressAnswerFiles/5
    Function [Get](id As Guid) As Talrarix.Model.Apis.AnswerFile
        Dim answerFile = Controller.AnswerFileController.GetAnswerFileNoXml(id)
        ' The existence check comes before the ownership check, so an unknown id yields 404 rather
        ' than 403.
        If answerFile Is Nothing Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.NotFound))
        ElseIf answerFile.UserGuid <> System.Web.HttpContext.Current.User.UserGuid() Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
        Else
            Return New Talrarix.Model.Apis.AnswerFile With {
                .AnswerFileGuid = answerFile.AnswerFileGuid,
                .Description = answerFile.Description,
                .ProjectGroupGuid = answerFile.ProjectGroupGuid,
                .RunDateUtc = answerFile.RunDateUtc,
                .FirstLaunchTimeUtc = answerFile.FirstLaunchTimeUtc
            }
        End If
    End Function

    Function Post(data As Talrarix.Model.Apis.AnswerFile) As HttpResponseMessage
        ' Post acts as create-or-update. It is refused only when the id already exists under
        ' another user; a new id or the caller's own record proceeds.
        Dim existingAnswerFile = Controller.AnswerFileController.GetAnswerFileNoXml(data.AnswerFileGuid)
        If existingAnswerFile IsNot Nothing AndAlso existingAnswerFile.UserGuid <> System.Web.HttpContext.Current.User.UserGuid() Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
        End If

        Dim answerFile As New Model.AnswerFile
        Dim loginTimeUtc As DateTime?
        Dim analyticsDeviceLogData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc)
        answerFile.AnswerFileGuid = data.AnswerFileGuid
        ' The record is saved with an empty AnswerString; the XML is uploaded through the Xml POST
        ' action.
        answerFile.AnswerString = ""
        answerFile.Description = data.Description
        answerFile.RunDateUtc = data.RunDateUtc
        ' When the client omits FirstLaunchTimeUtc, it defaults to RunDateUtc. For example,
        ' RunDateUtc 10:00 with no first launch time stores 10:00 for both.
        If data.FirstLaunchTimeUtc.HasValue Then
            answerFile.FirstLaunchTimeUtc = data.FirstLaunchTimeUtc.Value
        Else
            answerFile.FirstLaunchTimeUtc = data.RunDateUtc
        End If
        answerFile.ProjectGroupGuid = data.ProjectGroupGuid
        answerFile.InProgress = True
        ' The owner is always the caller, never taken from the posted data.
        answerFile.UserGuid = System.Web.HttpContext.Current.User.UserGuid()
        answerFile.RunID = data.RunID
        answerFile.LoginTimeUtc = loginTimeUtc
        answerFile.Latitude = analyticsDeviceLogData.Item1
        answerFile.Longitude = analyticsDeviceLogData.Item2

        Controller.AnswerFileController.Update(answerFile, GetTenantKey())

        ' The response is 201 whether the record was new or already existed.
        Return New HttpResponseMessage(HttpStatusCode.Created)
    End Function

    ' DELETE: api/InProgressAnswerFiles/5
    Function Delete(id As Guid) As HttpResponseMessage
        Dim answerFile = Controller.AnswerFileController.GetAnswerFileNoXml(id)
        ' A missing record returns 204 just like a successful delete, so repeating a delete does
        ' not fail.
        If answerFile Is Nothing Then
            Return New HttpResponseMessage(HttpStatusCode.NoContent)
        ElseIf answerFile.UserGuid <> System.Web.HttpContext.Current.User.UserGuid() Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
        Else
            Controller.AnswerFileController.Delete(id)
            Return New HttpResponseMessage(HttpStatusCode.NoContent)
        End If
    End Function

    <HttpGet()>
    Public Function Xml(id As Guid) As String
        ' This action needs the tenant key because it loads the full record including
        ' AnswerString, unlike the NoXml lookups.
        Dim answerFile = Controller.AnswerFileController.GetAnswerFile(id, GetTenantKey)
        If answerFile Is Nothing Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.NotFound))
        ElseIf answerFile.UserGuid <> System.Web.HttpContext.Current.User.UserGuid() Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
        Else
            Return answerFile.AnswerString
        End If
    End Function

    <HttpPostOrRedirect()>
    Public Function Xml(id As Guid, <FromBody()> data As String) As HttpResponseMessage
        Dim key = GetTenantKey()

        Dim answerFile = Controller.AnswerFileController.GetAnswerFileNoXml(id)
        If answerFile Is Nothing Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.NotFound))
        ElseIf answerFile.UserGuid <> System.Web.HttpContext.Current.User.UserGuid() Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
        Else
            ' Only AnswerString is replaced on the loaded record. Description, dates and owner are
            ' written back unchanged.
            answerFile.AnswerString = data
            Controller.AnswerFileController.Update(answerFile, key)
            Return New HttpResponseMessage(HttpStatusCode.Created)
        End If
    End Function

#Region " Helper Methods "
    Private Function GetTenantKey() As Byte()
        ' The business unit is resolved from the current user. Its tenant key is what Update and
        ' GetAnswerFile receive.
        Dim businessUnit = BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid())

        Return BusinessUnitController.GetTenantKey(businessUnit)
    End Function
#End Region

End Class
