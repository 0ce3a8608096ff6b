' Shows the business unit's custom field definitions in grids for response metadata, users, group
' addresses and, when licensed, contacts. Each load checks Design permission, sets the page
' context and localizes grid headers, but data is fetched and bound only on the first request. The
' public functions turn stored code strings into display text.
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Manage.Resources
Imports Cybevex.Model

Public Class CustomFields
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, postbacks included, before any grid is touched.
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.CustomFields, "")

        'Set language
        grdResponseMetadata.Columns(0).HeaderText = Strings.Title

        grdUserCustomFields.Columns(0).HeaderText = Strings.Title
        grdUserCustomFields.Columns(1).HeaderText = Strings.Type

        grdGroupCustomFields.Columns(0).HeaderText = Strings.Title
        grdGroupCustomFields.Columns(1).HeaderText = Strings.Type

        ' BindDatasources repeats this Contacts license check, so the contact grid is filled only
        ' when its tab is shown.
        If Not LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Contacts) Then
            tabContact.Visible = False
        Else
            grdContactCustomFields.Columns(0).HeaderText = Strings.Title
            grdContactCustomFields.Columns(1).HeaderText = Strings.Type
        End If

        ' Binding only on the first request lets postbacks keep the grids' existing rows instead
        ' of reloading them.
        If Page.IsPostBack = False Then
            BindDatasources()
        End If
    End Sub

    Private Sub BindDatasources()
        ' Only this list is sorted, by Name; the custom field lists keep the order the controller
        ' returns.
        grdResponseMetadata.DataSource = Cybevex.Controller.ResponseMetadataController.GetResponseMetadataFields(UserSettings.BusinessUnit).OrderBy(Function(field) field.Name)
        grdResponseMetadata.DataBind()

        grdUserCustomFields.DataSource = CustomFieldController.GetCustomFields(CustomFieldLocation.User, UserSettings.BusinessUnit)
        grdUserCustomFields.DataBind()

        grdGroupCustomFields.DataSource = CustomFieldController.GetCustomFields(CustomFieldLocation.GroupAddress, UserSettings.BusinessUnit)
        grdGroupCustomFields.DataBind()

        If LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Contacts) Then
            grdContactCustomFields.DataSource = CustomFieldController.GetCustomFields(CustomFieldLocation.AddressBook, UserSettings.BusinessUnit)
            grdContactCustomFields.DataBind()
        End If
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Response.Redirect("CustomFieldEdit.aspx")
    End Sub
    ''' <summary>
    ''' "1" gives the date label, "3" the image label, and any other value, empty included, the text
    ''' label.
    ''' </summary>
    Public Function GetValidationType(validationTypeId As String) As String
        Select Case validationTypeId
            Case "1"
                Return Strings.DateString
            Case "3"
                Return Strings.Image
            Case Else
                Return Strings.Text
        End Select
    End Function
    ''' <summary>
    ''' Date and image fields show no length, so ("1", "50") returns "" while ("2", "50") returns
    ''' "50".
    ''' </summary>
    Public Function GetFieldLength(validationTypeId As String, fieldLength As String) As String
        Select Case validationTypeId
            Case "1", "3"
                Return ""
            Case Else
                Return fieldLength
        End Select
    End Function
    ''' <summary>
    ''' Codes other than "1", "2" or "3" give an empty label rather than an error.
    ''' </summary>
    Public Function GetLocation(location As String) As String
        Select Case location
            Case "1" 'Contact
                Return Strings.Contacts
            Case "2" 'Group
                Return Strings.GroupAddress
            Case "3" 'User
                Return Strings.User
            Case Else
                Return ""
        End Select
    End Function

End Class
