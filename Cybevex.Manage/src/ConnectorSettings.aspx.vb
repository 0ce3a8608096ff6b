' Lets a user with the Settings permission pick a connector settings type and edit the values of
' its elements. On first load the drop-down is filled with the licensed types. Choosing a type
' binds the repeater, and each textbox there is tagged with its element type id. On save, the
' element types are fetched again and matched to the posted textboxes by that tag. Changed values
' are written and audited, then the page redirects with Saved=1, which Page_Load turns into a
' confirmation.
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers
Imports Microsoft.Security.Application

Public Class ConnectorSettings
    Inherits BasePage

    ''' <summary>
    ''' Placeholder put into masked textboxes that already hold a value; posted text equal to it
    ''' means the value was left alone, so it is neither written nor audited.
    ''' </summary>
    Const DUMMY_PASSWORD As String = "xxxxxxxxxx"
    ''' <summary>
    ''' Carries each textbox's element type id from rptElements_ItemDataBound to btnSave_Click,
    ''' which parses it back with New Guid.
    ''' </summary>
    Const ELEMENT_TYPE_ID As String = "data-elementTypeId"

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Cybevex.Model.Permissions.Settings)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ConnectorSettings, "")

        If Not IsPostBack Then
            BindConnectorSettings()
            ' Set by the redirect at the end of btnSave_Click, so the confirmation appears on the
            ' fresh GET that follows a save.
            If (Request.QueryString("Saved") = "1") Then
                DisplayMessage(Cybevex.Manage.Resources.Strings.MsgSaved)
            End If
        End If
    End Sub

    Private Sub DisplayMessage(message As String)
        msg.Visible = True
        msg.Attributes("class") = "msg"
        msg.InnerText = message
    End Sub

    Private Sub BindConnectorSettings()
        Dim businessUnitGuid = UserSettings.BusinessUnit
        Dim connectorSettingsTypes = Cybevex.Controller.ConnectorSettingsTypeController.GetConnectorSettingsTypes

        lstConnectorSettings.Items.Clear()

        For Each cst As Cybevex.Model.ConnectorSettingsType In connectorSettingsTypes
            Dim moduleEnum As Cybevex.Model.CybevexModule

            ' A type is listed when it names no module, or when its ModuleId parses to a
            ' CybevexModule the business unit is licensed for; an unparseable ModuleId hides the
            ' type.
            If String.IsNullOrEmpty(cst.ModuleId) OrElse (System.Enum.TryParse(cst.ModuleId, moduleEnum) AndAlso Cybevex.Controller.LicenseController.HasModule(businessUnitGuid, moduleEnum)) Then
                Dim lst As New ListItem(cst.Description, cst.ConnectorSettingsTypeId.ToString)
                lstConnectorSettings.Items.Add(lst)

            End If
        Next

        ' Blank first entry whose value is the empty Guid; the selection handler binds it like any
        ' other id, and index 0 marks "nothing chosen".
        lstConnectorSettings.Items.Insert(0, New ListItem(String.Empty, New Guid().ToString()))
        lstConnectorSettings.SelectedIndex = 0

    End Sub

    Protected Sub lstConnectorSettings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstConnectorSettings.SelectedIndexChanged
        PopulateConnectorSettingsElementValues(New Guid(lstConnectorSettings.SelectedValue))
        msg.Visible = False

        ' The "none" label shows only for a real type with no elements, never for the blank entry.
        If rptElements.Items.Count > 0 OrElse lstConnectorSettings.SelectedIndex = 0 Then
            lblNone.Visible = False
        Else
            lblNone.Visible = True
        End If
    End Sub

    Private Sub PopulateConnectorSettingsElementValues(connectorSettingsTypeId As Guid)
        Dim connectorSettingsElementTypes = Cybevex.Controller.ConnectorSettingsElementTypeController.GetConnectorSettingsElementTypes(UserSettings.BusinessUnit, connectorSettingsTypeId, UserSettings.TenantKey)

        rptElements.DataSource = connectorSettingsElementTypes
        rptElements.DataBind()

    End Sub

    Protected Sub rptElements_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptElements.ItemDataBound
        If e.Item.DataItem IsNot Nothing Then
            Dim cset As Cybevex.Model.ConnectorSettingsElementType = CType(e.Item.DataItem, Cybevex.Model.ConnectorSettingsElementType)

            Dim txt As TextBox = CType(e.Item.FindControl("txtConnectorSettingsElementTypeVal"), TextBox)
            txt.Attributes.Add(ELEMENT_TYPE_ID, cset.ConnectorSettingsElementTypeId.ToString)
            ' Password-mode textboxes do not render their Text, so a stored hidden value is shown
            ' as the placeholder through the value attribute; an empty stored value stays blank.
            txt.TextMode = If(cset.ObfuscateDisplay, TextBoxMode.Password, TextBoxMode.SingleLine)
            If (cset.ObfuscateDisplay AndAlso Not String.IsNullOrEmpty(cset.ElementValue)) Then
                txt.Attributes.Add("value", DUMMY_PASSWORD)
            End If
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim businessUnitGuid = UserSettings.BusinessUnit
        Dim sbAudit As String = Nothing

        ' Reloaded to get the stored value, Encrypt flag and Description of each element; every
        ' textbox is matched by scanning this list for its tagged id.
        Dim setTypes = Cybevex.Controller.ConnectorSettingsElementTypeController.GetConnectorSettingsElementTypes(UserSettings.BusinessUnit, New Guid(lstConnectorSettings.SelectedValue), UserSettings.TenantKey)
        For Each item As RepeaterItem In rptElements.Items
            Dim txt As TextBox = CType(item.FindControl("txtConnectorSettingsElementTypeVal"), TextBox)
            For Each cst As Cybevex.Model.ConnectorSettingsElementType In setTypes
                If New Guid(txt.Attributes(ELEMENT_TYPE_ID)) = cst.ConnectorSettingsElementTypeId Then
                    ' The value is saved before the check for changes. The audit entry is skipped
                    ' when the text equals the stored value or the placeholder.
                    If Not txt.Text = DUMMY_PASSWORD Then
                        Cybevex.Controller.ConnectorSettingsElementTypeController.UpdateGlobalElementTypeValue(businessUnitGuid, New Guid(txt.Attributes(ELEMENT_TYPE_ID)), txt.Text, UserSettings.TenantKey, cst.Encrypt)
                    End If
                    ' Example: stored "10", posted "12" gives the audit text "Timeout: 12(10) | ";
                    ' posting "10" again writes but adds nothing.
                    If txt.Text = DUMMY_PASSWORD OrElse String.Equals(txt.Text, cst.ElementValue) Then Exit For
                    If cst.ObfuscateDisplay Then
                        sbAudit &= cst.Description & ": (value not displayed) | "
                    Else
                        sbAudit &= cst.Description & ": " & txt.Text & "(" & cst.ElementValue & ") | "
                    End If
                    Exit For
                End If
            Next
        Next

        If Not String.IsNullOrEmpty(sbAudit) Then
            ' Cuts the last two characters, the "| " of the final separator, before the text goes
            ' into the audit entry.
            sbAudit = sbAudit.Substring(0, sbAudit.Length - 2)
            Talrarix.MvcControllers.AuditLogger.LogEvent("Edit Connector Settings", "Connector Guid: " & lstConnectorSettings.SelectedValue & " | Connector Name: " & lstConnectorSettings.SelectedItem.Text & " | Modified Parameter(s) - " & sbAudit)

        End If

        ' Runs even when nothing changed, reloading the page with the blank entry selected.
        Response.Redirect("ConnectorSettings.aspx?Saved=1")

    End Sub

    Protected Function TranslateResourcesTerm(term As String) As String
        ' Translated resource text is HTML-encoded before it goes into the markup.
        Return Encoder.HtmlEncode(ApplicationSettings.TranslateResource(term))
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("Settings.aspx")

    End Sub

End Class
