' Serves the data behind data-source questions in a wizard: a search view, a JSON grid, and two
' autocomplete lists. Each action finds the wizard session from the Session and a log GUID, then
' looks up the question on the current page with FindQuestionDeep. When a repeat path is given,
' the actions swap that question for the node the path selects. Grid hands its model to
' CreateJsonGrid, which turns rows into HTML-bearing JSON cells. GenerateActionItem supplies the
' per-row menu entries for some data sources, and GridErrorResponse replaces the grid when the
' model reports an error.
Imports System.Text
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports Cybevex.Common.Extensions.StringExtensions
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.UI
Imports Cybevex.ViewModel.Core
Imports Talrarix.MvcControllers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports Microsoft.Security.Application
Imports Cybevex.Common
Imports Encoder = Microsoft.Security.Application.Encoder

''' <summary>
''' Every action requires an authenticated user unless it carries AllowAnonymous, as Grid does.
''' </summary>
<Authorize>
Public Class DataController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Renders the search view for one data-source question, passing the Data query value through
    ''' as the model's SelectionField.
    ''' </summary>
    <HttpGet>
    Function Search(fragmentGuid As Guid, questionGuid As Guid) As ActionResult
        ' RepeatPath is a comma-separated list, so "0,2" reaches GetRepeatPathNode as {"0","2"}.
        Dim repeatPath As String = Request.QueryString("RepeatPath")
        Dim wizSession = General.GetWizardSession(Session, Request.QueryString("logGuid"))
        If wizSession Is Nothing Then Return Content("")

        ' DirectCast requires the found question to be a DatasourceQuestion, or the cast throws.
        Dim dataSourceQuestion = DirectCast(wizSession.Pages(wizSession.CurrentPageIndex).
            FindQuestionDeep(fragmentGuid, questionGuid, Nothing), DatasourceQuestion)

        ' The repeat node is resolved whenever RepeatPath is non-empty, whether or not the
        ' question sits inside a repeat.
        If Not String.IsNullOrEmpty(repeatPath) Then
            dataSourceQuestion = dataSourceQuestion.WizardFragment.GetRepeatPathNode(dataSourceQuestion, repeatPath.Split(","c))
        End If

        Dim model As New DataSearchViewModel(dataSourceQuestion)
        model.SelectionField = Request.QueryString("Data")
        Return View(model)

    End Function

    ''' <summary>
    ''' AllowAnonymous lifts the class-level Authorize for this action, so the grid can be requested
    ''' without a login.
    ''' </summary>
    <HttpGet>
    <AllowAnonymous()>
    Function Grid(fragmentGuid As Guid, questionGuid As Guid, resetData As Boolean) As ActionResult
        Dim repeatPath As String = Request.QueryString("RepeatPath")
        Dim wizSession = General.GetWizardSession(Session, Request.QueryString("logGuid"))
        Dim result As String

        Dim model As GridViewModel
        If wizSession IsNot Nothing Then
            Dim dataSourceQuestion = DirectCast(wizSession.Pages(wizSession.CurrentPageIndex).
                FindQuestionDeep(fragmentGuid, questionGuid, Nothing), DatasourceQuestion)

            If Not String.IsNullOrEmpty(repeatPath) Then
                dataSourceQuestion = dataSourceQuestion.WizardFragment.GetRepeatPathNode(dataSourceQuestion, repeatPath.Split(","c))
            End If

            ' The clear runs before GridViewModel is built, so the model is created from the data
            ' source after its cache is cleared.
            If resetData Then dataSourceQuestion.DataSource.ClearCacheAndExpectChange()
            model = New GridViewModel(dataSourceQuestion)
            result = CreateJsonGrid(model).ToString
        Else
            ' Without a session the caller still gets valid grid JSON, with empty columns and data
            ' arrays.
            result = "{""columns"":[], ""data"":[]}"
        End If

        Return Content(result, "application/json; charset=utf-8")
    End Function


    ''' <summary>
    ''' Input validation is turned off so a term containing markup-like characters reaches the
    ''' action rather than being rejected by request validation.
    ''' </summary>
    <ValidateInput(False)>
    <HttpGet>
    Function AutoComplete(term As String, fragmentGuid As Guid, questionId As Guid, logGuid As String, repeatPath As String) As JsonResult

        Dim filteredItems As New List(Of String)
        Dim dataSourceQuestion As DatasourceQuestion = GetCurrentDataSourceQuestion(fragmentGuid, questionId, logGuid, repeatPath)
        If dataSourceQuestion Is Nothing Then Return Json(filteredItems, JsonRequestBehavior.AllowGet)

        ' The display field's values are read without a filter, and each value whose text contains
        ' the term, as ContainsIgnoreCase decides, is returned. An empty list comes back when no
        ' question resolves.
        For Each Item In dataSourceQuestion.OutputValues(dataSourceQuestion.DatasourceQuestionModel.DisplayField, False)
            If Item.ToString.ContainsIgnoreCase(term) Then
                filteredItems.Add(Item.ToString)
            End If
        Next

        Return Json(filteredItems, JsonRequestBehavior.AllowGet)

    End Function

    ''' <summary>
    ''' Unlike AutoComplete, this action does no matching on term. It stores the term on the
    ''' question so the data source's filter can use it, then returns every display value it yields.
    ''' </summary>
    <ValidateInput(False)>
    <HttpGet>
    Function AutoCompleteUserEnteredToDataFilter(term As String, fragmentGuid As Guid, questionId As Guid, logGuid As String, repeatPath As String) As JsonResult
        Dim filteredItems As New List(Of String)

        Dim dataSourceQuestion As DatasourceQuestion = GetCurrentDataSourceQuestion(fragmentGuid, questionId, logGuid, repeatPath)
        If dataSourceQuestion Is Nothing Then Return Json(filteredItems, JsonRequestBehavior.AllowGet)

        'updating user entered value with current value in javascript variable so that the filter field apply with its latest value
        dataSourceQuestion.UserEntered = term

        ' An exception while reading values ends the loop, and whatever items were collected
        ' before it are still returned as JSON.
        Try
            For Each Item In dataSourceQuestion.OutputValues(dataSourceQuestion.DatasourceQuestionModel.DisplayField, False)
                filteredItems.Add(Item.ToString)
            Next

        Catch ex As Exception
        End Try

        Return Json(filteredItems, JsonRequestBehavior.AllowGet)

    End Function

    ''' <summary>
    ''' Shared lookup for the autocomplete actions. It returns Nothing when there is no wizard
    ''' session or the found question is not a DatasourceQuestion, so callers can return an empty
    ''' list.
    ''' </summary>
    Private Function GetCurrentDataSourceQuestion(fragmentGuid As Guid, questionId As Guid, logGuid As String, repeatPath As String) As DatasourceQuestion
        Dim wizSession = General.GetWizardSession(Session, logGuid)
        If wizSession Is Nothing Then Return Nothing

        Dim question As Question = wizSession.Pages(wizSession.CurrentPageIndex).
                            FindQuestionDeep(fragmentGuid, questionId, Nothing)

        If Not TypeOf question Is DatasourceQuestion Then Return Nothing

        ' The repeat path is applied only when the question has a LayoutRepeatParent, unlike
        ' Search and Grid, which apply it whenever RepeatPath is present.
        If Not question.LayoutRepeatParent Is Nothing Then
            question = question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(","c))
        End If

        Return question
    End Function

    ''' <summary>
    ''' Builds one dropdown menu entry. With a message it calls wiz.doAction(message, appRoot, url),
    ''' and without one it calls wiz.goToLink(appRoot, url).
    ''' </summary>
    Private Function GenerateActionItem(actionUrl As String, text As String, Optional message As String = Nothing) As String
        Dim result As String = ""

        If Not String.IsNullOrEmpty(message) Then
            result = "wiz.doAction('" & message & "', '" & Url.Content("~/") & "', '" & actionUrl & "'); return false;"
        Else
            result = "wiz.goToLink('" & Url.Content("~/") & "', '" & actionUrl & "'); return false;"
        End If

        ' For example, text "Delete", message "Sure?" and url "Home/AbortForm/5" with the app at
        ' the site root yield an li whose onclick is wiz.doAction('Sure?', '/',
        ' 'Home/AbortForm/5'); return false;.
        Return String.Format(
                             "<li role=""presentation""><a role =""menuitem"" href=""#"" onclick=""{0}"">{1}</a></li>",
                             result,
                              text)
    End Function

    ''' <summary>
    ''' Returns {columns, data}, or the error object from GridErrorResponse when the model has an
    ''' ErrorMessage. Each data row is an array of HTML strings, one for each column kept in the
    ''' header.
    ''' </summary>
    Private Function CreateJsonGrid(model As GridViewModel) As JObject
        ' Upper-cased so the text matches the upper-case GUID literals in the Select Case below.
        Dim datasourceGuid As String = model.Question.DatasourceQuestionModel.DataObjectTypeGuid.ToString.ToUpper
        Dim projectGroupGuid As Guid = model.Question.WizardFragment.WizardSession.ProjectGroupGuid
        Dim byteArrayType As Type = GetType(Byte())
        Dim tableTypeGuid As Type = GetType(DataTable)
        ' The user's group list is fetched once per grid and reused for every row's
        ' group-assignment check.
        Dim usersGroups As List(Of Guid) = GroupController.GroupsByUser(UserSettings.UserGuid)
        Dim groupGuids As List(Of String) = usersGroups.Select(Function(g) g.ToString).ToList()
        Dim userGuid As String = UserSettings.UserGuid.ToString()
        Dim results As New JObject
        Dim rows As New JArray
        Dim columns As New JArray
        ' Both arrays are attached to results before the loops below fill them.
        results("columns") = columns
        results("data") = rows

        ' A non-empty ErrorMessage skips all row building and returns only the error object.
        If String.IsNullOrEmpty(model.ErrorMessage) Then
            ' Columns of type Byte() or DataTable are left out. The row loop applies the same
            ' test, so the cell positions stay aligned with the header entries.
            For Each col In model.Results.Columns
                'Skip image columns
                If col.DataType <> byteArrayType AndAlso col.DataType <> tableTypeGuid Then
                    Dim currentCol As New JObject
                    currentCol("displayname") = HttpUtility.HtmlEncode(col.DisplayName)
                    currentCol("name") = HttpUtility.HtmlEncode(col.ColumnName)
                    If Not col.Sortable Then
                        currentCol("nosort") = True
                    End If
                    columns.Add(currentCol)
                End If
            Next

            ' model.Data, when present, is read at the same index as model.Results, so row i's
            ' link fields come from Data(i).
            For i = 0 To model.Results.Count - 1
                Dim row As IDataRow = model.Results(i)
                Dim cols As IList(Of IDataColumn) = model.Results.Columns
                Dim linkCols As IDataRow = Nothing
                Dim currentRow As New JArray

                If Not model.Data Is Nothing Then linkCols = model.Data(i)

                rows.Add(currentRow)
                For j = 0 To cols.Count - 1

                    'Skip image columns
                    If cols(j).DataType <> byteArrayType AndAlso cols(j).DataType <> tableTypeGuid Then
                        ' Each cell is built in a fixed order: an optional lock image opening a
                        ' span, then a link or plain sanitized text, the closing span, and finally
                        ' the optional action dropdown.
                        Dim dropdownMenu As String = String.Empty
                        Dim linkText As String = Nothing
                        Dim lockedItem As String = Nothing
                        Dim currentItem As String = String.Empty

                        ' Links and menus are built only when a linked data row exists. Otherwise
                        ' the cell is just the sanitized value.
                        If linkCols IsNot Nothing Then
                            If cols(j).OperationsDropdown Then

                                'Special code for CustomTaskList module
                                Select Case datasourceGuid

                                    ' Visual Basic Case branches do not fall through. A Case with
                                    ' no statements, like this one and the one after it, matches
                                    ' but adds no menu items.
                                    Case "6A6E88E3-473B-41B4-B259-2CC3621EF602"
                                    Case "B71E5A69-211B-4BED-B0C3-24AF01F4C783"
                                    Case "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15" 'Assigned Forms
                                        ' AndAlso binds tighter than OrElse, so this reads as
                                        ' AllowUnlock OrElse (GROUP AndAlso locked by this user).
                                        ' AllowUnlock "true" alone is enough, whoever holds the
                                        ' lock.
                                        If linkCols("AllowUnlock").ToString().ToUpper() = "TRUE" OrElse linkCols("AssignedType").ToString().ToUpper = "GROUP" AndAlso linkCols("LockedByUser").ToString = userGuid Then
                                            dropdownMenu &= GenerateActionItem(String.Format("Home?unlock={0}&projectGroupId={1}", linkCols("TaskListStateId"), projectGroupGuid), Resources.Strings.Unlock)
                                        End If

                                        ' Flag fields are compared after ToUpper, so "True",
                                        ' "true" and "TRUE" all count.
                                        If linkCols("AllowReassign").ToString().ToUpper() = "TRUE" Then
                                            dropdownMenu &= GenerateActionItem(String.Format("Home/Reassign/{0}?projectGroupId={1}", linkCols("TaskListStateId"), projectGroupGuid), Resources.Strings.Reassign)
                                        End If

                                        ' The two delete entries are exclusive: AbortForm by
                                        ' TaskListStateId is offered first, and DeleteInProgress
                                        ' by AnswerFileId only when that is not allowed and
                                        ' AnswerFileId is not "0".
                                        If linkCols("AllowCancellation").ToString().ToUpper() = "TRUE" AndAlso linkCols("LockedByUser").ToString() = "00000000-0000-0000-0000-000000000000" Then
                                            dropdownMenu &= GenerateActionItem(String.Format("Home/AbortForm/{0}?projectGroupId={1}", linkCols("TaskListStateId"), projectGroupGuid), Resources.Strings.Delete, Resources.Strings.ConfirmDelete)
                                        ElseIf linkCols("AnswerFileId").ToString() <> "0" Then 'Allow delete of the InProgress form, after the work flow form is rejected
                                            dropdownMenu &= GenerateActionItem(String.Format("Home/DeleteInProgress?id={0}&projectGroupId={1}", linkCols("AnswerFileId"), projectGroupGuid), Resources.Strings.Delete, Resources.Strings.ConfirmDelete)
                                        End If

                                    Case "312228FA-6C99-421E-BC89-C86E0E72FCB3"
                                    Case "AA323C07-4458-4F80-97FE-D5DF583BC681" 'My Submissions
                                        ' Unlock is offered for group items whose LockedByUser
                                        ' differs from the zero-GUID text, and Reassign for
                                        ' user-assigned items.
                                        If linkCols("AssignedType").ToString.ToUpper = "GROUP" AndAlso linkCols("LockedByUser").ToString() <> "00000000-0000-0000-0000-000000000000" Then
                                            dropdownMenu &= GenerateActionItem(String.Format("Home?unlock={0}&projectGroupId={1}", linkCols("TaskListStateId"), projectGroupGuid), Resources.Strings.Unlock)
                                        ElseIf linkCols("AssignedType").ToString.ToUpper = "USER" Then
                                            dropdownMenu &= GenerateActionItem(String.Format("Home/Reassign/{0}?projectGroupId={1}", linkCols("TaskListStateId"), projectGroupGuid), Resources.Strings.Reassign)
                                        End If
                                        ' The delete entry is added for every row of this data
                                        ' source, regardless of the checks above.
                                        dropdownMenu &= GenerateActionItem(String.Format("Home/AbortForm/{0}?projectGroupId={1}", linkCols("TaskListStateId"), projectGroupGuid), Resources.Strings.Delete, Resources.Strings.ConfirmDelete)

                                    Case "8C248311-8F3E-46AF-99FE-F54DADB4D88E" 'Resubmit/Delete
                                        ' Resubmit links to the row's own ProjectGroupGuid, while
                                        ' Delete passes the current wizard's projectGroupGuid.
                                        dropdownMenu &= GenerateActionItem(String.Format("wizard/{0}/?Gen=true&AnswerFileID={1}", linkCols("ProjectGroupGuid"), linkCols("AnswerFileID")), Resources.Strings.Resubmit)
                                        dropdownMenu &= GenerateActionItem(String.Format("AnswerFile/Delete?deleteId={0}&projectGroupId={1}", linkCols("AnswerFileGuid"), projectGroupGuid), Resources.Strings.Delete, Resources.Strings.ConfirmDelete)

                                    Case "99C4B42D-E500-4C01-916D-A7428AAB2AB8" 'My Documents
                                        dropdownMenu &= GenerateActionItem(String.Format("Document/Delete?deleteId={0}&projectGroupId={1}", linkCols("DocumentId"), projectGroupGuid), Resources.Strings.Delete, Resources.Strings.ConfirmDelete)

                                    Case "25DDE218-5E04-4BDE-B7DB-62C892DD6489" 'Completed Workflow

                                        ' The reload entry appears only when LogGuid differs from
                                        ' the zero-GUID text, and resetrunid=true is always added
                                        ' to the link.
                                        If linkCols("LogGuid").ToString <> "00000000-0000-0000-0000-000000000000" Then
                                            dropdownMenu &= GenerateActionItem(String.Format("wizard/{0}/?logguid={1}&resetrunid=true", linkCols("ProjectGroupGuid"), linkCols("LogGuid")), Resources.Strings.ReloadLastAnswer)
                                        End If
                                    Case Else
                                End Select

                            End If
                            ' Only the columns marked with a LinkType get a link or lock marker.
                            ' The others fall through to plain sanitized text below.
                            If cols(j).Link <> LinkType.None Then

                                Select Case cols(j).Link

                                    Case LinkType.LaunchGroupTask
                                        ' Checked in order: locked by another user shows the lock
                                        ' image with no link. An item assigned to a different
                                        ' user, or to a group that is not in groupGuids, gets
                                        ' plain text. Otherwise the link uses TaskListStateId when
                                        ' it differs from the zero-GUID text, else AnswerFileId
                                        ' when it is not "0", else no link.
                                        If linkCols("LockedByUser").ToString <> "00000000-0000-0000-0000-000000000000" AndAlso linkCols("LockedByUser").ToString <> userGuid Then
                                            lockedItem = String.Format("<img src=""{0}images/Lock.png"" alt=""", ApplicationSettings.ProduceUrl) & Resources.Strings.Locked & """ /><span class=""locked"">"
                                        ElseIf linkCols("AssignedType").ToString.ToUpper = "USER" AndAlso linkCols("AssignedGuid").ToString <> "00000000-0000-0000-0000-000000000000" AndAlso linkCols("AssignedGuid").ToString <> userGuid Then
                                            'Do Nothing Javascript prevents this happening if the user is not the assigned user
                                        ElseIf linkCols("AssignedType").ToString.ToUpper = "GROUP" AndAlso linkCols("AssignedGuid").ToString <> "00000000-0000-0000-0000-000000000000" AndAlso
                                            Not groupGuids.Contains(linkCols("AssignedGuid").ToString) Then
                                            'Do nothing - the user is not in the group.
                                        Else

                                            If linkCols("TaskListStateId").ToString() <> "00000000-0000-0000-0000-000000000000" Then
                                                linkText = String.Format("wizard/{0}/?WorkflowId={1}", linkCols("ProjectGroupGuid"), linkCols("TaskListStateId"))
                                            ElseIf linkCols("AnswerFileId").ToString <> "0" Then
                                                linkText = String.Format("wizard/{0}/?AnswerFileId={1}", linkCols("ProjectGroupGuid"), linkCols("AnswerFileId"))
                                            End If
                                        End If

                                    Case LinkType.LaunchTask
                                        ' Same lock test as LaunchGroupTask, but with no
                                        ' assignment checks: any row not locked by another user
                                        ' links by TaskListStateId.
                                        If linkCols("LockedByUser").ToString <> "00000000-0000-0000-0000-000000000000" AndAlso linkCols("LockedByUser").ToString <> userGuid Then
                                            lockedItem = String.Format("<img src=""{0}images/Lock.png"" alt=""", ApplicationSettings.ProduceUrl) & Resources.Strings.Locked & """ /><span class=""locked"">"
                                        Else
                                            linkText = String.Format("wizard/{0}/?WorkflowId={1}", linkCols("ProjectGroupGuid"), linkCols("TaskListStateId"))
                                        End If


                                    Case LinkType.LaunchNewProject
                                        linkText = String.Format("wizard/{0}/", linkCols("ProjectGroupGuid"))

                                    ' A link is produced when the row is assigned to or locked by
                                    ' the current user, or is group-assigned with LockedByUser
                                    ' equal to the zero-GUID text. Other rows show plain text.
                                    Case LinkType.LaunchHistory
                                        'Forms started by user and awaiting submission
                                        If linkCols("AssignedGuid").ToString = userGuid OrElse linkCols("LockedByUser").ToString = userGuid OrElse (linkCols("AssignedType").ToString.ToUpper = "GROUP" AndAlso linkCols("LockedByUser").ToString = "00000000-0000-0000-0000-000000000000") Then
                                            linkText = String.Format("wizard/{0}/?WorkflowId={1}", linkCols("ProjectGroupGuid"), linkCols("TaskListStateId"))
                                        End If

                                    Case LinkType.LaunchSavedAnswer
                                        linkText = String.Format("wizard/{0}/?AnswerFileID={1}", linkCols("ProjectGroupGuid"), linkCols("AnswerFileID"))

                                    Case LinkType.LaunchHistoryProject
                                        'Completed work flow form
                                        linkText = String.Format("FormActivity/ShowHistory/{0}?projectGroupId={1}", linkCols("TaskListId"), projectGroupGuid)

                                    Case LinkType.DownloadDocument
                                        ' The Extension value is used twice. With DisplayName X,
                                        ' Extension E, DocumentId 7 and JobId 3 the link is
                                        ' /DocumentDownload.ashx/<encoded
                                        ' X>E?FileId=7&Extension=E&JobId=3.
                                        linkText = String.Format("/DocumentDownload.ashx/{0}{1}?FileId={2}&Extension={1}&JobId={3}", Encoder.UrlEncode(Functions.MakeValidFileName(linkCols("DisplayName").ToString())), linkCols("Extension"), linkCols("DocumentId"), linkCols("JobId"))

                                End Select

                                ' A lock marker and a link are never both set by the cases above,
                                ' so a locked cell holds the icon followed by plain text inside
                                ' the span.
                                If Not String.IsNullOrEmpty(lockedItem) Then
                                    currentItem &= lockedItem
                                End If
                                If String.IsNullOrEmpty(linkText) Then
                                    currentItem &= HtmlParsing.Sanitize(row(j).ToString)
                                Else
                                    ' The link goes through the same wiz.goToLink call that
                                    ' GenerateActionItem uses, with the application root as the
                                    ' first argument.
                                    Dim onClick As String = "wiz.goToLink('" & Url.Content("~/") & "', '" & linkText & "'); return false;"
                                    currentItem = currentItem & "<a href=""#"" onclick=""" & onClick & """>" & HtmlParsing.Sanitize(row(j).ToString) & "</a>"
                                End If

                                If Not String.IsNullOrEmpty(lockedItem) Then
                                    currentItem &= "</span>"
                                End If

                            Else
                                currentItem = HtmlParsing.Sanitize(row(j).ToString)
                            End If

                        Else
                            currentItem = HtmlParsing.Sanitize(row(j).ToString)
                        End If

                        ' The dropdown is appended after the cell content, so it appears in the
                        ' same cell whether or not the value is a link.
                        If Not String.IsNullOrEmpty(dropdownMenu) Then
                            currentItem &= "<div class=""dropdown pull-right"">" &
                                "    <button role=""button"" class=""btn btn-default btn-xs"" data-toggle=""dropdown"" aria-haspopup=""true"" aria-expanded=""false"">" &
                                "        <span class=""caret""></span>" &
                                "        <span class=""sr-only"">" & Resources.Strings.ToggleActionDropdown & "</span>" &
                                "    </button>" &
                                "    <ul class=""dropdown-menu"" role=""menu"">" & dropdownMenu & "    </ul></div>"
                        End If

                        currentRow.Add(currentItem)
                    End If
                Next
            Next

        Else
            ' An early return, so the columns and data built so far are discarded.
            Return GridErrorResponse(model.ErrorMessage)
        End If

        Return results

    End Function

    ''' <summary>
    ''' Produces {"error": message}, with no columns or data keys.
    ''' </summary>
    Private Function GridErrorResponse(message As String) As JObject
        Dim errorResponse As New JObject
        errorResponse("error") = message
        Return errorResponse
    End Function

End Class
