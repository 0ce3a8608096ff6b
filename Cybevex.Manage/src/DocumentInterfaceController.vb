Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Http
Imports Cybevex.ApiControllers.Common
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Upgrade

''' <summary>
''' Extracts placeholder references from template binaries and supports an edit-and-poll cycle on
''' templates. The project-scoped actions resolve the caller's business unit and answer 403 when the
''' project belongs to another unit. Every extraction path ends in GetPlaceholdersFromBinary, which
''' picks an Inspector method by format. The edit routes share a templateEditGuid: Post and
''' prepareforedit pass it to TemplateEditController, pollforedit reports changes through
''' Last-Modified and If-Modified-Since, and fromedit or download read the binary stored for that
''' edit.
''' </summary>
<DesignPermissions>
<RoutePrefix("api/v1/documentinterface")>
Public Class DocumentInterfaceController
    Inherits ApiController

    ''' <summary>
    ''' Gets all placeholders in templates
    ''' </summary>
    Function [Get](projectGuid As Guid) As DocumentInterfaceResults
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)
        Dim project = ProjectController.GetProject(projectGuid)

        Dim returnValue As New DocumentInterfaceResults
        Dim placeholders As New Dictionary(Of Guid, List(Of PlaceholderReference))
        returnValue.Placeholders = placeholders

        ' The placeholders dictionary is already attached, so a missing project returns an empty
        ' dictionary and an empty style array rather than a 404.
        If project Is Nothing Then
            returnValue.Styles = New StyleDetail() {}
            Return returnValue
        End If

        ' The ownership check runs only after the null check, so it never dereferences a missing
        ' project.
        If Not project.BusinessUnitGuid = businessUnitGuid Then
            Throw New HttpResponseException(HttpStatusCode.Forbidden)
        End If

        Dim binaries = ProjectController.GetBinaries(projectGuid)

        ' Get placeholders from query binaries
        Dim wordBinaries As New List(Of DocumentBinary)
        Dim documentInspector As New DocumentInfo.Inspector
        For Each binary In binaries
            ' Dictionary.Add throws if two binaries share a DocumentGuid, so each document may
            ' appear only once in the project's binaries.
            placeholders.Add(binary.DocumentGuid, GetPlaceholdersFromBinary(binary.FormatType, binary.Document))

            ' Only the Word formats are gathered, because style details are read from Word
            ' documents alone.
            If binary.FormatType = TemplateFormatType.WordBinary _
                Or binary.FormatType = TemplateFormatType.WordDocx _
                Or binary.FormatType = TemplateFormatType.WordDocm Then

                wordBinaries.Add(binary)
            End If
        Next

        ' Styles are computed once over all Word binaries together, not per document.
        returnValue.Styles = documentInspector.GetCustomStylesDetail(wordBinaries)

        Return returnValue
    End Function

    ''' <summary>
    ''' Get placeholders from the binary - converts to the right formats
    ''' </summary>
    Function Post(formatType As TemplateFormatType, templateEditGuid As Guid, <FromBody> binary As Byte()) As List(Of PlaceholderReference)
        ' Get Placeholders from binary
        Dim dateNow = DateTime.UtcNow

        Try
            ' Both dates are set to the same instant; GetPoll treats equal created and modified
            ' dates as an unchanged edit.
            TemplateEditController.Update(New TemplateEdit With {
                .DateCreated = dateNow,
                .DateModified = dateNow,
                .TemplateFormatType = formatType,
                .Id = templateEditGuid,
                .UserGuid = HttpContext.Current.User.UserGuid
            })
            TemplateEditController.UpdateBinary(templateEditGuid, binary)

            ' Placeholders come from the request bytes directly rather than from a re-read of the
            ' stored binary.
            Return GetPlaceholdersFromBinary(formatType, binary)
        Catch
            Throw
        End Try
    End Function

    <Route("prepareforedit")>
    Function [Get](projectGuid As Guid, fileGuid As Guid, templateEditGuid As Guid, formatType As Integer) As IHttpActionResult
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)
        Dim project = ProjectController.GetProject(projectGuid)

        If project Is Nothing Then
            ' Unlike the placeholder Get, a missing project here is reported as 404.
            Return StatusCode(HttpStatusCode.NotFound)
        End If

        If Not project.BusinessUnitGuid = businessUnitGuid Then
            Throw New HttpResponseException(HttpStatusCode.Forbidden)
        End If

        TemplateEditController.PrepareForEdit(projectGuid, fileGuid, templateEditGuid, HttpContext.Current.User.UserGuid, formatType)

        Return StatusCode(HttpStatusCode.Created)
    End Function

    <Route("pollforedit")>
    Function GetPoll(templateEditGuid As Guid) As IHttpActionResult
        Dim dateCreated As Date
        Dim dateModified As Date

        TemplateEditController.GetModifiedDates(templateEditGuid, dateCreated, dateModified)

        Dim ifModifiedSince = Request.Headers.IfModifiedSince
        If ifModifiedSince.HasValue Then
            ' HTTP dates carry whole seconds only, so the stored time is cut to seconds in UTC
            ' before comparing; for example 10:15:30.450 becomes 10:15:30, matching a header that
            ' echoes an earlier Last-Modified.
            Dim dt = New DateTime(dateModified.Year, dateModified.Month, dateModified.Day, dateModified.Hour, dateModified.Minute, dateModified.Second, DateTimeKind.Utc)
            ' Any difference, earlier or later, counts as a change and returns 200 with the
            ' current Last-Modified.
            If ifModifiedSince.Value <> New DateTimeOffset(dt) Then
                Dim response = New HttpResponseMessage(HttpStatusCode.OK)
                response.Content = New StringContent("")
                response.Content.Headers.LastModified = New DateTimeOffset(dateModified)
                Return ResponseMessage(response)
            Else
                Return StatusCode(HttpStatusCode.NotModified)
            End If
        Else
            ' With no header, equal created and modified dates mean nothing has changed since the
            ' edit was recorded, so the client gets 304.
            If dateCreated = dateModified Then
                Return StatusCode(HttpStatusCode.NotModified)
            End If
        End If

        ' The empty 200 body exists only to carry Last-Modified, which the client can send back as
        ' If-Modified-Since on its next poll.
        Dim defaultResponse = New HttpResponseMessage(HttpStatusCode.OK)
        defaultResponse.Content = New StringContent("")
        defaultResponse.Content.Headers.LastModified = New DateTimeOffset(dateModified)
        Return ResponseMessage(defaultResponse)
    End Function

    Private Function GetPlaceholdersFromBinary(formatType As TemplateFormatType, binary As Byte()) As List(Of PlaceholderReference)
        Dim inspector = New DocumentInfo.Inspector()

        ' Any format not matched below, including the Word formats, falls through to
        ' GetDocPlaceholderList.
        If formatType = TemplateFormatType.PowerPointPptx Then
            Return inspector.GetPptPlaceholderList(binary)
        ElseIf formatType = TemplateFormatType.ExcelXlsx OrElse formatType = TemplateFormatType.ExcelXlsm Then
            Return inspector.GetExcelPlaceholderList(binary)
        ElseIf formatType = TemplateFormatType.Xsd Then
            Return inspector.GetXsdPlaceholderList(binary)
        ElseIf formatType = TemplateFormatType.Pdf Then
            Return inspector.GetPdfPlaceholderList(binary)
        ElseIf formatType = TemplateFormatType.Txt OrElse formatType = TemplateFormatType.Txt OrElse formatType = TemplateFormatType.Html Then
            Return inspector.GetTextPlaceholderList(binary)
        ElseIf formatType = TemplateFormatType.Json Then
            Return inspector.GetJsonPlaceholderList(binary)
        End If

        Return inspector.GetDocPlaceholderList(binary)
    End Function

    <Route("download")>
    Async Function [Get](projectGuid As Guid, fileGuid As Guid, Optional templateEditGuid As Guid? = Nothing) As Task(Of Byte())
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)
        Dim project = ProjectController.GetProject(projectGuid)

        ' A missing project is tolerated when a templateEditGuid is supplied, because the bytes
        ' then come from the edit record; the business-unit check is skipped in that case.
        If project Is Nothing Then
            If templateEditGuid Is Nothing Then
                Throw New HttpResponseException(HttpStatusCode.NotFound)
            End If
        ElseIf Not project.BusinessUnitGuid = businessUnitGuid Then
            Throw New HttpResponseException(HttpStatusCode.Forbidden)
        End If

        ' Check for template edit record. If it is there, then get the latest version.
        If templateEditGuid IsNot Nothing Then
            ' An edit record takes precedence over the project's stored file.
            Return Await TemplateEditController.GetBinaryAsync(templateEditGuid.Value)
        End If

        Return Await ProjectController.GetBinaryAsync(projectGuid, fileGuid, "0")
    End Function

    <Route("fromedit")>
    Async Function GetFromEdit(templateEditGuid As Guid) As Task(Of List(Of PlaceholderReference))
        Try
            ' The format comes from the stored edit record, so the caller does not resend it.
            Dim templateEdit = TemplateEditController.GetTemplateEdit(templateEditGuid)
            Dim binary = Await TemplateEditController.GetBinaryAsync(templateEditGuid)
            Return GetPlaceholdersFromBinary(templateEdit.TemplateFormatType, binary)
        Catch
            Throw
        End Try
    End Function

End Class
