' Code-behind for a settings page that loads the culture, language and time-zone choices, checks
' its input, and on save writes the business unit's options. Save runs in a fixed order: it saves
' the skin, validates the input, writes per-unit and system-wide options and profile mappings,
' updates the business-unit record, then writes an audit entry. Save, the reset-EULA handler and
' the save button all finish by redirecting back to Settings.aspx. The redirect carries the hidden
' tab and page values, so the browser reopens the same section. The repeater binding and Save
' share the CUSTOM_FIELD_ID attribute, which links each custom-field text box to its field id.
Imports System.Globalization
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybevex.Common
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Extension.Datasource
Imports Cybevex.Manage.Resources
Imports Talrarix.MvcControllers
Imports Cybevex.Model
Imports System.Web

Partial Class Settings
    Inherits BasePage

    ''' <summary>
    ''' The request only reaches this redirect if Save did not redirect first with an error.
    ''' Redirecting after the post means a browser refresh requests the page again instead of
    ''' repeating the form post.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Save()
        ' UrlEncode escapes the hidden values for the query string; for example, a tab value of "a
        ' b" is sent as "a+b".
        Response.Redirect("Settings.aspx?Saved=1&tab=" & HttpUtility.UrlEncode(hidTab.Value) & "&page=" & HttpUtility.UrlEncode(hidTabPage.Value))
    End Sub

    ''' <summary>
    ''' Shows the msg element and picks its CSS class: "warningmsg" when warning is True, otherwise
    ''' "msg". The text is set through InnerText, so the message is shown as plain text, not as
    ''' markup.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If warning = True Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    ''' <summary>
    ''' Server-side validator for the temporary document folder. It runs on the web server, so the
    ''' path is checked on the server's file system.
    ''' </summary>
    Protected Sub ValidateTempDocFolder(source As Object,
                                        args As ServerValidateEventArgs)
        ' Validation passes by default, so an empty folder box is accepted; only a non-empty path
        ' that does not exist fails.
        args.IsValid = True

        'Temp Doc Folder Exists
        If Not String.IsNullOrEmpty(txtTempDocFolder.Text) AndAlso Not Directory.Exists(txtTempDocFolder.Text) Then
            args.IsValid = False
        End If
    End Sub

    Protected Sub btnConnectorSettings_Click(sender As Object, e As EventArgs) Handles btnConnectorSettings.Click
        Response.Redirect("ConnectorSettings.aspx")
    End Sub

    ''' <summary>
    ''' Fills the default-culture list with every specific culture (for example "en-AU", never a
    ''' neutral "en"), sorted by display name, using the culture name as the item value.
    ''' </summary>
    Private Sub LoadCultures()
        Dim cultures As CultureInfo() = CultureInfo.GetCultures(CultureTypes.SpecificCultures)

        For Each culture As CultureInfo In cultures.OrderBy(Function(c) c.DisplayName)
            lstDefaultCulture.Items.Add(New ListItem(culture.DisplayName, culture.Name))
        Next
    End Sub

    ''' <summary>
    ''' Lists the supported UI cultures sorted by display name. The values are lowercased, so
    ''' "en-AU" becomes "en-au", and a saved default language must use that form to match an item.
    ''' </summary>
    Private Sub LoadLanguage()
        Dim cultures As List(Of CultureInfo) = LocalisationHelper.SupportedUICultures

        For Each culture As CultureInfo In cultures.OrderBy(Function(c) c.DisplayName)
            lstDefaultLanguage.Items.Add(New ListItem(culture.DisplayName, culture.Name.ToLowerInvariant()))
        Next
    End Sub

    ''' <summary>
    ''' Lists the time zones in the order the system returns them; the stored value is the zone Id,
    ''' not the display name.
    ''' </summary>
    Private Sub LoadTimezones()
        For Each timezone As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            lstDefaultTimezone.Items.Add(New ListItem(timezone.DisplayName, timezone.Id))
        Next
    End Sub

    ''' <summary>
    ''' Writes all settings for the current business unit. Every per-unit call passes
    ''' thisBusinessUnitGuid. The calls without it act on options that apply to the whole system.
    ''' </summary>
    Private Sub Save()
        Dim bu As BusinessUnit
        Dim thisBusinessUnitGuid As Guid = UserSettings.BusinessUnit

        'Save skins
        businessUnitSkin.BusinessUnitGuid = thisBusinessUnitGuid
        ' The skin is saved before validation, so a skin change is kept even when a later check
        ' sends the user back with an error.
        businessUnitSkin.Save()
        Skin = businessUnitSkin.Skin

        If Not Page.IsValid Then
            ' On invalid input, the user is sent back with Error=1 and the current tab and page,
            ' before any option is written.
            Response.Redirect("Settings.aspx?Error=1&tab=" & HttpUtility.UrlEncode(hidTab.Value) & "&page=" & HttpUtility.UrlEncode(hidTabPage.Value))
            Return
        End If

        If Not Functions.IsValidEmailAddress(txtFromEmailAddress.Text) Then
            Response.Redirect("Settings.aspx?Error=1&tab=" & HttpUtility.UrlEncode(hidTab.Value) & "&page=" & HttpUtility.UrlEncode(hidTabPage.Value))
            DisplayMessage(Strings.ValidEmailAddress, True)
            Return
        End If

        ' A skin error id set by businessUnitSkin.Save is passed back to the page as SkinError.
        If Not businessUnitSkin.ErrorId Is Nothing Then
            Response.Redirect("Settings.aspx?SkinError=" & HttpUtility.UrlEncode(businessUnitSkin.ErrorId) & "&tab=" & HttpUtility.UrlEncode(hidTab.Value) & "&page=" & HttpUtility.UrlEncode(hidTabPage.Value))
            Return
        End If

        ' If the user left the default browser-tab text in place, the title is stored as empty
        ' instead of a copy of the default text.
        If txtBrowserTabName.Text.Equals(ViewModel.Core.Resources.Strings.DefaultBrowserTabName) Then
            txtBrowserTabName.Text = String.Empty
        End If
        Skin.SiteTitle = txtBrowserTabName.Text

        GlobalOptionsController.UpdateMaxVersions(CInt(txtMaxVersions.Text), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateContentApproval(chkApprovals.Checked, thisBusinessUnitGuid)
        ' The radio button maps to a number: the default choice stores 0 and any other choice
        ' stores 1. The DOCX format on the next line works the same way.
        GlobalOptionsController.UpdatePdfFormat(If(rdoPdfDefault.Checked = True, 0, 1), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateDocxFormat(If(rdoDocxDefault.Checked = True, 0, 1), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateEmbedFonts(chkEmbedFonts.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateLogInteraction(chkLogInteractionDefault.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateFromEmailAddress(txtFromEmailAddress.Text, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateKeepWorkflowHistory(chkKeepWorkflowHistory.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateShowOptional(chkShowOptional.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateShowProfilePage(chkShowProfilePage.Checked, thisBusinessUnitGuid)

        ' The location option is only written when the unit is licensed for the usage-tracking
        ' module; otherwise the stored value is left as it is.
        If LicenseController.HasModule(thisBusinessUnitGuid, Model.CybevexModule.UsageTrackingLocation) Then
            GlobalOptionsController.UpdateStoreLocation(chkStoreLocationData.Checked, thisBusinessUnitGuid)
        End If

        ' System-wide options (URLs, temp folder, retention, auditing, encryption) are only
        ' written when the catalog has exactly one business unit. With two or more units they are
        ' skipped.
        If New CybevexCatalog().BusinessUnits.Count = 1 Then
            GlobalOptionsController.UpdateManageUrl(txtManageUrl.Text.Trim())
            GlobalOptionsController.UpdateProduceUrl(txtProduceUrl.Text.Trim())
            ' Trailing backslashes and spaces are removed, so "C:\Temp\ " is stored as "C:\Temp".
            GlobalOptionsController.UpdateTempDocFolder(txtTempDocFolder.Text.TrimEnd({"\"c, " "c}))
            GlobalOptionsController.UpdateCleanupHours(CInt(txtCleanupHours.Text))
            GlobalOptionsController.UpdateDownloadableDocNum(CInt(txtDownloadableDocNum.Text))
            GlobalOptionsController.UpdateEnableAuditing(chkEnableAuditing.Checked)
            ' Text that is not numeric stores 0, so "abc" becomes 0 and "30" becomes 30.
            GlobalOptionsController.UpdateWaitTimeBetweenLogonAttempts(CInt(If(IsNumeric(txtTimeBetweenLogonAttempts.Text), txtTimeBetweenLogonAttempts.Text, 0)))
            GlobalOptionsController.UpdateGenerationRetention(CInt(txtGenerationDays.Text))
            GlobalOptionsController.UpdateAuditRetention(CInt(txtAuditDays.Text))
            GlobalOptionsController.UpdateWorkflowRetention(CInt(txtWorkflowDays.Text))
            GlobalOptionsController.UpdateUsernameText(txtUsernameText.Text)

            ' Compares the stored encryption flag with the checkbox. The background job only
            ' starts when the setting changes: turning it on encrypts and turning it off decrypts.
            Dim thisEncryption As Boolean = GlobalOptionsController.GetEncryptData(True)
            If thisEncryption <> chkEncryptData.Checked Then
                GlobalOptionsController.UpdateEncryptData(chkEncryptData.Checked)
                If chkEncryptData.Checked = True Then
                    ' The task is not awaited, so Save continues and the redirect can complete
                    ' while the database is still being converted.
                    Task.Run(Async Function()
                                 Await EncryptDatabaseAsync(Nothing, Nothing)
                             End Function)
                Else
                    Task.Run(Async Function()
                                 Await DecryptDatabaseAsync(Nothing, Nothing)
                             End Function)
                End If
            End If

            'search settings
            If LicenseController.HasTransactionalLicense(thisBusinessUnitGuid) Then
                GlobalOptionsController.UpdateTransactionEmail(txtTransactionEmail.Text)
            Else
                GlobalOptionsController.UpdateLogActions(chkLogActions.Checked)
            End If
        End If

        'Profile Mapping
        Dim profileMapDb As UserProfileMapService = New UserProfileMapService()
        ' All existing mappings for the unit are read once. UpdateUserProfileMapping then matches
        ' each fixed field against this list.
        Dim profileMapping = profileMapDb.GetAllMapping(thisBusinessUnitGuid).ToList

        ' Each fixed profile field is written, even when its box is empty, so clearing a box
        ' stores an empty target instead of deleting the mapping.
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "USERNAME", txtFieldToUsername.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "GROUPS", txtFieldToGroups.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PREFIX", txtFieldToPrefix.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "FIRSTNAME", txtFieldToFirstName.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "LASTNAME", txtFieldToLastName.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "FULLNAME", txtFieldToFullName.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "EMAIL", txtFieldToEmail.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "JOBTITLE", txtFieldToJobTitle.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "ORGANISATION", txtFieldToOrganisation.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PHONENUMBER", txtFieldToPhoneNumber.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "FAXNUMBER", txtFieldToFaxNumber.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "SADDRESS1", txtFieldToSAddress1.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "SADDRESS2", txtFieldToSAddress2.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "SSUBURB", txtFieldToSSuburb.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "SSTATE", txtFieldToSState.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "SPOSTAL", txtFieldToSPostal.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "SCOUNTRY", txtFieldToSCountry.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PADDRESS1", txtFieldToPAddress1.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PADDRESS2", txtFieldToPAddress2.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PSUBURB", txtFieldToPSuburb.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PSTATE", txtFieldToPState.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PPOSTAL", txtFieldToPPostal.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "PCOUNTRY", txtFieldToPCountry.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "CULTURE", txtFieldToCulture.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "LANGUAGE", txtFieldToLanguage.Text)
        UpdateUserProfileMapping(thisBusinessUnitGuid, profileMapDb, profileMapping, "TIMEZONE", txtFieldToTimeZone.Text)
        For Each fieldItem As RepeaterItem In rptUserCustFields.Items
            'Get textbox control containing custom field id 
            Dim field As TextBox = DirectCast(fieldItem.FindControl("txtCustUserFieldVal"), TextBox)
            ' The id was written onto the text box as an attribute when the repeater was bound. It
            ' is read back here to know which custom field the box belongs to.
            Dim customFieldId As Integer = Convert.ToInt32(field.Attributes(CUSTOM_FIELD_ID))

            ' An existing mapping keeps its ProfileMapGuid, so the update replaces that mapping.
            ' If there is none, a new guid is created.
            Dim trackedMap As UserProfileMapping = profileMapping.FirstOrDefault(Function(a) a.CustomFieldId = customFieldId)
            profileMapDb.UpdateMapping(New UserProfileMapping() With {
                                    .BusinessUnitGuid = thisBusinessUnitGuid,
                                    .CustomFieldId = customFieldId,
                                    .FieldTo = DirectCast(field, TextBox).Text,
                                    .ProfileMapGuid = If((trackedMap Is Nothing), Guid.NewGuid(), trackedMap.ProfileMapGuid)
                                    })
        Next

        ' A password-policy value is saved only if its checkbox is ticked and the text is numeric;
        ' otherwise 0 is stored. For example, ticked with "8" stores 8, and unticked with "8"
        ' stores 0.
        GlobalOptionsController.UpdateMinimumPasswordLength(CInt(If(chkMinPasswordLength.Checked = True AndAlso IsNumeric(txtMinPasswordLength.Text), txtMinPasswordLength.Text, 0)), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateInvalidPasswordAttempts(CInt(If(chkInvalidPasswordAttempts.Checked = True AndAlso IsNumeric(txtInvalidPasswordAttempts.Text), txtInvalidPasswordAttempts.Text, 0)), thisBusinessUnitGuid)
        GlobalOptionsController.UpdatePasswordHistoryCount(CInt(If(chkPasswordHistoryCount.Checked = True AndAlso IsNumeric(txtPasswordHistoryCount.Text), txtPasswordHistoryCount.Text, 0)), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateMaximumPasswordAge(CInt(If(chkMaximumPasswordAge.Checked = True AndAlso IsNumeric(txtMaximumPasswordAge.Text), txtMaximumPasswordAge.Text, 0)), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateComplexPasswords(chkComplexPasswords.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateDisallowCommonPwds(chkDisallowCommonPwds.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateEscapeExcelFormula(chkExcelEscape.Checked, thisBusinessUnitGuid)

        ' An empty name falls back to a fixed default. A name of only spaces is not empty, so it
        ' is trimmed and stored as "".
        GlobalOptionsController.UpdateSystemName(CStr(IIf(String.IsNullOrEmpty(txtSystemName.Text), "Cybevex Talrarix", txtSystemName.Text.Trim())), thisBusinessUnitGuid)

        GlobalOptionsController.UpdateGenDocStamp(thisBusinessUnitGuid, txtGenDocStamp.Text.Trim())
        GlobalOptionsController.UpdateGoogleAnalytics(txtGoogleAnalytics.Text.Trim(), thisBusinessUnitGuid)

        ' An uploaded certificate is stored as Base64. If no file is uploaded, the stored
        ' certificate stays unchanged.
        If filAppleUpload.HasFile Then
            Dim bytes = Convert.ToBase64String(filAppleUpload.FileBytes)
            GlobalOptionsController.UpdateApplePushCertificate(bytes, thisBusinessUnitGuid)
        End If

        ' A box that still holds DUMMY_PASSWORD means the user did not edit it, so the stored
        ' secret is not overwritten. The Android key below follows the same rule.
        If txtAppleCertPassword.Text <> DUMMY_PASSWORD Then
            GlobalOptionsController.UpdateApplePushCertificatePassword(txtAppleCertPassword.Text, thisBusinessUnitGuid)
        End If

        If txtAndroidKey.Text <> DUMMY_PASSWORD Then
            GlobalOptionsController.UpdateAndroidPushNotificationAPIKey(txtAndroidKey.Text, thisBusinessUnitGuid)
        End If

        ' The tenant skin is only written for a non-empty business-unit guid.
        If Not thisBusinessUnitGuid.Equals(Guid.Empty) Then
            SkinController.UpdateTenantSkin(Skin)
        End If

        ' The business-unit record is loaded again, then its defaults, SAML and EULA fields are
        ' overwritten from the form and saved in a single Update call.
        bu = BusinessUnitController.GetBusinessUnit(thisBusinessUnitGuid)
        bu.DefaultCulture = lstDefaultCulture.SelectedValue
        bu.DefaultLanguage = lstDefaultLanguage.SelectedValue
        bu.DefaultTimezone = lstDefaultTimezone.SelectedValue
        bu.SamlEnabled = chkSaml.Checked
        bu.SamlLog = chkSamlLog.Checked
        bu.SamlCreateUsers = chkCreateUsers.Checked
        bu.SamlIssuer = txtIssuer.Text.Trim()
        bu.SamlManageEntityId = txtManageEntityId.Text.Trim()
        bu.SamlProduceEntityId = txtProduceEntityId.Text.Trim()
        bu.SamlLoginUrl = txtLoginUrl.Text.Trim()
        bu.SamlLogoutUrl = txtLogoutUrl.Text.Trim()
        bu.Eula = txtEula.Text
        bu.EnforceEula = chkRequireEula.Checked

        ' When the thumbprint option is ticked, the certificate comes from the text box. Otherwise
        ' an uploaded file is stored as Base64; with no upload, the previous certificate stays.
        If chkCertificateThumbprint.Checked Then
            bu.SamlCertificateType = CertificateType.Thumbprint
            bu.SamlCertificate = txtCertThumbprint.Text
        Else
            bu.SamlCertificateType = CertificateType.Thumbprint
            If filCertificate.HasFile Then
                bu.SamlCertificate = Convert.ToBase64String(filCertificate.FileBytes)
            End If
        End If

        ' The service-provider certificate is chosen by the same rule as the identity-provider
        ' certificate above.
        If chkSpCertificateThumbprint.Checked Then
            bu.SamlSpCertificateType = CertificateType.Thumbprint
            bu.SamlSpCertificate = txtSpCertThumbprint.Text
        Else
            bu.SamlSpCertificateType = CertificateType.Thumbprint
            If filSpCertificate.HasFile Then
                bu.SamlSpCertificate = Convert.ToBase64String(filSpCertificate.FileBytes)
            End If
        End If

        BusinessUnitController.Update(bu)

        'DocuSign Settings
        GlobalOptionsController.UpdateDocuSignProductionEnvironment(chkProductionEnvironment.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateDocuSignLogMode(chkLogMode.Checked, thisBusinessUnitGuid)
        GlobalOptionsController.UpdateDocuSignAdminAPIUsername(txtAdminAPIUsername.Text.Trim(), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateDocuSignIntegratorKey(txtIntegratorKey.Text.Trim(), thisBusinessUnitGuid)
        GlobalOptionsController.UpdateDocuSignEmbeddedSigningReturnUrl(txtEmbeddedSigningReturnUrl.Text.Trim(), thisBusinessUnitGuid)
        ' The private key file is only stored as Base64 when one is uploaded; otherwise the
        ' existing key is kept.
        If filRSAPrivateKey.HasFile Then
            Dim bytes = Convert.ToBase64String(filRSAPrivateKey.FileBytes)
            GlobalOptionsController.UpdateDocuSignRSAPrivateKey(bytes, thisBusinessUnitGuid)
        End If

        ' The audit entry is written last, after every option and the business-unit record have
        ' been saved.
        AuditLogger.LogEvent("Edit Parameter(s) Settings", "")
    End Sub

    ''' <summary>
    ''' Looks up the mapping whose FieldFrom matches the given field. If one exists, its FieldTo is
    ''' changed and saved; if not, a new mapping with a new guid is stored. New mappings are not
    ''' added to profileMapping, so the list only holds the mappings that existed before the save.
    ''' </summary>
    Private Sub UpdateUserProfileMapping(ByVal businessUnitGuid As Guid, ByVal userProfileMapDb As UserProfileMapService, ByVal profileMapping As List(Of UserProfileMapping), ByVal fieldFrom As String, ByVal fieldTo As String)
        Dim thisMap As UserProfileMapping = profileMapping.FirstOrDefault(Function(a) a.FieldFrom = fieldFrom)
        If thisMap IsNot Nothing Then
            thisMap.FieldTo = fieldTo
            userProfileMapDb.UpdateMapping(thisMap)
        Else
            userProfileMapDb.UpdateMapping(New UserProfileMapping() With {
                                           .BusinessUnitGuid = businessUnitGuid,
                                           .FieldFrom = fieldFrom,
                                           .FieldTo = fieldTo,
                                           .ProfileMapGuid = Guid.NewGuid()})
        End If
    End Sub

    ''' <summary>
    ''' For each bound custom field, the field id is stored on its text box as an attribute. The box
    ''' is then pre-filled from m_ProfileCustomMap when a saved mapping exists; if none exists, the
    ''' box keeps its markup value.
    ''' </summary>
    Protected Sub rptElements_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptUserCustFields.ItemDataBound
        If e.Item.DataItem IsNot Nothing Then
            Dim cf As CustomField = DirectCast(e.Item.DataItem, CustomField)

            'User profile Cust Fields
            Dim txtCtl As TextBox = DirectCast(e.Item.FindControl("txtCustUserFieldVal"), TextBox)
            txtCtl.Attributes.Add(CUSTOM_FIELD_ID, cf.Id.ToString())

            'Get Value of CustomField from saved Mapping
            Dim thisMap As UserProfileMapping = m_ProfileCustomMap.FirstOrDefault(Function(a) a.CustomFieldId = cf.Id)
            If thisMap IsNot Nothing Then
                txtCtl.Text = thisMap.FieldTo
            End If
        End If
    End Sub

    ''' <summary>
    ''' Save runs first so that a ticked require-EULA box is stored before acceptances are reset. If
    ''' Save redirects with an error, the request ends there and the reset does not happen.
    ''' </summary>
    Protected Sub btnResetEulaAcceptance_Click(sender As Object, e As EventArgs) Handles btnResetEulaAcceptance.Click
        'Save settings just in case they checked the checkbox
        Save()

        'Reset everyone's acceptance of the EULA
        BusinessUnitController.ResetEulaAcceptance(UserSettings.BusinessUnit)
        Response.Redirect("Settings.aspx?Saved=1&tab=" & HttpUtility.UrlEncode(hidTab.Value) & "&page=" & HttpUtility.UrlEncode(hidTabPage.Value))
    End Sub

    ''' <summary>
    ''' Fills the password box in the browser with a startup script. JavaScriptEncode returns a
    ''' quoted, escaped string literal, so the value is placed into the script as text rather than
    ''' code.
    ''' </summary>
    Private Sub SetApplePassword(pwd As String)
        Dim script As String = String.Format("document.getElementById('{0}').value={1};", txtAppleCertPassword.ClientID, Microsoft.Security.Application.Encoder.JavaScriptEncode(pwd))

        ' The "ApplePWD" key means the script is registered at most once per page response, even
        ' if this method is called more than once.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ApplePWD", script, True)
    End Sub

    ''' <summary>
    ''' Works like SetApplePassword, but for the Android key box, under the "AndroidKey" script key.
    ''' </summary>
    Private Sub SetAndroidAPI(pwd As String)
        Dim script As String = String.Format("document.getElementById('{0}').value={1};", txtAndroidKey.ClientID, Microsoft.Security.Application.Encoder.JavaScriptEncode(pwd))

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "AndroidKey", script, True)
    End Sub

End Class
