' Lists the stored versions of one content item, named by the id query value, in a grid bound
' through an object data source, and lets a user restore, export or open approval for a version.
' Page_Load checks access, then on first load BindVersions fetches the item, refuses items from
' another business unit, sets the data source parameters and binds the grid. Each bound row passes
' through grdVersions_RowDataBound, and GetApprovedText and GetComment are public helpers that
' turn a version's approval state and comment into cell text. Row commands look the item up again
' themselves, since m_Content is only filled when BindVersions runs.
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Extension.Datasource
Imports Cybevex.Model
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybevex.Library
Imports Talrarix.MvcControllers

Partial Public Class ContentVersions
    Inherits BasePage

    ''' <summary>
    ''' Set on each request in Page_Load from the approver permission and read by row binding and
    ''' GetApprovedText, so it must be set before the grid binds.
    ''' </summary>
    Private m_CanApprove As Boolean
    ''' <summary>
    ''' Only filled by BindVersions, so it stays Nothing on postbacks unless BindVersions runs
    ''' again, as it does after a restore.
    ''' </summary>
    Private m_Content As ContentItem

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.ContentLibrary)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ContentVersions, "")

        msg.Visible = False
        btnCompare.Enabled = False

        ' Registered on every load, postbacks included, so the client-side count restarts at zero
        ' whenever the page is rendered.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ResetCount", "count=0;", True)

        If UserSettings.HasAccess(Permissions.Approver) Then
            m_CanApprove = True
        End If

        If Not Page.IsPostBack Then
            BindVersions()

            ' Version selection and comparison are offered only for document fragments; with no id
            ' in the query, m_Content stays Nothing and both stay visible.
            If m_Content IsNot Nothing AndAlso m_Content.ContentTypeId <> Model.ContentType.DocumentFragment Then
                btnCompare.Visible = False
                grdVersions.Columns(0).Visible = False
            End If
        End If
    End Sub

    Private Sub BindVersions()
        ' Without an id there is nothing to bind, so the grid gets no data and m_Content stays
        ' Nothing.
        If Request.QueryString("id") = "" Then Exit Sub

        'Validate is a content item
        m_Content = ContentItemController.GetContentItem(New Guid(Request.QueryString("ID")), True)
        If m_Content.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        ' The data source reads these defaults when DataBind runs, so they must be set before it.
        odsVersions.SelectParameters("ProviderName").DefaultValue = m_Content.ProviderName
        odsVersions.SelectParameters("ContentItemGuid").DefaultValue = Request.QueryString("id")

        grdVersions.DataBind()
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ContentItemEdit.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("id")))
    End Sub

    Protected Sub grdVersions_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grdVersions.RowDataBound
        If e.Row.DataItem Is Nothing Then Exit Sub

        Dim version As ContentVersion = DirectCast(e.Row.DataItem, ContentVersion)
        ' The first grid row and versions whose approval has expired lose their restore link,
        ' which sits in the last cell.
        If e.Row.RowIndex = 0 Or version.Approved = ApprovedState.NoExpired Then
            e.Row.Cells(e.Row.Cells.Count - 1).Controls.Clear() 'Clear Restore Link
        End If

        Dim lnkDate As LinkButton = DirectCast(e.Row.FindControl("lnkExport"), LinkButton)
        lnkDate.Text = HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(version.ModifiedDateUtc, "", False))

        Dim lnkApprove As LinkButton = DirectCast(e.Row.FindControl("lnkApprove"), LinkButton)
        ' The approve link shows only to approvers and only for unapproved or expired versions.
        If (version.Approved = ApprovedState.No Or version.Approved = ApprovedState.NoExpired) And m_CanApprove Then
            lnkApprove.Visible = True
        End If
    End Sub

    Protected Sub grdVersions_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdVersions.RowCommand
        Dim content As ContentItem = ContentItemController.GetContentItem(New Guid(Request.QueryString("ID")), False)

        If e.CommandName = "Restore" Then
            ' Content from another business unit is refused before any version is restored.
            If content.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                CType(Master, ManageMaster).AccessDenied()
                Exit Sub
            End If
            ' The command argument is the version number; it is parsed as an integer for the
            ' restore and also formatted into the version comment.
            LibraryService.RestoreVersion(content.ProviderName, New Guid(Request.QueryString("id")), CInt(e.CommandArgument), UserSettings.UserGuid, String.Format(Resources.Strings.RestoreVersionComment, e.CommandArgument))
            ' Rebinding makes the grid show the version list as it stands after the restore.
            BindVersions()
            DisplayMessage(Resources.Strings.MsgRestored, False)
            AuditLogger.LogEvent("Restore Content Item", "Content Item Guid: " & Request.QueryString("id") & " | Content Item Version: #" & e.CommandArgument)
        ElseIf e.CommandName = "Export" Then
            ' The file name is the item name made valid for a file plus its extension, with .txt
            ' used for unformatted text; the version travels as a query value.
            Response.Redirect("ContentExport.ashx/" & HttpUtility.UrlPathEncode(Functions.MakeValidFileName(content.Name)) & HttpUtility.UrlEncode(If(content.ContentTypeId = Model.ContentType.UnformattedText, ".txt", content.Extension)) & "?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&version=" & HttpUtility.UrlEncode(e.CommandArgument))
        ElseIf e.CommandName = "Approve" Then
            Response.Redirect("ContentApproval.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&version=" & HttpUtility.UrlEncode(e.CommandArgument))
        End If
    End Sub

    Public Function GetApprovedText(version As ContentVersion) As String
        If version.Approved = ApprovedState.Yes Then
            ' DateTime.MaxValue marks a version with no expiry date, so an expiry is shown, as a
            ' short date, only when a real one is set.
            If version.ExpiryDate <> DateTime.MaxValue Then
                Return String.Format(Resources.Strings.YesExpiresOn, UserSettings.FormatLocalDate(version.ExpiryDate, "d", False))
            Else
                Return Resources.Strings.Yes
            End If
        ElseIf version.Approved = ApprovedState.NoExpired Then
            If version.ExpiryDate = DateTime.MaxValue Then
                Return Resources.Strings.NoExpired
            Else
                Return String.Format(Resources.Strings.NoExpiredOn, UserSettings.FormatLocalDate(version.ExpiryDate, "d", False))
            End If
        Else
            ' Any other state counts as unapproved: users who cannot approve are told it needs
            ' approval, while approvers get a short text ending in a separator.
            If Not m_CanApprove Then
                Return Resources.Strings.NoNeedsApproval
            Else
                Return Resources.Strings.No & " - "
            End If
        End If
    End Function

    Protected Sub btnCompare_Click(sender As Object, e As EventArgs) Handles btnCompare.Click
        ' The chkVersion form value holds the checked boxes as a comma-separated string; with two
        ' checked, the second value becomes version1 and the first becomes version2.
        Dim v1 As String() = Request.Form("chkVersion").Split(","c)
        Response.Redirect("contentVersion/compare?id=" & HttpUtility.UrlEncode(Request.QueryString("id")) & "&version1=" & HttpUtility.UrlEncode(v1(1)) & "&version2=" & HttpUtility.UrlEncode(v1(0)))
    End Sub

    ''' <summary>
    ''' The message is set as inner text, so it is encoded; the warning flag only picks the CSS
    ''' class.
    ''' </summary>
    Private Sub DisplayMessage(message As String, warning As Boolean)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Public Function GetComment(userComment As Object, importLastModifiedDate As Object) As String
        Dim result = ""

        ' The user comment is HTML-encoded because the result is returned as markup that can
        ' contain a line break.
        If Not String.IsNullOrEmpty(userComment.ToString()) Then
            result += HttpUtility.HtmlEncode(userComment.ToString())
        End If

        ' The import date is added only when present and not a database null; the break goes in
        ' only when a comment comes before it, so a date alone starts the text.
        If importLastModifiedDate IsNot Nothing AndAlso importLastModifiedDate IsNot DBNull.Value Then
            If Not String.IsNullOrEmpty(result) Then
                result += "<br />"
            End If

            result += Resources.Strings.ImportedModifiedDate & " " & UserSettings.FormatLocalDate(CDate(importLastModifiedDate), "", False)
        End If

        Return result
    End Function

End Class
