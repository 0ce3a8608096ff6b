' Runs the user search page. A grid is bound through a data source, and the search form's values
' are kept in session so they outlive the page and can feed the CSV export handler. On the first
' load the page fills the group and status lists, restores any earlier search from session,
' adjusts the grid columns for the chosen status, and binds the grid. The Search button saves the
' form to session and rebinds. The Export button saves the form and redirects to the export
' handler, which reads the same session keys. The Display functions HTML-encode user values for
' the grid's templates.
Imports System.Web.UI.WebControls
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.DataObjects
Imports Microsoft.Security.Application
Imports Cybevex.QAWizard

Partial Public Class Users
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The permission check comes before any other work on the page.
        CType(Master, ManageMaster).ConfirmAccess(Permissions.User)
        CType(Master, ManageMaster).SetPageContext(PageContexts.Users, "")
        Dim usernameText As String = General.GetUsernameText()

        'We set the focus to the Username textbox element on the page if there's no postback.
        'We then set the Default Button Click Event of the Search Users button.
        Page.SetFocus(txtUserName)
        ' Pressing Enter in any search field triggers the Search button.
        Form.DefaultButton = btnSearch.UniqueID

        'As the browser (IE & Chrome) has a autofill functionality for text field controls.
        'This will disable the autofill for certain text box controls
        txtUserName.Attributes.Add("autocomplete", "off")
        txtFirstName.Attributes.Add("autocomplete", "off")
        txtLastName.Attributes.Add("autocomplete", "off")

        litUserName.Text = usernameText
        ' The sync button is shown only when the active identity extension implements
        ' IDirectorySync; btnSync_Click depends on this to make its cast valid.
        btnSync.Visible = TypeOf Cybevex.ExtensionService.ExtensionService.ActiveIdentityExtension() Is Extension.IdentityExtension.IDirectorySync

        ' These headers are set on every load, and SetUserColumns may then replace them for the
        ' anonymous-users view.
        grdUsers.Columns(0).HeaderText = usernameText
        grdUsers.Columns(1).HeaderText = Resources.Strings.FirstName

        ' The order matters: the lists must be filled before RememberSearchOptions can select
        ' saved values in them, and the columns must be set before the grid binds.
        If Not Page.IsPostBack Then
            BindUserGroups()
            BindShowActive()
            RememberSearchOptions()
            SetUserColumns()
            BindUsers()
        End If
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        SetUserColumns()

        StoreSearchOptions()
        BindUsers()
    End Sub

    Private Sub SetUserColumns()
        ' Value 3 is the AnonymousUsers option added in BindShowActive; for it, the first two
        ' columns show email and full name and columns 2 and 3 are hidden.
        If lstShowActive.SelectedItem.Value = 3 Then
            grdUsers.Columns(0).HeaderText = Resources.Strings.Email
            grdUsers.Columns(1).HeaderText = Resources.Strings.Name
            grdUsers.Columns(2).Visible = False
            grdUsers.Columns(3).Visible = False
        Else
            grdUsers.Columns(0).HeaderText = General.GetUsernameText()
            grdUsers.Columns(1).HeaderText = Resources.Strings.FirstName
            grdUsers.Columns(2).Visible = True
            grdUsers.Columns(3).Visible = True
        End If
    End Sub

#Region "Private Methods"

    Private Sub BindUserGroups()
        Dim groups As GroupCollection = GroupController.GetGroups(UserSettings.BusinessUnit)
        For Each objUsergroup As Group In groups
            ' Localises system group names on the collection's objects before they are bound, so
            ' the dropdown shows the translated text.
            If objUsergroup.IsSystemGroup Then objUsergroup.Name = General.LocaliseGroupName(objUsergroup.Name)
        Next

        lstUserGroup.Items.Clear()
        lstUserGroup.DataTextField = "Name"
        lstUserGroup.DataValueField = "GroupID"
        lstUserGroup.DataSource = groups
        lstUserGroup.DataBind()
        ' All (0) and None (-1) are inserted after binding so they sit above the real groups; the
        ' export handler converts this value with CInt, so every value must be an integer.
        lstUserGroup.Items.Insert(0, New ListItem(Resources.Strings.All, "0"))
        lstUserGroup.Items.Insert(1, New ListItem(Resources.Strings.None, "-1"))
    End Sub

    Private Sub BindShowActive()
        lstShowActive.Items.Clear()
        ' Values 0 to 3 are saved in session as ShowActiveUsers and passed as an integer to the
        ' export query.
        lstShowActive.Items.Add(New ListItem(Resources.Strings.AllUsers, CStr(0)))
        lstShowActive.Items.Add(New ListItem(Resources.Strings.ActiveUsersOnly, CStr(1)))
        lstShowActive.Items.Add(New ListItem(Resources.Strings.InactiveUsersOnly, CStr(2)))
        lstShowActive.Items.Add(New ListItem(Resources.Strings.AnonymousUsers, CStr(3)))
    End Sub

    Private Sub RememberSearchOptions()
        'refresh UserGroups if changed
        If Session("UGroup") <> "" AndAlso lstUserGroup.Items.FindByValue(CStr(Session("UGroup"))) IsNot Nothing Then
            lstUserGroup.SelectedValue = CStr(Session("UGroup"))
        End If

        'refresh Usernames if changed
        If Session("PUserName") <> "" Then
            txtUserName.Text = CStr(Session("PUserName"))
        End If

        'refresh ShowActive if changed
        If Session("ShowActiveUsers") <> "" AndAlso lstShowActive.Items.FindByValue(CStr(Session("ShowActiveUsers"))) IsNot Nothing Then
            lstShowActive.SelectedValue = CStr(Session("ShowActiveUsers"))
        End If

        'refresh FirstNames if changed
        If Session("FirstName") <> "" Then
            txtFirstName.Text = CStr(Session("FirstName"))
        End If

        'refresh LastNames if changed
        If Session("LastName") <> "" Then
            txtLastName.Text = CStr(Session("LastName"))
        End If
    End Sub

    Private Sub BindUsers()
        ' Sets the business unit on the data source before rebinding, so the grid lists only users
        ' of the current unit.
        odsUsers.SelectParameters("BusinessUnitGuid").DefaultValue = UserSettings.BusinessUnit.ToString
        grdUsers.DataBind()
    End Sub
#End Region

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.Click
        Response.Redirect("UserEdit.aspx")
    End Sub

    Public Function DisplayRoles(ByVal user As Cybevex.Model.User) As String
        Return Encoder.HtmlEncode(Cybevex.DataObjects.UserRoles.CombineDisplayText(user.UserGuid))
    End Function

    Public Function DisplayUserName(ByVal user As Cybevex.Model.User) As String
        Dim userName As String
        If user.IsDisabled Then
            ' Disabled users are shown struck through; the username is encoded but the span markup
            ' is not.
            userName = "<span style=""text-decoration: line-through;"">" & Encoder.HtmlEncode(user.Username) & "</span>"
        ElseIf user.IsTemporaryUser Then
            'For temp users, the Email address populates the Username column.
            If Not String.IsNullOrEmpty(user.AddressDetails.Email) Then
                ' The disabled check runs first, so a disabled temporary user still shows its
                ' username; an enabled temporary user shows its email if it has one.
                userName = Encoder.HtmlEncode(user.AddressDetails.Email)
            Else
                userName = Encoder.HtmlEncode(user.Username)
            End If
        Else
            userName = Encoder.HtmlEncode(user.Username)
        End If
        Return userName
    End Function

    Public Function DisplayFirstName(ByVal user As Cybevex.Model.User) As String
        Dim displayFullName As String
        If user.IsTemporaryUser Then
            ' Temporary users show their full name here, which matches the Name header used by the
            ' anonymous view.
            displayFullName = Encoder.HtmlEncode(user.AddressDetails.FullName)
        Else
            displayFullName = Encoder.HtmlEncode(user.AddressDetails.FirstName)
        End If
        Return displayFullName
    End Function

    Private Sub StoreSearchOptions()
        ' These keys must match the ones read by RememberSearchOptions and by the export handler.
        Session("UGroup") = lstUserGroup.SelectedValue
        Session("PUserName") = txtUserName.Text
        Session("ShowActiveUsers") = lstShowActive.SelectedValue
        Session("FirstName") = txtFirstName.Text
        Session("LastName") = txtLastName.Text
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        ' Saving first means the export uses the values currently on the form, even if Search was
        ' never clicked.
        StoreSearchOptions()
        ' The trailing /Users.csv is path info after the handler, which gives the browser a file
        ' name for the download.
        Response.Redirect("UserExport.ashx/Users.csv")
    End Sub

    Private Sub btnSync_Click(sender As Object, e As EventArgs) Handles btnSync.Click
        ' The cast holds because the button is visible only when the extension implements
        ' IDirectorySync.
        CType(Cybevex.ExtensionService.ExtensionService.ActiveIdentityExtension(), Extension.IdentityExtension.IDirectorySync).Start(UserSettings.BusinessUnit)
    End Sub
End Class
