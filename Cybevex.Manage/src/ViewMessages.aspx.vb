Imports Cybevex.Controller
Imports Cybevex.Model
Imports System.Web

Partial Public Class ViewMessages
    Inherits BasePage

    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' New Guid throws when JobGuid is missing or malformed. The messages are attached in Init
        ' so the grid has its data before later page stages.
        Dim job As QueuedJob = JobController.GetQueuedJob(New Guid(Request.QueryString("JobGuid")))

        datMessages.Data = job.Messages
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).SetPageContext(PageContexts.ViewMessages, "")

        ' Column headers are set from resources on every load.
        grdMessages.Columns(0).HeaderText = Resources.Strings.Description
        grdMessages.Columns(1).HeaderText = Resources.Strings.Level
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        ' In VB a missing query value compares equal to an empty string, so both cases fall back
        ' to the management console.
        If Request.QueryString("JobDefinitionId") <> "" Then
            Response.Redirect("DefinitionDetails.aspx?jobDefinitionId=" & HttpUtility.UrlEncode(Request.QueryString("JobDefinitionId")))
        Else
            Response.Redirect("ManagementConsole.aspx")
        End If
    End Sub

    Public Function GetLevelString(level As String) As String
        ' Matching is case-insensitive because the level is lower-cased first. An unknown level is
        ' returned unchanged.
        Select Case level.ToLowerInvariant()
            Case "warning"
                Return Resources.Strings.Warning
            Case "attemptwarning"
                Return Resources.Strings.AttemptWarning
            Case "error"
                Return Resources.Strings.ErrorString
            Case "attempterror"
                Return Resources.Strings.AttemptError
            Case "info"
                Return Resources.Strings.Information
            Case "attemptinfo"
                Return Resources.Strings.AttemptInfo
            Case Else
                Return level
        End Select
    End Function

    Public Function GetDescription(description As String) As String
        ' Encoding happens before the line breaks are inserted, so the added br tags survive while
        ' the message text stays encoded. For example, "x at A at B" becomes "x<br>at A<br>at B".
        Return Microsoft.Security.Application.Encoder.HtmlEncode(description).Replace(" at ", "<br>at ")
    End Function
End Class
