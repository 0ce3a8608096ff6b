Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.DataObjects
Imports Cybevex.Extension.IdentityExtension
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Admin page that creates or edits one user account and its address book entry; an empty or
''' missing ID query string means a new user. Init fills the culture, language and time zone lists
''' on every request, and Load rebuilds the custom-field controls every time, so posted values have
''' controls to land in; stored data is copied into the form only on the first GET, through BindUser
''' or the new-user defaults. btnSave_Click reloads the stored user and checks business unit, unique
''' username, password rules and email. It then copies the form into the user and address, saves
''' custom fields, then the address, then the user, writes an audit entry and redirects back with
''' Saved=1. m_ErrorInCustomSave carries a custom-field failure from SaveCustomFields back to
''' btnSave_Click.
''' </summary>
Public Class UserEdit
    Inherits BasePage

    ''' <summary>
    ''' Set only by SaveCustomFields and read by btnSave_Click; a new page instance serves each
    ''' request, so it starts False on every postback.
    ''' </summary>
    Dim m_ErrorInCustomSave As Boolean = False

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        ' Ties view state to this session so view state posted under another session fails
        ' validation; it is set in Init, before view state is loaded.
        ViewStateUserKey = Session.SessionID

        ' Discards cached culture-related data, the local time zone included, so the lists built
        ' next read current system information.
        System.Threading.Thread.CurrentThread.CurrentUICulture.ClearCachedData()

        ' The lists are rebuilt on every request, postbacks included, so posted selections and the
        ' FindByValue lookups in Load and BindUser find their items.
        LoadCultures()
        LoadLanguage()
        LoadTimezones()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Every request, postbacks included, first goes through the master page's check for the
        ' User permission.
        CType(Master, ManageMaster).ConfirmAccess(Model.Permissions.User)

        ' In VB a missing query value compares equal to "", so an absent ID is treated the same as
        ' a new user.
        If Request.QueryString("ID") = "" Then
            CType(Master, ManageMaster).SetPageContext(PageContexts.UserEdit, Resources.Strings.NewUser)
        Else
            CType(Master, ManageMaster).SetPageContext(PageContexts.UserEdit, "")
        End If

        ' Hidden on each request, so a message shown by DisplayMessage lasts only for the response
        ' that set it.
        msg.Visible = False

        txtAccountUsername.Attributes.Add("autocomplete", "off")
        txtAccountPassword.Attributes.Add("autocomplete", "off")
        txtConfirmPassword.Attributes.Add("autocomplete", "off")

        lblAccountUsername.Text = Cybevex.Manage.General.GetUsernameText()

        ' Dynamically loaded controls must be recreated on postback too, or the posted custom
        ' values would be lost before SaveCustomFields walks them.
        BindCustomFields()

        ' Stored values are copied in only on the first GET; on postback the posted form values
        ' stand.
        If Page.IsPostBack = False Then
            If (Request.QueryString("Saved") = "1") Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            End If

            valUsername.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Username)

            ' A new user has no stored record, so delete, security and two-factor are unavailable,
            ' defaults come from the current thread cultures and the current user's time zone, and
            ' the password rows are shown.
            If Request.QueryString("ID") = "" Then
                btnDelete.Visible = False
                SecurityDiv.Visible = False
                btnSecurity.Visible = False

                chkTwoFactor.Enabled = False

                lstCulture.Items.FindByValue(Cybevex.Controller.LocalisationHelper.GetCulture(System.Threading.Thread.CurrentThread.CurrentCulture.Name, UserSettings.BusinessUnit)).Selected = True
                lstLanguage.Items.FindByValue(Cybevex.Controller.LocalisationHelper.GetLanguage(System.Threading.Thread.CurrentThread.CurrentUICulture.Name, UserSettings.BusinessUnit)).Selected = True
                lstTimezone.Items.FindByValue(UserSettings.GetTimezone().Id).Selected = True

                EnablePasswords()
            Else
                BindUser()
            End If
        End If

        ' Runs after BindUser and EnablePasswords, so the identity extension's setting overrides
        ' both and can hide the password rows for every user.
        If Not Cybevex.ExtensionService.ExtensionService.ActiveIdentityExtension().EnablePasswordReset Then
            DisablePassword()
        End If
    End Sub

    ''' <summary>
    ''' Adds one ctlCustomField per User-location field of the current business unit, in collection
    ''' order; trAdditional is shown only when there is at least one field. FillCustomFields and
    ''' SaveCustomFields rely on plhCustomFields holding exactly these controls.
    ''' </summary>
    Private Sub BindCustomFields()
        Dim customFields As CustomFieldCollection
        Dim userCustomField As ctlCustomField

        customFields = Cybevex.Controller.CustomFieldController.GetCustomFields(CustomFieldLocation.User, UserSettings.BusinessUnit)

        If customFields.Count > 0 Then
            trAdditional.Visible = True

            For Each field In customFields
                userCustomField = LoadControl("controls/ctlCustomField.ascx")
                userCustomField.LoadQuestion(field)

                ' Clears the inline style of each control's trCustom row before adding it to the
                ' placeholder.
                DirectCast(userCustomField.FindControl("trCustom"), HtmlControls.HtmlTableRow).Style.Clear()
                plhCustomFields.Controls.Add(userCustomField)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the user by the numeric ID, refuses users of another business unit, then copies
    ''' account flags, address fields, localisation settings and custom fields into the form.
    ''' </summary>
    Private Sub BindUser()
        Dim intID As Integer
        Dim selUser As DataObjects.User
        Dim selectedAddress As AddressBookItem
        Dim userCulture As String
        Dim userLanguage As String
        Dim userTimeZone As String

        selUser = New DataObjects.User("", "")
        intID = Request.QueryString("ID")
        selUser.Load(intID, DataMemberBase.IDTypeEnum.typeUserID)

        If selUser.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        ' Group membership and address are both keyed by the integer ID, not the guid.
        selUser.UserGroups.Load(Guid.Empty, DataMemberBase.IDTypeEnum.typeUserID, intID)
        selectedAddress = AddressController.GetUserAddress(intID)

        txtAccountUsername.Text = selUser.Username
        chkChangePassword.Checked = selUser.ChangePassword
        chkDisable.Checked = selUser.IsDisabled
        ' Never-expires is the inverse of DoesPasswordExpire on the stored set date, matching the
        ' far-future date btnSave_Click writes.
        chkLockedOut.Checked = UserController.IsLockedOut(selUser.UserGuid)
        chkPasswordNeverExpires.Checked = Not UserController.DoesPasswordExpire(selUser.PasswordSetUtc)
        chkTwoFactor.Checked = Not String.IsNullOrEmpty(selUser.TwoFactorSecret)
        ' The box is enabled only when a secret exists, so it can switch two-factor off but never
        ' on.
        chkTwoFactor.Enabled = chkTwoFactor.Checked

        txtJobTitle.Text = selectedAddress.Title
        txtOrganisation.Text = selectedAddress.Organisation

        txtPrefix.Text = selectedAddress.Prefix
        txtFirstName.Text = selectedAddress.FirstName
        txtLastName.Text = selectedAddress.LastName

        txtPhoneNumber.Text = selectedAddress.PhoneNumber
        txtFaxNumber.Text = selectedAddress.FaxNumber
        txtEmail.Text = selectedAddress.EmailAddress

        txtSAddress1.Text = selectedAddress.StreetAddress.Address1
        txtSAddress2.Text = selectedAddress.StreetAddress.Address2
        txtSSuburb.Text = selectedAddress.StreetAddress.Suburb
        txtSState.Text = selectedAddress.StreetAddress.State
        txtSPostal.Text = selectedAddress.StreetAddress.Postcode
        txtSCountry.Text = selectedAddress.StreetAddress.Country

        txtPAddress1.Text = selectedAddress.PostalAddress.Address1
        txtPAddress2.Text = selectedAddress.PostalAddress.Address2
        txtPSuburb.Text = selectedAddress.PostalAddress.Suburb
        txtPState.Text = selectedAddress.PostalAddress.State
        txtPPostal.Text = selectedAddress.PostalAddress.Postcode
        txtPCountry.Text = selectedAddress.PostalAddress.Country

        ' The stored values are resolved through LocalisationHelper for this business unit; the
        ' results must equal item values built by LoadCultures, LoadLanguage and LoadTimezones.
        userCulture = Cybevex.Controller.LocalisationHelper.GetCulture(selUser.Culture, UserSettings.BusinessUnit)
        userLanguage = Cybevex.Controller.LocalisationHelper.GetLanguage(selUser.Language, UserSettings.BusinessUnit)
        userTimeZone = Cybevex.Controller.LocalisationHelper.GetTimeZone(selUser.Timezone, UserSettings.BusinessUnit)

        lstCulture.Items.FindByValue(userCulture).Selected = True
        lstLanguage.Items.FindByValue(userLanguage).Selected = True
        lstTimezone.Items.FindByValue(userTimeZone).Selected = True

        FillCustomFields(selectedAddress)

        ' An administrator cannot delete, disable or lock their own account from this page.
        If selUser.UserGuid = UserSettings.UserGuid Then
            btnDelete.Enabled = False
            chkDisable.Enabled = False
            chkLockedOut.Enabled = False
        End If

        ' Guest and temporary users get no password rows; guests also cannot be deleted.
        If selUser.IsGuest OrElse selUser.IsTemporaryUser Then
            DisablePassword()

            If selUser.IsGuest Then
                btnDelete.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' New users start from a blank User with only the business unit set; existing users are
    ''' reloaded so unchanged stored fields survive the update. Each check below returns early with
    ''' a warning before anything is written.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim intID As Integer
        Dim selUser As New DataObjects.User("", "")
        Dim selectedAddress As New AddressBookItem
        Dim blnOver As Boolean
        Dim strOLDUserName As String
        Dim auditComment = ""

        If Page.IsValid Then
            If Request.QueryString("ID") = "" Then
                selUser.BusinessUnitGuid = UserSettings.BusinessUnit
            Else
                intID = Request.QueryString("ID")
                selUser.Load(intID, DataMemberBase.IDTypeEnum.typeUserID)
                selectedAddress = AddressController.GetUserAddress(intID)
                If selUser.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                End If
            End If

            strOLDUserName = selUser.Username
            selUser.Username = txtAccountUsername.Text.Trim()

            ' Becomes the audit detail suffix: empty for a new user or an unchanged name,
            ' otherwise e.g. renaming "alice" to "alice2" gives " | Old User Name: alice".
            strOLDUserName = If(String.IsNullOrEmpty(strOLDUserName) OrElse String.Equals(strOLDUserName, selUser.Username), "", " | Old User Name: " + strOLDUserName)

            ' Uniqueness is checked within the user's business unit on the trimmed name, together
            ' with this user's guid.
            If Not UserController.ConfirmUniqueUsername(selUser.BusinessUnitGuid, txtAccountUsername.Text.Trim, selUser.UserGuid) Then
                DisplayMessage(String.Format(Resources.Strings.MsgUsernameInUse, General.GetUsernameText(), txtAccountUsername.Text), True)
                Return
            End If

            ' Visible is false when the textbox or any container is hidden, so when the password
            ' rows are hidden the loaded password is left untouched.
            If txtAccountPassword.Visible Then
                Dim validation As PasswordValidationError
                selUser.Password = txtAccountPassword.Text
                selUser.Username = txtAccountUsername.Text.Trim()
                ' Failures are mapped to localized messages; the history and length messages show
                ' the business unit's configured count.
                If Not selUser.ValidatePasswordAgainstSecuritySettings(txtAccountPassword.Text, selUser.Password, validation) Then
                    Dim message As String = String.Empty

                    Select Case validation
                        Case PasswordValidationError.PasswordHistory
                            message = String.Format(Resources.Strings.PasswordValidation_History, GlobalOptionsController.GetPasswordHistoryCount(UserSettings.BusinessUnit, False))
                        Case PasswordValidationError.MinimumLength
                            message = String.Format(Resources.Strings.PasswordValidation_MinimumLength, GlobalOptionsController.GetMinimumPasswordLength(UserSettings.BusinessUnit, False))
                        Case PasswordValidationError.ComplexPassword
                            message = String.Format(Resources.Strings.PasswordValidation_ComplexPassword, General.GetUsernameText())
                        Case PasswordValidationError.DisallowCommonPwd
                            message = Resources.Strings.PasswordValidation_DisallowCommonPwd
                    End Select
                    DisplayMessage(message, True)
                    Return
                End If

                ' Setting a password on an existing user is recorded in the audit action as a
                ' reset.
                If Request.QueryString("ID") <> "" Then
                    auditComment = " (Reset Password)"
                End If
            End If

            ' Email is optional; only a non-empty value is format-checked.
            If Not String.IsNullOrEmpty(txtEmail.Text) AndAlso Not Cybevex.Common.Functions.IsValidEmailAddress(txtEmail.Text) Then
                DisplayMessage(Resources.Strings.ValidEmailAddress, True)
                Return
            End If

            selUser.ChangePassword = chkChangePassword.Checked

            ' Compared before IsDisabled is overwritten further down; the change is tagged in both
            ' the audit action and its detail text.
            If selUser.IsDisabled <> chkDisable.Checked Then
                auditComment += " (Change Account Status)"
                strOLDUserName += " | User Account Status: " + If(chkDisable.Checked, "Disabled", "Enabled")
            End If

            ' Locking sets the lockout to five minutes after now (UTC), e.g. saving at 10:00 gives
            ' 10:05, and each save with the box ticked renews it; unlocking also resets failed
            ' logon attempts.
            If chkLockedOut.Checked Then
                UserController.SetLockedOutUtc(selUser.UserGuid, Date.UtcNow.AddMinutes(5))
            Else
                selUser.InvalidLogonAttempts = 0
                UserController.SetLockedOutUtc(selUser.UserGuid, Nothing)
            End If

            ' Never-expires stores one day before Date.MaxValue; clearing the box on a
            ' non-expiring password sets the date to now, starting a fresh expiry period, while an
            ' already expiring password keeps its date.
            If chkPasswordNeverExpires.Checked Then
                selUser.PasswordSetUtc = DateAdd(DateInterval.Day, -1.0, Date.MaxValue)
            ElseIf Not UserController.DoesPasswordExpire(selUser.PasswordSetUtc) Then
                selUser.PasswordSetUtc = DateTime.UtcNow
            End If

            ' Clearing the box erases the secret; ticking it leaves any existing secret as it was.
            If chkTwoFactor.Checked = False Then
                selUser.TwoFactorSecret = String.Empty
            End If

            selUser.IsDisabled = chkDisable.Checked
            selUser.Culture = lstCulture.SelectedValue
            selUser.Language = lstLanguage.SelectedValue
            selUser.Timezone = lstTimezone.SelectedValue

            selectedAddress.Title = txtJobTitle.Text
            selectedAddress.Organisation = txtOrganisation.Text

            selectedAddress.Prefix = txtPrefix.Text
            selectedAddress.FirstName = txtFirstName.Text
            selectedAddress.LastName = txtLastName.Text
            ' Prefix, first and last name joined by spaces then trimmed at the ends only: "",
            ' "Ann", "Lee" gives "Ann Lee", but "Dr", "", "Lee" keeps the double space in "Dr
            ' Lee".
            selectedAddress.FullName = selectedAddress.Prefix & " " & selectedAddress.FirstName & " " & selectedAddress.LastName
            selectedAddress.FullName = selectedAddress.FullName.Trim()

            selectedAddress.PhoneNumber = txtPhoneNumber.Text
            selectedAddress.FaxNumber = txtFaxNumber.Text
            selectedAddress.EmailAddress = txtEmail.Text

            selectedAddress.StreetAddress.Address1 = txtSAddress1.Text
            selectedAddress.StreetAddress.Address2 = txtSAddress2.Text
            selectedAddress.StreetAddress.Suburb = txtSSuburb.Text
            selectedAddress.StreetAddress.State = txtSState.Text
            selectedAddress.StreetAddress.Postcode = txtSPostal.Text
            selectedAddress.StreetAddress.Country = txtSCountry.Text

            selectedAddress.PostalAddress.Address1 = txtPAddress1.Text
            selectedAddress.PostalAddress.Address2 = txtPAddress2.Text
            selectedAddress.PostalAddress.Suburb = txtPSuburb.Text
            selectedAddress.PostalAddress.State = txtPState.Text
            selectedAddress.PostalAddress.Postcode = txtPPostal.Text
            selectedAddress.PostalAddress.Country = txtPCountry.Text

            ' Custom values are written into the address object before it is saved, and the first
            ' control error sets m_ErrorInCustomSave.
            SaveCustomFields(selectedAddress)

            ' The address is saved first so its AddressId can be linked to the user; User.Update
            ' reports a licence overflow through blnOver.
            If Not m_ErrorInCustomSave Then
                AddressController.Update(selectedAddress)
                selUser.AddressId = selectedAddress.AddressId
                selUser.Update(blnOver)

                If blnOver Then
                    DisplayMessage(Resources.Strings.MsgUserLicenseOverflow, True)
                    Return
                Else
                    ' Action text is "Create User" or "Edit User" plus any suffixes, e.g. "Edit
                    ' User (Reset Password) (Change Account Status)".
                    AuditLogger.LogEvent(If(Request.QueryString("ID") = "", "Create User", "Edit User") + auditComment, "User Guid: " + selUser.UserGuid.ToString + " | User Name: " + selUser.Username + strOLDUserName)

                    ' Only newly created users are sent to a single directory sync, and only when
                    ' the active identity extension implements IDirectorySync.
                    If Request.QueryString("ID") = "" AndAlso TypeOf (Cybevex.ExtensionService.ExtensionService.ActiveIdentityExtension()) Is Cybevex.Extension.IdentityExtension.IDirectorySync Then
                        DirectCast(Cybevex.ExtensionService.ExtensionService.ActiveIdentityExtension(), Cybevex.Extension.IdentityExtension.IDirectorySync).SingleStart(selUser.BusinessUnitGuid, selUser.Username)
                    End If

                    ' Redirects with the saved ID and guid, so a new user reopens as an edit page
                    ' with Saved=1 showing the confirmation.
                    Response.Redirect("UserEdit.aspx?Saved=1&ID=" + HttpUtility.UrlEncode(selUser.ID.ToString()) + "&UserGuid=" + HttpUtility.UrlEncode(selUser.UserGuid.ToString()))
                End If
            End If
        End If
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        Response.Redirect("Users.aspx")
    End Sub

    ''' <summary>
    ''' InnerText HTML-encodes the message; warnings use the warningmsg class, confirmations the msg
    ''' class.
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

    ''' <summary>
    ''' Works from the UserGuid query value; nothing happens when no user is found or when it is the
    ''' current user's own account.
    ''' </summary>
    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim intUserGuid As Guid = New Guid(Request.QueryString("UserGuid"))
        Dim selUser As Model.User = UserController.GetUser(intUserGuid)

        If selUser IsNot Nothing Then
            If intUserGuid <> UserSettings.UserGuid Then
                If selUser.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                End If

                UserController.Delete(intUserGuid)
                AuditLogger.LogEvent("Delete User", "User Guid: " + Request.QueryString("UserGuid") + " | User Name: " + selUser.Username)
                Response.Redirect("Users.aspx")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the password rows for an existing user; the new value is applied only when Save is
    ''' clicked.
    ''' </summary>
    Protected Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        EnablePasswords()
    End Sub

    Private Sub EnablePasswords()
        trPassword1.Visible = True
        trPassword2.Visible = True
        valPassword.Enabled = True
        btnReset.Visible = False
    End Sub

    ''' <summary>
    ''' Also hides the change-password row, which EnablePasswords never shows again.
    ''' </summary>
    Private Sub DisablePassword()
        trPassword1.Visible = False
        trPassword2.Visible = False
        valPassword.Enabled = False
        btnReset.Visible = False
        trChangePassword.Visible = False
    End Sub

    ''' <summary>
    ''' Passes the current ID and UserGuid through, URL-encoded.
    ''' </summary>
    Protected Sub btnSecurity_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSecurity.Click
        Response.Redirect("UserSecurity.aspx?ID=" + HttpUtility.UrlEncode(Request.QueryString("ID")) + "&UserGuid=" + HttpUtility.UrlEncode(Request.QueryString("UserGuid")))
    End Sub

    ''' <summary>
    ''' The typed For Each casts each placeholder child, so any other control type there would throw
    ''' InvalidCastException.
    ''' </summary>
    Private Sub FillCustomFields(ByVal selectedAddress As Model.AddressBookItem)

        For Each newControl As Global.Cybevex.Manage.ctlCustomField In plhCustomFields.Controls
            newControl.FillFields(selectedAddress)
        Next
    End Sub

    ''' <summary>
    ''' Stops at the first control reporting a SaveErrorMessage and shows it; later controls are not
    ''' saved.
    ''' </summary>
    Private Sub SaveCustomFields(selectedAddress As AddressBookItem)
        For Each newControl As ctlCustomField In plhCustomFields.Controls
            newControl.SaveFields(selectedAddress)
            If Not String.IsNullOrEmpty(newControl.SaveErrorMessage) Then
                DisplayMessage(newControl.SaveErrorMessage, True)
                m_ErrorInCustomSave = True
                Return
            End If
        Next
    End Sub
    Private Sub LoadCultures()
        ' Specific cultures only, sorted by display name; each item's value is the culture name,
        ' e.g. "en-AU".
        For Each cInfo As System.Globalization.CultureInfo In (From c As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures) Order By c.DisplayName Select c)
            lstCulture.Items.Add(New ListItem(cInfo.DisplayName, cInfo.Name))
        Next
    End Sub

    Private Sub LoadLanguage()
        For Each cInfo As System.Globalization.CultureInfo In (From c As System.Globalization.CultureInfo In Cybevex.Controller.LocalisationHelper.SupportedUICultures Order By c.DisplayName Select c)
            ' Values are lowercased, e.g. "en-AU" becomes "en-au", and FindByValue compares
            ' case-sensitively, so language lookups must use the lowercase form.
            lstLanguage.Items.Add(New ListItem(cInfo.DisplayName, cInfo.Name.ToLowerInvariant))
        Next
    End Sub

    Private Sub LoadTimezones()
        For Each tz As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            ' Values are time zone ids, the same form as UserSettings.GetTimezone().Id used for
            ' new users.
            lstTimezone.Items.Add(New ListItem(tz.DisplayName, tz.Id))
        Next
    End Sub
End Class
