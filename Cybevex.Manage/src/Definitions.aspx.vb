' Lists the job definitions of the current business unit for publish users, filtered by creation
' and next-run date ranges. Each load copies the business unit and the four date pickers,
' converted to universal time, into the object data source's select parameters, so a search
' postback reruns the query with the current filters. GetUserName turns an owner guid into display
' text.
Imports Cybevex.Controller
Imports Cybevex.Manage.Resources
Imports Cybevex.Model
Imports Talrarix.MvcControllers

Public Class Definitions
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Publish)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.Definitions, "")

        ' Pressing Enter in the form triggers the search button.
        Me.Form.DefaultButton = btnSearch.UniqueID

        grdDefinitions.Columns(0).HeaderText = Strings.Name
        grdDefinitions.Columns(1).HeaderText = Strings.User
        grdDefinitions.Columns(2).HeaderText = Strings.DateCreated
        grdDefinitions.Columns(3).HeaderText = Strings.NextRunDate

        odsDefs.SelectParameters("BusinessUnitGuid").DefaultValue = UserSettings.BusinessUnit.ToString()
        ' Local picker values are converted to universal time to match the UTC dates the
        ' definitions carry.
        odsDefs.SelectParameters("DateCreatedFrom").DefaultValue = UserSettings.ToUniversalTime(Me.dteFrom.Value).ToString()
        odsDefs.SelectParameters("DateCreatedTo").DefaultValue = UserSettings.ToUniversalTime(Me.dteTo.Value).ToString()
        odsDefs.SelectParameters("NextRunFrom").DefaultValue = UserSettings.ToUniversalTime(Me.dteNextFrom.Value).ToString()
        odsDefs.SelectParameters("NextRunTo").DefaultValue = UserSettings.ToUniversalTime(Me.dteNextTo.Value).ToString()

    End Sub

    Public Function GetUserName(ByVal userGuid As Guid) As String
        Dim u As User = UserController.GetUser(userGuid)
        If u Is Nothing Then
            Return Strings.UnknownUser
        Else
            Return Microsoft.Security.Application.Encoder.HtmlEncode(u.Username)
        End If
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("ManagementConsole.aspx")
    End Sub
End Class
