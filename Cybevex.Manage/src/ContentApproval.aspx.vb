Imports System.Web
Imports System.Web.UI.WebControls
Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller

Partial Public Class ContentApproval
    Inherits BasePage

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' ContentLibrary permission is required before anything else runs.
        CType(Master, ManageMaster).ConfirmAccess(Permissions.ContentLibrary)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ContentApproval, "")
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Returns to the version list of the same content item.
        Response.Redirect("ContentVersions.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("id")))
    End Sub

    Protected Sub btnApprove_Click(sender As Object, e As EventArgs) Handles btnApprove.Click
        ' IsValid includes the CheckUntilDate server validation.
        If Me.Page.IsValid Then
            Dim itm As ContentItem
            ' Request.QueryString ignores key case, so "ID" and "id" read the same value.
            itm = ContentItemController.GetContentItem(New Guid(Request.QueryString("ID")), True)
            If itm.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                CType(Master, ManageMaster).AccessDenied()
            End If

            ' The chosen version is approved. If no end date is set, the approval ends at
            ' DateTime.MaxValue. Otherwise the picked date is converted from the user's time to
            ' universal time.
            Library.LibraryService.ApproveVersion(itm.ProviderName, ApplicationSettings.Conn, New Guid(Request.QueryString("id")), CInt(Request.QueryString("Version")), UserSettings.UserGuid, If(optIndefinite.Checked, DateTime.MaxValue, UserSettings.ToUniversalTime(dteUntil.Value)))
            ' Projects that use this content item are updated with a comment naming the item.
            ProjectController.UpdateProjectVersionsByContentItem(itm.ContentItemGuid, UserSettings.BusinessUnit, UserSettings.UserGuid, String.Format(Resources.Strings.ContentUpdateComment, itm.Name))
            AuditLogger.LogEvent("Approve Content Item", "Content Item Guid: " & Request.QueryString("id") & " | Content Item Version: #" & Request.QueryString("Version"))
            Response.Redirect("ContentVersions.aspx?id=" & Request.QueryString("id"))
        End If
    End Sub

    ''' <summary>
    ''' This validation applies only when an end date is chosen. The date must parse and be strictly
    ''' after today, so a date equal to today fails. The error message is set before failing, so the
    ''' validator shows the specific reason.
    ''' </summary>
    Protected Sub CheckUntilDate(source As Object, args As ServerValidateEventArgs)
        If optUntil.Checked Then
            If dteUntil.IsValidDate() = False Then
                valUntilDate.ErrorMessage = Resources.Strings.InvalidExpiryDate
                args.IsValid = False
            Else
                If dteUntil.Value <= UserSettings.GetToday() Then
                    valUntilDate.ErrorMessage = Resources.Strings.ExpiryDateMustBeFuture
                    args.IsValid = False
                Else
                    args.IsValid = True
                End If
            End If
        Else
            args.IsValid = True
        End If
    End Sub
End Class
