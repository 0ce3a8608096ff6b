' Edits one custom field of the current business unit. There are two kinds: a response-metadata
' field keyed by a Guid, and an ordinary custom field keyed by an integer Id, with the location
' list choosing between them. On first load, the form of the ID query value picks which kind is
' loaded. Save and delete branch on the selected location, check the field's business unit, write
' an audit entry and redirect. SetProperties runs after every load and on location changes to lock
' the location for existing fields and hide the type row for metadata fields.
Imports System.Web
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Manage.Resources
Imports Cybevex.Model

Public Class CustomFieldEdit
    Inherits BasePage

    ''' <summary>
    ''' Items are added during Init, before postback data is loaded, so a posted selection can be
    ''' matched to an existing item.
    ''' </summary>
    Private Sub CustomFieldEdit_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' The Contact option ("1") is added only when the business unit's license includes the
        ' ResponseMetadata module; options "2" to "4" are always added.
        If LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.ResponseMetadata) Then
            lstLocation.Items.Add(New System.Web.UI.WebControls.ListItem(Strings.Contact, "1"))
        End If
        lstLocation.Items.Add(New System.Web.UI.WebControls.ListItem(Strings.GroupAddress, "2"))
        lstLocation.Items.Add(New System.Web.UI.WebControls.ListItem(Strings.User, "3"))
        lstLocation.Items.Add(New System.Web.UI.WebControls.ListItem(Strings.ResponseMetadata, "4"))
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Design)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.CustomFieldEdit, "")

        msg.Visible = False

        valTitle.ErrorMessage = String.Format(Strings.RequiredField, Strings.Title)

        Form.DefaultButton = btnSave.UniqueID

        ' fieldId is refilled from the query string on every request, and an empty value means
        ' create mode for save, delete and SetProperties.
        fieldId.Value = Request.QueryString("ID")

        If Not Page.IsPostBack Then
            txtTitle.Focus()
            ' Saved=1 is set by the redirect at the end of btnSave_Click, so the success message
            ' shows on the reloaded page.
            If Request.QueryString("Saved") = "1" Then DisplayMessage(Strings.MsgSaved, False)
            If Not String.IsNullOrEmpty(fieldId.Value) Then BindCustomField()
        End If

        ' This runs on postbacks as well, so delete visibility and the type row always match the
        ' current ID and location.
        SetProperties()
    End Sub

    Private Sub BindCustomField()
        Dim fieldGuid As Guid
        ' A Guid-form ID identifies a metadata field. Any other non-empty ID is converted to an
        ' integer, and CType throws if it is not numeric.
        If Guid.TryParse(fieldId.Value, fieldGuid) Then

            Dim resp = Cybevex.Controller.ResponseMetadataController.GetResponseMetadataField(fieldGuid)
            If resp.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                DirectCast(Master, ManageMaster).AccessDenied()
            End If
            txtTitle.Text = resp.Name
            lstLocation.SelectedValue = CType(CustomFieldLocation.ResponseMetadata, String)
        Else
            Dim field = CustomFieldController.GetCustomField(CType(fieldId.Value, Integer), UserSettings.BusinessUnit)
            If field.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                DirectCast(Master, ManageMaster).AccessDenied()
            End If
            txtTitle.Text = field.Title
            lstLocation.SelectedValue = CType(field.Location, String)
            lstType.SelectedValue = CType(field.ValidationType, String)
            ' Only ordinary fields have a validation type, and the type is locked once the field
            ' exists.
            lstType.Enabled = False
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If Page.IsValid Then
            If lstLocation.SelectedValue = CustomFieldLocation.ResponseMetadata Then
                Dim field As ResponseMetadataField
                If fieldId.Value = "" Then
                    field = New ResponseMetadataField
                    ' A new metadata field gets its Guid before the uniqueness check, so the check
                    ' has a key to exclude.
                    field.ResponseMetadataFieldGuid = Guid.NewGuid()
                    field.BusinessUnitGuid = UserSettings.BusinessUnit
                Else
                    field = Cybevex.Controller.ResponseMetadataController.GetResponseMetadataField(New Guid(fieldId.Value))
                    If field.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                        DirectCast(Master, ManageMaster).AccessDenied()
                        Exit Sub
                    End If
                End If

                ' Titles must be unique within the business unit, excluding this field's own Guid,
                ' so saving an unchanged title passes.
                If Not Cybevex.Controller.ResponseMetadataController.ConfirmUniqueTitle(txtTitle.Text.Trim(), field.ResponseMetadataFieldGuid, UserSettings.BusinessUnit) Then
                    DisplayMessage(String.Format(Strings.MsgNameInUse, txtTitle.Text.Trim), True)
                    Exit Sub
                End If

                Dim oldFieldName = field.Name
                field.Name = txtTitle.Text.Trim()
                Cybevex.Controller.ResponseMetadataController.UpdateField(field)
                ' The audit suffix is added only when an earlier title existed and differs. For
                ' example, renaming "Region" to "Area" appends " | Old Custom Field Title:
                ' Region", while a new field or an unchanged title appends nothing.
                oldFieldName = IIf(String.IsNullOrEmpty(oldFieldName) OrElse String.Equals(oldFieldName, field.Name), "", " | Old Custom Field Title: " & oldFieldName)

                ' Reloads the unit's metadata fields and takes the first whose name matches
                ' case-insensitively, so the audit entry and redirect use the stored record.
                Dim allFields = Cybevex.Controller.ResponseMetadataController.GetResponseMetadataFields(UserSettings.BusinessUnit)
                For Each iter In allFields
                    If String.Equals(iter.Name, field.Name, StringComparison.OrdinalIgnoreCase) Then
                        field = iter
                        Exit For
                    End If
                Next

                AuditLogger.LogEvent(IIf(fieldId.Value = "", "Create Custom Field", "Edit Custom Field"),
                        "Custom Field ID: " & field.ResponseMetadataFieldGuid.ToString & " | Custom Field Title: " & field.Name & oldFieldName)

                ' Redirecting with the Guid ID makes the next load take the Guid branch and show
                ' the saved message.
                Response.Redirect(String.Format("CustomFieldEdit.aspx?ID={0}&Saved=1", field.ResponseMetadataFieldGuid))
            Else
                Dim field As CustomField
                If fieldId.Value = "" Then
                    field = New CustomField
                    field.BusinessUnitGuid = UserSettings.BusinessUnit
                Else
                    field = CustomFieldController.GetCustomField(CType(fieldId.Value, Integer), UserSettings.BusinessUnit)
                    If field.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                        DirectCast(Master, ManageMaster).AccessDenied()
                        Exit Sub
                    End If
                End If

                ' Uniqueness for ordinary fields is scoped to both the location and the business
                ' unit. A new field passes the Id it was created with, which has not been assigned
                ' by storage yet.
                If Not CustomFieldController.ConfirmUniqueTitle(txtTitle.Text.Trim(), field.Id, CType(lstLocation.SelectedValue, CustomFieldLocation), UserSettings.BusinessUnit) Then
                    DisplayMessage(String.Format(Strings.MsgNameInUse, txtTitle.Text.Trim), True)
                    Exit Sub
                End If

                Dim oldFieldName = field.Title
                field.Title = txtTitle.Text.Trim()
                ' For existing fields both lists are disabled, so these values come from the
                ' selections restored from view state after the first-load bind.
                field.ValidationType = CType(lstType.SelectedValue, ValidationType)
                field.Location = CType(lstLocation.SelectedValue, CustomFieldLocation)
                CustomFieldController.Update(field)
                oldFieldName = IIf(String.IsNullOrEmpty(oldFieldName) OrElse String.Equals(oldFieldName, field.Title), "", " | Old Custom Field Title: " & oldFieldName)

                ' Finds the stored field by exact title and location to get the Id that the audit
                ' entry and redirect need. This relies on the uniqueness check above.
                Dim allFields = CustomFieldController.GetCustomFields(0, UserSettings.BusinessUnit)
                For Each iter In allFields
                    If iter.Title = field.Title AndAlso iter.Location = field.Location Then
                        field = iter
                        Exit For
                    End If
                Next

                AuditLogger.LogEvent(IIf(fieldId.Value = "", "Create Custom Field", "Edit Custom Field"),
                         "Custom Field ID: " & field.Id & " | Custom Field Title: " & field.Title & oldFieldName)

                ' The stored integer Id goes into the query string, so the reload takes the
                ' integer branch of BindCustomField.
                Response.Redirect("CustomFieldEdit.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(field.Id.ToString))
            End If
        End If
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("CustomFields.aspx")
    End Sub

    ''' <summary>
    ''' warning selects the "warningmsg" CSS class, otherwise "msg". InnerText renders the message
    ''' as plain text, not markup.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True

        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' Metadata deletes pass the business unit to the controller instead of checking ownership
        ' here. The location is locked for existing fields, so this branch follows the kind bound
        ' on load.
        If lstLocation.SelectedValue = CustomFieldLocation.ResponseMetadata Then
            Cybevex.Controller.ResponseMetadataController.DeleteField(New Guid(fieldId.Value), UserSettings.BusinessUnit)
        Else
            Dim field = CustomFieldController.GetCustomField(CType(fieldId.Value, Integer), UserSettings.BusinessUnit)
            If field.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                DirectCast(Master, ManageMaster).AccessDenied()
                Exit Sub
            End If
            CustomFieldController.Delete(CType(fieldId.Value, Integer))
        End If

        ' The audit entry uses the ID and title currently on the form, not a reloaded record.
        AuditLogger.LogEvent("Delete Custom Field", "Custom Field ID: " & fieldId.Value & " | Custom Field Title: " & txtTitle.Text.Trim)

        Response.Redirect("CustomFields.aspx")
    End Sub

    Protected Sub lstLocation_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Reapplies the type-row visibility for the newly chosen location.
        SetProperties()
    End Sub

    Private Sub SetProperties()
        ' With no ID the page is in create mode, so the location can be chosen and delete is
        ' hidden. Existing fields lock the location because save and delete choose their storage
        ' by it.
        If String.IsNullOrEmpty(fieldId.Value) Then
            lstLocation.Enabled = True
            btnDelete.Visible = False
        Else
            lstLocation.Enabled = False
        End If

        If lstLocation.SelectedValue = CustomFieldLocation.ResponseMetadata Then
            trType.Visible = False
        Else
            trType.Visible = True
        End If
    End Sub
End Class
