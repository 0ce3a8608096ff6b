Imports System.Web
Imports Cybevex.Common
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model

Public Class CategoryEdit
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.CategoryEdit, "")
        ' The message is hidden on every request, so it shows only when DisplayMessage runs during
        ' this request.
        msg.Visible = False

        valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)

        If Not Page.IsPostBack Then
            ' Saved=1 is added by btnSave_Click's redirect after a successful save.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            End If

            ' An empty ID means a new category is being created, and there is nothing to delete
            ' yet.
            If Request.QueryString("ID") = "" Then
                btnDelete.Visible = False
            End If

            If Not Request.QueryString("ID") = "" Then
                BindCategory()
            End If
        End If
    End Sub

    ''' <summary>
    ''' CInt fails on a non-numeric ID. The returned category's business unit is compared with the
    ''' user's before its name is shown.
    ''' </summary>
    Private Sub BindCategory()
        Dim cat As Category

        cat = CategoryController.GetCategory(CInt(Request.QueryString("ID")), UserSettings.BusinessUnit)
        If cat.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        txtName.Text = cat.Name
    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' An empty ID creates a new category in the user's business unit. Otherwise the existing
        ' one is loaded and its business unit is checked as in BindCategory.
        Dim catID As String = Request.QueryString("ID")
        If Page.IsValid() Then
            Dim cat As Category
            If catID <> "" Then
                cat = CategoryController.GetCategory(CInt(catID), UserSettings.BusinessUnit)
                If cat.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                End If
            Else
                cat = New Category()
                cat.BusinessUnitGuid = UserSettings.BusinessUnit
            End If
            ' The name is captured before it is overwritten, so the audit entry can record a
            ' rename.
            Dim oldCategoryName As String = cat.Name
            cat.Name = txtName.Text.Trim()

            ' The uniqueness check runs against the new, trimmed name. On a clash, a warning is
            ' shown and nothing is saved.
            If Not CategoryController.ConfirmUniqueName(cat) Then
                DisplayMessage(String.Format(Resources.Strings.MsgNameInUse, txtName.Text), True)
                Exit Sub
            End If

            CategoryController.Update(cat)

            ' oldCategoryName is reused as the audit suffix. It is empty for a new category or an
            ' unchanged name. Renaming "A" to "B" gives " | Old Category Name: A".
            oldCategoryName = If(String.IsNullOrEmpty(oldCategoryName) OrElse String.Equals(oldCategoryName, cat.Name), "", $" | Old Category Name: {oldCategoryName}")
            ' The saved category is found again by its name to get its CategoryId, which a newly
            ' created object may not carry. The uniqueness check above is what lets the name
            ' identify a single entry.
            Dim categories As CategoryCollection = CategoryController.GetCategories(UserSettings.BusinessUnit)
            For Each itemCat As Category In categories
                If itemCat.Name = cat.Name Then
                    cat = itemCat
                    Exit For
                End If
            Next
            AuditLogger.LogEvent(If(catID = "", "Create Category", "Edit Category"), $"Category ID: {cat.CategoryId} | Category Name: {cat.Name}{oldCategoryName}")

            ' The redirect reopens the page in edit mode with the confirmation message, so a new
            ' category then has an ID.
            Response.Redirect("CategoryEdit.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(cat.CategoryId.ToString()))
        End If
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("Categories.aspx")
    End Sub

    ''' <summary>
    ''' The warning flag selects the "warningmsg" CSS class. Otherwise "msg" is used.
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

    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Dim cat As Integer = CInt(Request.QueryString("ID"))

        Dim existing As Category = CategoryController.GetCategory(cat, UserSettings.BusinessUnit)
        If existing.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        ' The audit entry uses the name from the text box at postback time, which may differ from
        ' the stored name if it was edited before Delete was clicked.
        CategoryController.Delete(cat)
        AuditLogger.LogEvent("Delete Category", $"Category ID: {cat} | Category Name: {txtName.Text.Trim()}")

        Response.Redirect("Categories.aspx")
    End Sub
End Class
