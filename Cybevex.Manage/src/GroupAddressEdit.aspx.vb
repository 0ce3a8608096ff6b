' ASP.NET page for editing a group's contact details, street and postal addresses, and any custom
' fields defined for group addresses in the user's business unit. Every request checks the Groups
' permission and rebuilds the custom field controls. On first load it fills the form from the
' group's address record. Saving reloads the group and address, copies the form values in, lets
' each custom field control write its value, stores both records, logs the edit and redirects back
' with Saved=1.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Manage.Resources

Partial Public Class GroupAddressEdit
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Groups)
        CType(Master, ManageMaster).SetPageContext(PageContexts.GroupAddressEdit, "")
        msg.Visible = False

        ' This runs on postbacks as well as the first load, because dynamically loaded controls
        ' are not kept between requests. Without it, SaveCustomFields would find an empty
        ' placeholder.
        BindCustomFields()

        If Not Page.IsPostBack Then
            ' Saved=1 is added by the redirect at the end of btnSave_Click.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Strings.MsgSaved, False)
            End If

            BindGroupAddress()
        End If
    End Sub

    Private Sub BindCustomFields()
        Dim customFields As CustomFieldCollection = _
              CustomFieldController.GetCustomFields(CustomFieldLocation.GroupAddress, _
                                                    UserSettings.BusinessUnit)

        If customFields.Count > 0 Then
            trAdditional.Visible = True
            For Each field As CustomField In customFields
                Dim fieldControl As ctlCustomField
                fieldControl = CType(LoadControl("controls/ctlCustomField.ascx"), ctlCustomField)
                fieldControl.LoadQuestion(field)
                ' This clears the inline style of each control's trCustom row. That row must exist
                ' and be an HtmlTableRow, or this line throws.
                CType(fieldControl.FindControl("trCustom"), HtmlTableRow).Style.Clear()
                plhCustomFields.Controls.Add(fieldControl)
            Next
        End If
    End Sub

    Private Sub BindGroupAddress()
        ' GroupGuid must be in the query string as a valid GUID; New Guid throws otherwise.
        Dim group = GroupController.GetGroup(New Guid(Request.QueryString("GroupGuid")))
        Dim groupAddress = AddressController.GetUserGroupAddress(group.GroupId)

        ' The group must belong to the current user's business unit.
        If group.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        With groupAddress
            ' An empty organisation shows the group's name instead. For example, a blank
            ' Organisation for group "Sales" fills the box with "Sales".
            txtOrganisation.Text = If(String.IsNullOrEmpty(.Organisation), group.Name, .Organisation)
            txtPhoneNumber.Text = .PhoneNumber
            txtFaxNumber.Text = .FaxNumber
            txtEmail.Text = .EmailAddress

            txtSAddress1.Text = .StreetAddress.Address1
            txtSAddress2.Text = .StreetAddress.Address2
            txtSSuburb.Text = .StreetAddress.Suburb
            txtSState.Text = .StreetAddress.State
            txtSPostal.Text = .StreetAddress.Postcode
            txtSCountry.Text = .StreetAddress.Country

            txtPAddress1.Text = .PostalAddress.Address1
            txtPAddress2.Text = .PostalAddress.Address2
            txtPSuburb.Text = .PostalAddress.Suburb
            txtPState.Text = .PostalAddress.State
            txtPPostal.Text = .PostalAddress.Postcode
            txtPCountry.Text = .PostalAddress.Country

            chkEmailIndividualGroupMembers.Checked = .EmailIndividualMembers
        End With

        ' This fills the custom field controls already created by BindCustomFields during
        ' Page_Load.
        FillCustomFields(groupAddress)
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If Page.IsValid Then
            ' An empty email is allowed; only a non-empty, invalid value stops the save.
            If Not String.IsNullOrEmpty(txtEmail.Text) AndAlso Not Functions.IsValidEmailAddress(txtEmail.Text) Then
                DisplayMessage(Strings.ValidEmailAddress, True)
                Return
            End If

            ' The group is read again from the query string, so the business-unit check runs on
            ' every save, not just on first load.
            Dim group = GroupController.GetGroup(New Guid(Request.QueryString("GroupGuid")))

            If group.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                CType(Master, ManageMaster).AccessDenied()
                Return
            End If

            Dim groupAddress = AddressController.GetUserGroupAddress(group.GroupId)

            With groupAddress
                ' Only the organisation is trimmed; every other field is stored as typed.
                .Organisation = txtOrganisation.Text.Trim()
                .PhoneNumber = txtPhoneNumber.Text
                .FaxNumber = txtFaxNumber.Text
                .EmailAddress = txtEmail.Text
                .EmailIndividualMembers = chkEmailIndividualGroupMembers.Checked

                With .StreetAddress
                    .Address1 = txtSAddress1.Text
                    .Address2 = txtSAddress2.Text
                    .Suburb = txtSSuburb.Text
                    .State = txtSState.Text
                    .Postcode = txtSPostal.Text
                    .Country = txtSCountry.Text
                End With

                With .PostalAddress
                    .Address1 = txtPAddress1.Text
                    .Address2 = txtPAddress2.Text
                    .Suburb = txtPSuburb.Text
                    .State = txtPState.Text
                    .Postcode = txtPPostal.Text
                    .Country = txtPCountry.Text
                End With

            End With

            ' Custom values go onto the same object before Update, so a single write stores them.
            SaveCustomFields(groupAddress)

            ' With individual member emailing ticked, the group email is blanked after being
            ' copied from the textbox. A typed address is therefore saved as an empty string.
            If chkEmailIndividualGroupMembers.Checked Then
                groupAddress.EmailAddress = String.Empty
            End If

            AddressController.Update(groupAddress)
            ' The group is pointed at the address's id only after the address is written.
            group.AddressId = groupAddress.AddressId
            GroupController.Update(group)
            AuditLogger.LogEvent("Edit Group Address", "Group Guid: " & Request.QueryString("GroupGuid") &
                                 " | Group Name: " & group.Name &
                                 " | Group Organisation Name: " & groupAddress.Organisation)

            ' Redirecting instead of rendering means a refresh does not post the form again.
            Response.Redirect("GroupAddressEdit.aspx?Saved=1&GroupGuid=" & HttpUtility.UrlEncode(Request.QueryString("GroupGuid")))
        End If
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("GroupEdit.aspx?GroupGuid=" & HttpUtility.UrlEncode(Request.QueryString("GroupGuid")))
    End Sub

    Private Sub FillCustomFields(selectedAddress As Model.AddressBookItem)
        ' The cast assumes the placeholder holds only ctlCustomField controls, as BindCustomFields
        ' adds.
        For Each ctl As ctlCustomField In plhCustomFields.Controls
            ctl.FillFields(selectedAddress)
        Next
    End Sub

    Private Sub SaveCustomFields(selectedAddress As AddressBookItem)
        For Each ctl As ctlCustomField In plhCustomFields.Controls
            ctl.SaveFields(selectedAddress)
        Next
    End Sub

    ''' <summary>
    ''' The warning flag picks the CSS class: "warningmsg" for problems and "msg" for confirmations.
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

End Class
