' Builds the business-unit settings page on each load. Every request checks access for the
' Settings permission, wires client-side click handlers, and shows or hides rows according to the
' licence and its modules. Only the first request fills the controls, reading global options, the
' business unit record, the SAML field mappings, custom fields and stored certificates. Postbacks
' keep the values the user posted. After that branch, every request sets the SAML panel state,
' shows the input for the chosen certificate mode and fills empty SAML entity IDs with defaults.
' Query string flags pick a status message and the tab to open.
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybevex.Web
Imports Cybevex.Common.Extensions
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Data.Service

Partial Public Class Settings
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The business unit GUID comes from the current user's settings. It keys nearly every
        ' lookup below, so all values shown belong to that unit. Only the skin lookup checks for
        ' an empty GUID.
        Dim buGuid = UserSettings.BusinessUnit
        Dim usernameText = General.GetUsernameText()
        Dim license = LicenseController.GetLicense(buGuid)
        ' The skin control offers mobile options only when the licence allows at least one app
        ' user. For example, NumAppUsersAllowed = 0 gives False and 3 gives True.
        businessUnitSkin.HasMobileLicenses = license.NumAppUsersAllowed > 0

        businessUnitSkin.BusinessUnitGuid = buGuid
        ' After the skin control redirects, the tab and page query values bring the user back to
        ' the skin settings tab. The startup script near the end of this load restores that tab.
        businessUnitSkin.RedirectUrl = "Settings.aspx?tab=tabSkinSettings&page=pageSkinSettings"

        ' The access check runs on every request, postbacks included, before any settings are read
        ' or shown.
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Settings)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.Settings, "")

        ' These attributes call client-side functions by name, so the names must match script
        ' defined with the page. The functions toggle the related inputs in the browser, while the
        ' server applies the same state on load.
        chkSaml.Attributes.Add("onclick", "chkSaml_OnClick()")
        chkCertificateThumbprint.Attributes.Add("onclick", "certificateChanged()")
        chkCertificateUpload.Attributes.Add("onclick", "certificateChanged()")
        chkSpCertificateThumbprint.Attributes.Add("onclick", "spCertificateChanged()")
        chkSpCertificateUpload.Attributes.Add("onclick", "spCertificateChanged()")
        chkMinPasswordLength.Attributes.Add("onclick", "chkMinPasswordLength_OnClick()")
        chkInvalidPasswordAttempts.Attributes.Add("onclick", "chkInvalidPasswordAttempts_OnClick()")
        chkPasswordHistoryCount.Attributes.Add("onclick", "chkPasswordHistoryCount_OnClick()")
        chkMaximumPasswordAge.Attributes.Add("onclick", "chkMaximumPasswordAge_OnClick()")
        ' Autocomplete is turned off so the browser does not offer saved entries in the Apple
        ' certificate password and Android key boxes.
        txtAppleCertPassword.Attributes.Add("autocomplete", "off")
        txtAndroidKey.Attributes.Add("autocomplete", "off")

        ' The message area is hidden on every request and appears only if a DisplayMessage call
        ' later in this load runs.
        msg.Visible = False

        trLogInteractionDefault.Visible = LicenseController.HasModule(buGuid, CybevexModule.InteractionLog)
        ' The document stamp row is visible only for Standard or Transactional licence types.
        trGenDocStamp.Visible = license.Type = LicenseType.Standard OrElse license.Type = LicenseType.Transactional

        Dim _
            reportsAvailable As Boolean =
                LicenseController.HasModule(buGuid, CybevexModule.InteractionLog)

        ' The validator text is built by placing the field name into the shared required-field
        ' format string.
        valFromEmailAddress.ErrorMessage = String.Format(Resources.Strings.RequiredField,
                                                         Resources.Strings.FromEmailAddress)

        ' The label and its tooltip use the same format with the configured username wording, so
        ' both show identical text.
        lblComplexPasswordsDescription.Text =
            String.Format(Resources.Strings.SecurityComplexPasswordsDescription,
                          usernameText)
        lblComplexPasswordsDescription.ToolTip =
            String.Format(Resources.Strings.SecurityComplexPasswordsDescription,
                          usernameText)
        lblBrowserTabName.Text = Resources.Strings.BrowserTabName
        lblBrowserTabNameHelp.Text = Resources.Strings.BrowserTabNameToolTip
        lblSystemNameHelp.Text = Resources.Strings.SystemNameToolTip
        lblGenDocStampHelp.Text = Resources.Strings.GenDocStampToolTip
        lblAccountUsername.Text = General.GetUsernameText()
        lblChkStoreLocationDataHelp.Text = Resources.Strings.StoreLocationDataToolTip

        ' On a postback the controls already carry the posted values. Reloading them here would
        ' overwrite the user's edits, so the whole load from storage runs only on the first
        ' request.
        If Not Page.IsPostBack Then

            ' An empty GUID skips the tenant skin lookup. Then, and whenever the lookup returns
            ' Nothing, the next line makes a new Skin so later reads of Skin.SiteTitle do not
            ' fail.
            If Not buGuid.Equals(Guid.Empty) Then
                Skin = SkinController.GetTenantSkin(buGuid, False, True)
            End If

            If Skin Is Nothing Then Skin = New Skin

            ' Only mapping entries that point at a custom field (CustomFieldId has a value) are
            ' kept.
            m_ProfileCustomMap =
                New UserProfileMapService().GetConfiguredMapping(UserSettings.BusinessUnit).Where(
                    Function(f) f.CustomFieldId.HasValue).
                    ToList

            ' The flags are tested in this order and only the first match shows a message. A URL
            ' with both Saved=1 and Error=1 shows the saved message.
            If (Request.QueryString("Saved") = "1") Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            ElseIf (Request.QueryString("Removed") = "1") Then
                DisplayMessage(ViewModel.Core.Resources.Strings.MsgDeletedImage, False)
            ElseIf (Request.QueryString("Error") = "1") Then
                DisplayMessage(Resources.Strings.MsgSettingsError, True)
            ElseIf Request.QueryString("SkinError") IsNot Nothing Then
                ' SkinError carries an identifier that the skin control turns into an error
                ' message.
                DisplayMessage(businessUnitSkin.ErrorIdToMessage(Request.QueryString("SkinError")), True)
            End If

            ' When the skin has no site title, the box shows the default browser tab name, so it
            ' is never empty on first load.
            txtBrowserTabName.Text = Skin.SiteTitle
            If String.IsNullOrEmpty(txtBrowserTabName.Text) Then
                txtBrowserTabName.Text = ViewModel.Core.Resources.Strings.DefaultBrowserTabName
            End If
            ' aria-describedby links each box to its help label by the label's rendered client ID,
            ' so screen readers read the help text.
            txtBrowserTabName.Attributes.Add("aria-describedby", lblBrowserTabNameHelp.ClientID)
            txtSystemName.Attributes.Add("aria-describedby", lblSystemNameHelp.ClientID)

            ' The transaction email row starts hidden. Only the single-business-unit branch shows
            ' it, and only with a transactional licence.
            trTransactionEmail.Visible = False

            ' Each format is a number mapped to a radio pair: 0 checks the default button and 1
            ' checks the alternative. Any other value leaves both buttons unchecked.
            Dim pdfFormat As Integer = GlobalOptionsController.GetPdfFormat(buGuid, True)
            Dim docxFormat As Integer = GlobalOptionsController.GetDocxFormat(buGuid, True)

            txtMaxVersions.Text = GlobalOptionsController.GetMaxVersions(buGuid, True).ToString
            chkApprovals.Checked = GlobalOptionsController.GetContentApproval(buGuid, True)
            rdoPdfDefault.Checked = (pdfFormat = 0)
            rdoPdfA.Checked = (pdfFormat = 1)
            chkEmbedFonts.Checked = GlobalOptionsController.GetEmbedFonts(buGuid, True)
            rdoDocxDefault.Checked = (docxFormat = 0)
            rdoDocx2010.Checked = (docxFormat = 1)
            chkLogInteractionDefault.Checked =
                GlobalOptionsController.GetLogInteraction(buGuid, True)
            txtFromEmailAddress.Text = GlobalOptionsController.GetFromEmailAddress(buGuid, True)
            chkKeepWorkflowHistory.Checked =
                GlobalOptionsController.GetKeepWorkflowHistory(buGuid, True)
            chkShowOptional.Checked = GlobalOptionsController.GetShowOptional(buGuid, True)
            chkShowProfilePage.Checked = GlobalOptionsController.GetShowProfilePage(buGuid, True)
            chkStoreLocationData.Checked = GlobalOptionsController.GetStoreLocation(buGuid, True)
            ' The produce URL is read once and used twice: as the skin control's reset URL and, on
            ' single-unit installs, as the text in txtProduceUrl.
            Dim produceUrl = GlobalOptionsController.GetProduceUrl(buGuid, True, True)
            businessUnitSkin.ResetUrl = produceUrl

            ' The store-location row is made visible only with the interaction log module. Without
            ' it, the row keeps the visibility set in the markup.
            If LicenseController.HasModule(buGuid, CybevexModule.InteractionLog) Then
                trStoreLocationData.Visible = True
            End If

            Dim catalog As New CybevexCatalog

            ' With more than one business unit, options that apply to the whole site are hidden
            ' and not loaded. For example, two units hide the URLs, retention days, auditing and
            ' the SAML tab. One unit shows and fills them all.
            If catalog.BusinessUnits.Count > 1 Then
                'Hide any site wide and not needed settings
                trManageUrl.Visible = False
                trProduceUrl.Visible = False
                trTempDocFolder.Visible = False
                trCleanupHours.Visible = False
                trDownloadableDocNum.Visible = False
                trEnableAuditing.Visible = False
                trEncryptData.Visible = False
                trTimeBetweenLogonAttempts.Visible = False
                trGenerationDays.Visible = False
                trAuditDays.Visible = False
                trWorkflowDays.Visible = False
                trUsernameText.Visible = False
                trLogActions.Visible = False
                tabSAML.Visible = False

            Else

                ' Unlike the per-unit getters above, most getters in this branch take no business
                ' unit GUID. They read values shared by the whole installation.
                txtManageUrl.Text = GlobalOptionsController.GetManageUrl(buGuid, True, True)
                txtProduceUrl.Text = produceUrl
                txtTempDocFolder.Text = GlobalOptionsController.GetTempDocFolder(True)
                txtCleanupHours.Text = GlobalOptionsController.GetCleanupHours(True).ToString
                txtDownloadableDocNum.Text =
                    GlobalOptionsController.GetDownloadableDocNum(True).ToString
                chkEnableAuditing.Checked = GlobalOptionsController.GetEnableAuditing(True)
                chkEncryptData.Checked = GlobalOptionsController.GetEncryptData(True)
                txtTimeBetweenLogonAttempts.Text =
                    GlobalOptionsController.GetWaitTimeBetweenLogonAttempts(True).ToString
                txtGenerationDays.Text = GlobalOptionsController.GetGenerationRetention(True).ToString
                txtAuditDays.Text = GlobalOptionsController.GetAuditRetention(True).ToString
                txtWorkflowDays.Text = GlobalOptionsController.GetWorkflowRetention(True).ToString
                txtUsernameText.Text = usernameText

                ' A transactional licence shows the transaction email and hides the log-actions
                ' option. Other licences do the opposite, so the two rows are never visible
                ' together.
                If LicenseController.HasTransactionalLicense(buGuid) Then
                    trTransactionEmail.Visible = True
                    txtTransactionEmail.Text = GlobalOptionsController.GetTransactionEmail(True)
                    trLogActions.Visible = False
                Else
                    trLogActions.Visible = True
                    chkLogActions.Checked = GlobalOptionsController.GetLogActions(True)
                End If

            End If

            'Load DocuSign tab fields
            If LicenseController.HasModule(buGuid, CybevexModule.DocuSign) Then
                ' DocuSign fields are loaded only when the module is licensed.
                chkProductionEnvironment.Checked = GlobalOptionsController.GetDocuSignProductionEnvironment(buGuid, True)
                chkLogMode.Checked = GlobalOptionsController.GetDocuSignLogMode(buGuid, True)
                txtAdminAPIUsername.Text = GlobalOptionsController.GetDocuSignAdminAPIUsername(buGuid, True)
                txtIntegratorKey.Text = GlobalOptionsController.GetDocuSignIntegratorKey(buGuid, True)
                txtEmbeddedSigningReturnUrl.Text = GlobalOptionsController.GetDocuSignEmbeddedSigningReturnUrl(buGuid, True)
                ' The RSA private key is never written into a control. The page only states that
                ' one exists.
                If Not String.IsNullOrEmpty(GlobalOptionsController.GetDocuSignRSAPrivateKey(buGuid, True)) Then
                    litRSAPrivateKeyDetails.Text = "RSA Private Key Uploaded."
                End If
            Else
                ' The DocuSign tab is hidden with CSS instead of Visible = False, so it is still
                ' rendered but not displayed.
                tabDocuSign.Attributes.Add("style", "display:none")
            End If


            'Load user mappings for SAML
            Dim mapping = New UserProfileMapService().GetConfiguredMapping(buGuid).ToList()
            ' Each box gets FieldTo from the first mapping whose FieldFrom equals the key. With
            ' duplicate keys the first match wins, and with no match the box is empty. Keys are
            ' compared exactly, so "Username" would not match "USERNAME".
            txtFieldToUsername.Text = If(mapping.Any(Function(m) m.FieldFrom = "USERNAME"), mapping.First(Function(m) m.FieldFrom = "USERNAME").FieldTo, "")
            txtFieldToGroups.Text = If(mapping.Any(Function(m) m.FieldFrom = "GROUPS"), mapping.First(Function(m) m.FieldFrom = "GROUPS").FieldTo, "")
            txtFieldToPrefix.Text = If(mapping.Any(Function(m) m.FieldFrom = "PREFIX"), mapping.First(Function(m) m.FieldFrom = "PREFIX").FieldTo, "")
            txtFieldToFirstName.Text = If(mapping.Any(Function(m) m.FieldFrom = "FIRSTNAME"), mapping.First(Function(m) m.FieldFrom = "FIRSTNAME").FieldTo, "")
            txtFieldToLastName.Text = If(mapping.Any(Function(m) m.FieldFrom = "LASTNAME"), mapping.First(Function(m) m.FieldFrom = "LASTNAME").FieldTo, "")
            txtFieldToFullName.Text = If(mapping.Any(Function(m) m.FieldFrom = "FULLNAME"), mapping.First(Function(m) m.FieldFrom = "FULLNAME").FieldTo, "")
            txtFieldToEmail.Text = If(mapping.Any(Function(m) m.FieldFrom = "EMAIL"), mapping.First(Function(m) m.FieldFrom = "EMAIL").FieldTo, "")
            txtFieldToJobTitle.Text = If(mapping.Any(Function(m) m.FieldFrom = "JOBTITLE"), mapping.First(Function(m) m.FieldFrom = "JOBTITLE").FieldTo, "")
            txtFieldToOrganisation.Text = If(mapping.Any(Function(m) m.FieldFrom = "ORGANISATION"), mapping.First(Function(m) m.FieldFrom = "ORGANISATION").FieldTo, "")
            txtFieldToPhoneNumber.Text = If(mapping.Any(Function(m) m.FieldFrom = "PHONENUMBER"), mapping.First(Function(m) m.FieldFrom = "PHONENUMBER").FieldTo, "")
            txtFieldToFaxNumber.Text = If(mapping.Any(Function(m) m.FieldFrom = "FAXNUMBER"), mapping.First(Function(m) m.FieldFrom = "FAXNUMBER").FieldTo, "")
            txtFieldToSAddress1.Text = If(mapping.Any(Function(m) m.FieldFrom = "SADDRESS1"), mapping.First(Function(m) m.FieldFrom = "SADDRESS1").FieldTo, "")
            txtFieldToSAddress2.Text = If(mapping.Any(Function(m) m.FieldFrom = "SADDRESS2"), mapping.First(Function(m) m.FieldFrom = "SADDRESS2").FieldTo, "")
            txtFieldToSSuburb.Text = If(mapping.Any(Function(m) m.FieldFrom = "SSUBURB"), mapping.First(Function(m) m.FieldFrom = "SSUBURB").FieldTo, "")
            txtFieldToSState.Text = If(mapping.Any(Function(m) m.FieldFrom = "SSTATE"), mapping.First(Function(m) m.FieldFrom = "SSTATE").FieldTo, "")
            txtFieldToSPostal.Text = If(mapping.Any(Function(m) m.FieldFrom = "SPOSTAL"), mapping.First(Function(m) m.FieldFrom = "SPOSTAL").FieldTo, "")
            txtFieldToSCountry.Text = If(mapping.Any(Function(m) m.FieldFrom = "SCOUNTRY"), mapping.First(Function(m) m.FieldFrom = "SCOUNTRY").FieldTo, "")
            txtFieldToPAddress1.Text = If(mapping.Any(Function(m) m.FieldFrom = "PADDRESS1"), mapping.First(Function(m) m.FieldFrom = "PADDRESS1").FieldTo, "")
            txtFieldToPAddress2.Text = If(mapping.Any(Function(m) m.FieldFrom = "PADDRESS2"), mapping.First(Function(m) m.FieldFrom = "PADDRESS2").FieldTo, "")
            txtFieldToPSuburb.Text = If(mapping.Any(Function(m) m.FieldFrom = "PSUBURB"), mapping.First(Function(m) m.FieldFrom = "PSUBURB").FieldTo, "")
            txtFieldToPState.Text = If(mapping.Any(Function(m) m.FieldFrom = "PSTATE"), mapping.First(Function(m) m.FieldFrom = "PSTATE").FieldTo, "")
            txtFieldToPPostal.Text = If(mapping.Any(Function(m) m.FieldFrom = "PPOSTAL"), mapping.First(Function(m) m.FieldFrom = "PPOSTAL").FieldTo, "")
            txtFieldToPCountry.Text = If(mapping.Any(Function(m) m.FieldFrom = "PCOUNTRY"), mapping.First(Function(m) m.FieldFrom = "PCOUNTRY").FieldTo, "")
            txtFieldToCulture.Text = If(mapping.Any(Function(m) m.FieldFrom = "CULTURE"), mapping.First(Function(m) m.FieldFrom = "CULTURE").FieldTo, "")
            txtFieldToLanguage.Text = If(mapping.Any(Function(m) m.FieldFrom = "LANGUAGE"), mapping.First(Function(m) m.FieldFrom = "LANGUAGE").FieldTo, "")
            txtFieldToTimeZone.Text = If(mapping.Any(Function(m) m.FieldFrom = "TIMEZONE"), mapping.First(Function(m) m.FieldFrom = "TIMEZONE").FieldTo, "")

            'Get cust fields for user account
            Dim collection As CustomFieldCollection = CustomFieldController.GetCustomFields(CustomFieldLocation.User, UserSettings.BusinessUnit)
            ' Custom fields that validate as passwords are left out of the user field list. If
            ' none remain, the repeater is hidden and not bound.
            Dim validCollection As IEnumerable(Of CustomField) = collection.Where(Function(f) f.ValidationType <> ValidationType.Password)
            If validCollection.Any Then
                rptUserCustFields.DataSource = validCollection
                rptUserCustFields.DataBind()
            Else
                rptUserCustFields.Visible = False
            End If

            ' A policy value of zero means the rule is off. The checkbox blocks below use this to
            ' set each checkbox and whether its box is enabled.
            txtMinPasswordLength.Text = GlobalOptionsController.GetMinimumPasswordLength(buGuid, True).ToString
            txtInvalidPasswordAttempts.Text =
                GlobalOptionsController.GetInvalidPasswordAttempts(buGuid, True).ToString
            txtPasswordHistoryCount.Text = GlobalOptionsController.GetPasswordHistoryCount(buGuid, True).
                                               ToString
            txtMaximumPasswordAge.Text = GlobalOptionsController.GetMaximumPasswordAge(buGuid, True).
                                             ToString
            txtSystemName.Text = GlobalOptionsController.GetSystemName(buGuid, True).ToString
            txtGenDocStamp.Text = GlobalOptionsController.GetGenDocStamp(buGuid, True).ToString
            txtGoogleAnalytics.Text = GlobalOptionsController.GetGoogleAnalytics(buGuid, True).ToString
            chkComplexPasswords.Checked = GlobalOptionsController.GetComplexPasswords(buGuid, True)
            chkDisallowCommonPwds.Checked = GlobalOptionsController.GetDisallowCommonPwds(buGuid, True)
            chkExcelEscape.Checked = GlobalOptionsController.GetEscapeExcelFormula(buGuid, True)

            ' The text is compared with a number, which relies on VB converting the string. The
            ' text was just produced by ToString on a number, so the conversion succeeds. For
            ' example, "8" > 0 checks the box and enables the input, while "0" unchecks and
            ' disables it.
            If txtMinPasswordLength.Text > 0 Then
                chkMinPasswordLength.Checked = True
                txtMinPasswordLength.Enabled = True
            Else
                chkMinPasswordLength.Checked = False
                txtMinPasswordLength.Enabled = False
            End If

            If txtInvalidPasswordAttempts.Text > 0 Then
                chkInvalidPasswordAttempts.Checked = True
                txtInvalidPasswordAttempts.Enabled = True
            Else
                chkInvalidPasswordAttempts.Checked = False
                txtInvalidPasswordAttempts.Enabled = False
            End If

            If txtPasswordHistoryCount.Text > 0 Then
                chkPasswordHistoryCount.Checked = True
                txtPasswordHistoryCount.Enabled = True
            Else
                chkPasswordHistoryCount.Checked = False
                txtPasswordHistoryCount.Enabled = False
            End If

            If txtMaximumPasswordAge.Text > 0 Then
                chkMaximumPasswordAge.Checked = True
                txtMaximumPasswordAge.Enabled = True
            Else
                chkMaximumPasswordAge.Checked = False
                txtMaximumPasswordAge.Enabled = False
            End If

            'Try to load culture from BU
            Dim bu = BusinessUnitController.GetBusinessUnit(buGuid)

            ' FindByValue returns Nothing when no list item has the value LocalisationHelper
            ' resolves. Setting Selected would then throw, so the resolved culture, language and
            ' time zone must all exist in the lists.
            lstDefaultCulture.Items _
                .FindByValue(LocalisationHelper.GetCulture(bu.DefaultCulture, buGuid)).Selected = True
            lstDefaultLanguage.Items _
                .FindByValue(LocalisationHelper.GetLanguage(bu.DefaultLanguage, buGuid)).Selected = True
            lstDefaultTimezone.Items _
                .FindByValue(LocalisationHelper.GetTimeZone(bu.DefaultTimezone, buGuid)).Selected = True

            chkSaml.Checked = bu.SamlEnabled
            chkCreateUsers.Checked = bu.SamlCreateUsers
            txtIssuer.Text = bu.SamlIssuer
            txtManageEntityId.Text = bu.SamlManageEntityId
            txtProduceEntityId.Text = bu.SamlProduceEntityId
            txtLoginUrl.Text = bu.SamlLoginUrl
            txtLogoutUrl.Text = bu.SamlLogoutUrl
            ' Each certificate type is shown as two checkboxes. A type that is neither Thumbprint
            ' nor Upload leaves both unchecked.
            chkCertificateThumbprint.Checked = bu.SamlCertificateType = CertificateType.Thumbprint
            chkCertificateUpload.Checked = bu.SamlCertificateType = CertificateType.Upload
            chkSpCertificateThumbprint.Checked = bu.SamlSpCertificateType = CertificateType.Thumbprint
            chkSpCertificateUpload.Checked = bu.SamlSpCertificateType = CertificateType.Upload
            chkRequireEula.Checked = bu.EnforceEula
            txtEula.Text = bu.Eula

            ' In thumbprint mode the stored value is plain text and goes straight into the box.
            ' Otherwise it is read as Base64 certificate bytes, and its subject and expiry are
            ' shown. Bad Base64 or bytes that fail to parse as a certificate are caught, and the
            ' invalid-certificate text is shown instead.
            If chkCertificateThumbprint.Checked Then
                txtCertThumbprint.Text = bu.SamlCertificate
            ElseIf Not String.IsNullOrEmpty(bu.SamlCertificate) Then
                Try
                    Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 _
                            = New System.Security.Cryptography.X509Certificates.X509Certificate2(
                        Convert.FromBase64String(bu.SamlCertificate))

                    litCertDetails.Text = cert.Subject
                    litCertDetails.Text &= "<br/><br/>" & Resources.Strings.Expiry & ": " &
                                           cert.GetExpirationDateString
                Catch
                    litCertDetails.Text = Resources.Strings.InvalidCertificate
                End Try
            End If

            ' The service provider certificate follows the same rules as the identity provider
            ' certificate above, writing to its own controls.
            If chkSpCertificateThumbprint.Checked Then
                txtSpCertThumbprint.Text = bu.SamlSpCertificate
            ElseIf Not String.IsNullOrEmpty(bu.SamlSpCertificate) Then
                Try
                    Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2
                    cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(
                        Convert.FromBase64String(bu.SamlSpCertificate))

                    litSpCertDetails.Text = cert.Subject
                    litSpCertDetails.Text &= "<br/><br/>" & Resources.Strings.Expiry & ": " &
                                           cert.GetExpirationDateString
                Catch
                    litSpCertDetails.Text = Resources.Strings.InvalidCertificate
                End Try
            End If

            ' The Apple push certificate is opened with its stored password. MachineKeySet puts
            ' the private key in the machine key store instead of a user profile. A failure shows
            ' the invalid-certificate text and logs the full exception through the audit logger.
            Dim appleCert = GlobalOptionsController.GetApplePushCertificate(buGuid, False)
            Dim applePassword = GlobalOptionsController.GetApplePushCertificatePassword(buGuid, False)
            If Not String.IsNullOrEmpty(appleCert) Then
                Try
                    Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2
                    cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(
                        Convert.FromBase64String(appleCert), applePassword,
                        System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.MachineKeySet)

                    litAppleCertPrintDetails.Text = cert.Subject
                    litAppleCertPrintDetails.Text &= "<br/><br/>" & Resources.Strings.Expiry & ": " &
                                           cert.GetExpirationDateString
                Catch ex As Exception
                    litAppleCertPrintDetails.Text = Resources.Strings.InvalidCertificate
                    Talrarix.MvcControllers.AuditLogger.LogEvent(ex.ToString, "Invalid Apple Certificate")
                End Try
            End If

            ' When a password is stored, only DUMMY_PASSWORD is passed to SetApplePassword, never
            ' the stored password. The Android key on the next lines is handled the same way.
            If Not String.IsNullOrEmpty(applePassword) Then
                SetApplePassword(DUMMY_PASSWORD)
            End If

            If Not String.IsNullOrEmpty(GlobalOptionsController.GetAndroidPushNotificationAPIKey(buGuid, False)) Then
                SetAndroidAPI(DUMMY_PASSWORD)
            End If

            chkSamlLog.Checked = bu.SamlLog
            If Not String.IsNullOrEmpty(bu.SamlLastLoginFail) Then
                ' The last SAML failure text is HTML-encoded because the label writes its text
                ' into the page as markup.
                lblLastSamlError.Text = System.Web.HttpUtility.HtmlEncode(bu.SamlLastLoginFail)
            Else
                lblLastSamlError.Text = Resources.Strings.None
            End If

            ' A tab query value opens that tab in the browser through pageChange once the page has
            ' loaded. Both values are JavaScript-string-encoded because they are placed inside
            ' quoted script literals.
            If Not String.IsNullOrEmpty(Request.QueryString("tab")) Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab",
                                                    "pageChange('" &
                                                    System.Web.HttpUtility.JavaScriptStringEncode(
                                                        Request.QueryString("tab")) & "', '" &
                                                    System.Web.HttpUtility.JavaScriptStringEncode(
                                                        Request.QueryString("page")) & "')", True)
            End If

        End If

        ' This and the steps below run on every request, so the SAML panel and the certificate
        ' inputs follow the current checkbox state, including a state posted back.
        pnlSaml.Enabled = chkSaml.Checked

        ' Only the inputs for the selected certificate mode stay visible. When neither box is
        ' checked, the else branch hides the thumbprint inputs, leaving the upload inputs shown.
        If chkCertificateThumbprint.Checked Then
            lblCertDetails.Attributes.Add("style", "display:none")
            filCertificate.Attributes.Add("style", "display:none")
        Else
            lblThumbprint.Attributes.Add("style", "display:none")
            txtCertThumbprint.Attributes.Add("style", "display:none")
        End If

        If chkSpCertificateThumbprint.Checked Then
            lblSpCertDetails.Attributes.Add("style", "display:none")
            filSpCertificate.Attributes.Add("style", "display:none")
        Else
            lblSpThumbprint.Attributes.Add("style", "display:none")
            txtSpCertThumbprint.Attributes.Add("style", "display:none")
        End If

        If chkSaml.Checked Then
            If String.IsNullOrEmpty(txtManageEntityId.Text) Then
                Dim defaultUrl = Request.Url.GetLeftPart(UriPartial.Path)
                txtManageEntityId.Text = defaultUrl.Substring(0, defaultUrl.LastIndexOf("/"c) + 1)
            End If
            If String.IsNullOrEmpty(txtProduceEntityId.Text) Then txtProduceEntityId.Text = ApplicationSettings.ProduceUrl
        End If

    End Sub

End Class
