Imports Cybevex.Model

''' <summary>
''' A ViewModel that is to be used for the <see cref="FormActivityController"/>  --> <see cref="form-activity.vbhtml"/> View
''' </summary>
Public Class FormActivityViewModel
    Public Property AllTaskListResults As List(Of FormActivityTaskListResult)
End Class

''' <summary>
''' A ViewModel that is asoociated to the <see cref="FormActivityController"/>  --> <see cref="form-activity.vbhtml"/> View
''' it relates to the result of the API call
''' </summary>
Public Class FormActivityTaskListResult
    ''' <summary>
    ''' Task list state guid
    ''' </summary>
    Public Property TaskListStateId As Guid

    ''' <summary>
    ''' Task list guid
    ''' </summary>
    Public Property TaskListId As Guid

    Public Property ProjectGroupGuid As Guid

    ''' <summary>
    ''' Project name (Template name)
    ''' </summary>
    Public Property ProjectName As String

    ''' <summary>
    ''' State name
    ''' </summary>
    Public Property StateName As String

    ''' <summary>
    ''' AssignedByUserName
    ''' </summary>
    Public Property AssignedByUserName As String

    ''' <summary>
    ''' Assigned By Name as User object stored against the task list state
    ''' </summary>
    Public Property AssignedByName As String

    ''' <summary>
    ''' Created By username of the task list
    ''' </summary>
    Public Property CreatedByUserName As String

    ''' <summary>
    ''' Created By name of the task list
    ''' </summary>
    Public Property CreatedByName As String

    ''' <summary>
    ''' Assigned to user/group's name
    ''' </summary>
    Public Property AssignedToName As String

    ''' <summary>
    ''' This is the assigned users guid/or the group guid depending on the assigned type (what state it was assigned to)
    ''' </summary>
    Public Property AssignedToGuid As Guid

    ''' <summary>
    ''' Assigned to user's name
    ''' </summary>
    Public Property AssignedToUserName As String


    ''' <summary>
    ''' Assigned to group's name
    ''' </summary>
    Public Property AssignedToGroupName As String

    ''' <summary>
    ''' Locked by user's guid
    ''' </summary>
    Public Property LockedByUserGuid As Guid

    ''' <summary>
    ''' Locked by user's username
    ''' </summary>
    Public Property LockedByUserName As String

    ''' <summary>
    ''' Locked by user's name
    ''' </summary>
    Public Property LockedByName As String

    ''' <summary>
    ''' Role, group or user assigned type
    ''' </summary>
    Public Property AssignedType As TaskListStateAssignedType

    '' AllowReassign - Either a group for the task (assigned as a filter when authenticated) or manage task list permission for the user.
    Public Property AllowReassign As Boolean

    ''' <summary>
    ''' Form activity / log id (answerfile stored related to it)
    ''' </summary>
    Public Property AnswerFileId As Integer

    Public Property LastUpdatedUTC As DateTime

    ''' <summary>
    ''' The task list could be assigned to an individual user or could be a group
    ''' </summary>
    Public ReadOnly Property AssignedToDisplayName As String
        Get
            If AssignedType = TaskListStateAssignedType.User Then
                Return Common.Functions.FormatDisplayName(AssignedToName, AssignedToUserName, False)
            Else
                Return Common.Functions.FormatGroupUserName(AssignedToGroupName, LockedByName, LockedByUserName, False)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The Created by user name based on the task list , no process has alter within the controller.
    ''' </summary>
    Public ReadOnly Property CreatedByDisplayName As String
        Get
            Return Common.Functions.FormatDisplayName(CreatedByName, CreatedByUserName, False)
        End Get
    End Property

    ''' <summary>
    ''' The Assigned By based on the task list state, no process has done within the controller
    ''' </summary>
    Public ReadOnly Property AssignedByDisplayName As String
        Get
            Return Common.Functions.FormatDisplayName(AssignedByName, AssignedByUserName, False)
        End Get
    End Property
End Class
