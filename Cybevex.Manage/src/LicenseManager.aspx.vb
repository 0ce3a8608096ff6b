' Code-behind for the licensing page: it shows the current license and lets a permitted user
' change the license holder, upload a license file and regenerate the tenancy key. On the first
' load BindLicense fills the tenancy key, holder, license type, allowed-versus-used counts and a
' sorted list of licensed modules. btnSave_Click saves a changed holder name and imports any
' uploaded file. It then clears the cached license and the user's access, writes an audit entry
' and redirects back with Saved=1, so the next load shows the saved message. DisplayMessage is the
' single path for every status or warning shown on the page.
Imports System.Web
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model

Public Class LicenseManager
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not UserSettings.HasAccess(Permissions.Licensing) Then
            CType(Me.Master, ManageMaster).AccessDenied()
        End If

        CType(Me.Master, ManageMaster).SetPageContext(PageContexts.LicenseManager, "")
        ' The message area starts hidden on every request and becomes visible only when
        ' DisplayMessage runs later in the same request.
        msg.Visible = False

        ' The validator text is built from resource strings, so it is set in code rather than in
        ' markup.
        valLicenseHolder.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.LicenseHolder)

        If Not Page.IsPostBack Then
            ' Saved=1 comes from the redirect at the end of a successful save, so the confirmation
            ' survives the round trip.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            End If

            BindLicense()
        End If
    End Sub

    Private Sub BindLicense()
        Dim tenancyKey As String
        Dim license As Model.License
        Dim businessUnit As Guid = UserSettings.BusinessUnit

        tenancyKey = LicenseController.GetTenancyKey(businessUnit)
        ' GetTenancyKey returns this fixed English marker when no holder is set, and the page
        ' swaps it for the localized text.
        If tenancyKey = "License Holder Empty" Then
            tenancyKey = Resources.Strings.LicenseHolderEmpty
        End If

        txtLicenseHolder.Text = GlobalOptionsController.GetLicenseHolder(businessUnit, True)
        lblTenancyKey.Text = tenancyKey
        UpdateTenancyKeyExpiry()

        license = ApplicationSettings.LicenseV10(businessUnit)

        ' Expired, TenancyKeyInvalid and Invalid licenses show a warning and leave the method, so
        ' the counts, the module list and the type label are never filled for them.
        Select Case license.Type
            Case LicenseType.Standard
                lblLicenseType.Text = Resources.Strings.Standard
            Case LicenseType.Transactional
                lblLicenseType.Text = Resources.Strings.Transactional
            Case LicenseType.Demo
                lblLicenseType.Text = Resources.Strings.Demo
            Case LicenseType.Test
                lblLicenseType.Text = Resources.Strings.Test
            Case LicenseType.Expired
                DisplayMessage(String.Format(Resources.Strings.LicenseExpiredOn, UserSettings.FormatLocalDate(license.ExpiryDateUtc, "d", False)), True)
                Exit Sub
            Case LicenseType.TenancyKeyInvalid
                DisplayMessage(Resources.Strings.TenancyKeyInvalid, True)
                Exit Sub
            Case LicenseType.Invalid
                DisplayMessage(Resources.Strings.LicenseInvalid, True)
                Exit Sub
            Case Else
                lblLicenseType.Text = Resources.Strings.NoValidLicense
        End Select

        ' An expiry within two days of DateTime.MaxValue means the license never expires, so no
        ' date suffix is added. For example, an expiry of MaxValue gets no suffix, while an expiry
        ' in one year gets "(expires on ...)" in the server's long date format, with no conversion
        ' to local time.
        If license.ExpiryDateUtc < DateTime.MaxValue.AddDays(-2) Then
            lblLicenseType.Text &= " (" & String.Format(Resources.Strings.ExpiresOn, license.ExpiryDateUtc.ToLongDateString()) & ")"
        End If

        If license.HasUnlimitedUsers Then
            lblUserCount.Text = Resources.Strings.Unlimited
        Else
            lblUserCount.Text = String.Format(Resources.Strings.NumberInUse, license.NumUsersAllowed, UserController.GetUserCount(UserSettings.BusinessUnit))
        End If

        If license.HasUnlimitedAppUsers Then
            lblMobileAppUserCount.Text = Resources.Strings.Unlimited
        Else
            lblMobileAppUserCount.Text = String.Format(Resources.Strings.NumberInUse, license.NumAppUsersAllowed, UserController.GetMobileAppUserCount(UserSettings.BusinessUnit))
        End If

        Dim anonymousProjectCount As Integer
        Dim internalProjectCount As Integer
        ' The in-use project counts are read only when at least one project type is limited. When
        ' the query is skipped both counts stay at zero, but neither is shown because both labels
        ' then read Unlimited.
        If Not license.HasUnlimitedAnonymousProjects OrElse Not license.HasUnlimitedInternalProjects Then
            LicenseController.GetInUseProjectLicenseCount(businessUnit, internalProjectCount, anonymousProjectCount)
        End If

        If license.HasUnlimitedAnonymousProjects Then
            lblAnonymousProjectCount.Text = Resources.Strings.Unlimited
        Else
            lblAnonymousProjectCount.Text = String.Format(Resources.Strings.NumberInUse, license.NumAnonymousProjectsAllowed, anonymousProjectCount)
        End If

        If license.HasUnlimitedInternalProjects Then
            lblInternalProjectCount.Text = Resources.Strings.Unlimited
        Else
            lblInternalProjectCount.Text = String.Format(Resources.Strings.NumberInUse, license.NumInternalProjectsAllowed, internalProjectCount)
        End If

        lstUserModuleLicenses.Items.Clear()
        ' Each module id is turned into a string that serves as the item value, while the visible
        ' text comes from ModuleIdToDisplayText.
        For Each module_id In license.Modules
            Dim id = CStr(module_id)
            lstUserModuleLicenses.Items.Add(New ListItem(ModuleIdToDisplayText(id), id))
        Next

        ' Items are added in license order, so they are sorted afterwards by display text.
        SortKeys()
    End Sub

    ''' <summary>
    ''' The save runs only when the page validators pass, which includes the required license holder
    ''' field.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim log As String = ""
        Dim license As Model.License

        If Page.IsValid Then
            Dim businessUnit As Guid = UserSettings.BusinessUnit
            Dim oldLicenseHolder = GlobalOptionsController.GetLicenseHolder(businessUnit, True)
            ' The trimmed entry is compared with the stored holder using exact, case-sensitive
            ' comparison. The uniqueness check and the update happen only when the name really
            ' changed.
            If Not String.Equals(txtLicenseHolder.Text.Trim(), oldLicenseHolder) Then
                If LicenseController.IsLicenseHolderAlreadyUsed(businessUnit, txtLicenseHolder.Text.Trim()) Then
                    DisplayMessage(Resources.Strings.LicenseHolderAlreadyUsed, True)
                    Exit Sub
                Else
                    GlobalOptionsController.UpdateLicenseHolder(txtLicenseHolder.Text.Trim(), businessUnit)
                    ' The old name is added to the audit text only when a holder was stored
                    ' before.
                    log = "License Holder Name: " & txtLicenseHolder.Text.Trim() &
                        IIf(String.IsNullOrEmpty(oldLicenseHolder) OrElse String.Equals(oldLicenseHolder, txtLicenseHolder.Text.Trim()), "", " | Old License Holder Name: " & oldLicenseHolder)
                End If
            End If


            ' The holder change above is already saved, so a rejected or unreadable file still
            ' leaves the new holder name in place. Any exception during import is shown as an
            ' invalid license file.
            Try
                If fileUpload.HasFile Then
                    ' The uploaded bytes are read as text through a StreamReader, which uses its
                    ' default encoding detection, and the whole content is passed to the import.
                    Using licenseMemoryStream As New IO.MemoryStream(fileUpload.FileBytes)
                        Using licenseFileReader As New IO.StreamReader(licenseMemoryStream)
                            license = LicenseController.ImportLicenseFile(licenseFileReader.ReadToEnd(), businessUnit)

                            If license.Type = LicenseType.TenancyKeyInvalid OrElse license.Type = LicenseType.Invalid Then
                                DisplayMessage(Resources.Strings.MsgLicenseFileInvalid, True)
                                Exit Sub
                            ElseIf license.Type = LicenseType.Expired Then
                                DisplayMessage(String.Format(Resources.Strings.LicenseExpiredOn, UserSettings.FormatLocalDate(license.ExpiryDateUtc, "", False), "d"), True)
                                Exit Sub
                            ElseIf license.Type = LicenseType.InvalidNewSiteOnly Then
                                DisplayMessage(Resources.Strings.LicenseNewSiteOnly, True)
                                Exit Sub
                            Else
                                ' A successful import clears the session warning about expiry, so
                                ' it is rebuilt with the new license.
                                Session("ProductKeyOrSupportContractExpiryWarning") = ""
                                log &= " NEW LICENSE UPLOADED"
                            End If
                        End Using
                    End Using
                End If
            Catch ex As Exception
                DisplayMessage(Resources.Strings.MsgLicenseFileInvalid, True)
                Exit Sub
            End Try

            'Clear the license
            Application("LicenseCheck" & businessUnit.ToString) = ""
            ' The cached license is removed on every valid save, even when nothing changed, so the
            ' next license read for this business unit starts fresh.
            HttpContext.Current.Cache.Remove("License" & businessUnit.ToString)

            'Clear the menu
            UserSettings.ResetAccess(UserSettings.UserGuid, UserSettings.CurrentAnswerFileId)

            ' The log text stays empty when neither the holder nor the file changed, and then no
            ' audit event is written.
            If Not String.IsNullOrEmpty(log) Then
                AuditLogger.LogEvent("Edit Licensing", log)
            End If
            ' Redirecting after a save means a browser refresh reloads the page instead of posting
            ' the form again.
            Response.Redirect("LicenseManager.aspx?Saved=1")
        End If
    End Sub

    ''' <summary>
    ''' Warnings use the warningmsg CSS class, and ordinary notices use msg.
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
    ''' The items are copied into a List so they can be sorted with a comparison delegate, and then
    ''' written back in the new order.
    ''' </summary>
    Private Sub SortKeys()
        Dim sortedList As New List(Of ListItem)
        Dim comparer As New Comparison(Of ListItem)(AddressOf Me.CompareListItems)

        For Each li As ListItem In lstUserModuleLicenses.Items
            sortedList.Add(li)
        Next

        sortedList.Sort(comparer)

        lstUserModuleLicenses.Items.Clear()

        lstUserModuleLicenses.Items.AddRange(sortedList.ToArray())
    End Sub

    Private Function CompareListItems(ByVal li1 As ListItem, ByVal li2 As ListItem) As Integer
        ' String.Compare without options is culture-sensitive and case-sensitive, so the order
        ' follows the current culture's rules for the localized names.
        Return String.Compare(li1.Text, li2.Text)
    End Function

    ''' <summary>
    ''' Built-in modules map to localized resource names. Other ids are looked up as extension
    ''' names, and if no name is found the raw id is shown.
    ''' </summary>
    Private Function ModuleIdToDisplayText(moduleId As String) As String
        Dim displayText As String

        Select Case moduleId
            Case CybevexModule.Tibco
                displayText = Resources.Strings.TIBCO
            Case CybevexModule.TRIM
                displayText = Resources.Strings.TRIM
            Case CybevexModule.Workflow
                displayText = Resources.Strings.Workflow
            Case CybevexModule.SharePoint
                displayText = Resources.Strings.SharePoint
            Case CybevexModule.ContentLibrary
                displayText = Resources.Strings.ContentLibrary
            Case CybevexModule.Contacts
                displayText = Resources.Strings.Contacts
            Case CybevexModule.CustomImportProjectToTenant
                displayText = Resources.Strings.ImportProjectToTenant
            Case CybevexModule.CustomProvisionTenant
                displayText = Resources.Strings.ProvisionTenant
            Case CybevexModule.PushNotification
                displayText = Resources.Strings.PushNotification
            Case CybevexModule.Analytics
                displayText = Resources.Strings.Analytics
            Case CybevexModule.DocuSign
                displayText = Resources.Strings.DocuSign
            Case CybevexModule.TemporaryUserSave
                displayText = Resources.Strings.TemporaryUserSave
            Case CybevexModule.FormSummaryQuestion
                displayText = Resources.Strings.FormSummaryQuestion
            Case CybevexModule.Summary
                displayText = Resources.Strings.Summary
            Case CybevexModule.PDFStitch
                displayText = Resources.Strings.PdfStitch
            Case CybevexModule.RunActionButton
                displayText = Resources.Strings.RunActionButton
            Case Else
                Dim moduleName = ExtensionService.ExtensionService.NameByModuleId(moduleId)
                If Not String.IsNullOrEmpty(moduleName) Then
                    displayText = moduleName
                Else
                    displayText = moduleId
                End If
        End Select

        Return displayText
    End Function

    ''' <summary>
    ''' Only the tenancy key label and its expiry are refreshed here. The rest of the page keeps the
    ''' values it already shows.
    ''' </summary>
    Private Sub btnGenTenancyKey_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGenTenancyKey.Click
        lblTenancyKey.Text = LicenseController.NewTenancyKey(UserSettings.BusinessUnit)
        UpdateTenancyKeyExpiry()
    End Sub

    Private Sub UpdateTenancyKeyExpiry()
        Dim BusinessUnit = BusinessUnitController.GetBusinessUnit(UserSettings.BusinessUnit)

        ' A tenancy key is valid for 14 days after the stored key date.
        Dim expiryDate = BusinessUnit.TenancyKeyDateUtc.AddDays(14)
        lblTenancyKeyExpiry.Text = "(" + HttpUtility.HtmlEncode(String.Format(Resources.Strings.ExpiresOn, UserSettings.FormatLocalDate(expiryDate, "d", False))) + ")"

        ' The regenerate button appears once the key is more than one day old, because key date
        ' plus 14 must fall before now plus 13. For example, a key from three days ago expires in
        ' 11 days, which is earlier than 13, so the button shows. A key made a few hours ago
        ' expires in just under 14 days, so it stays hidden.
        If expiryDate < DateTime.UtcNow.AddDays(13) Then
            btnGenTenancyKey.Visible = True
        Else
            btnGenTenancyKey.Visible = False
        End If
    End Sub
End Class
