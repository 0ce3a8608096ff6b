' Shows one link for each kind of content item. Each link opens ContentItemEdit.aspx for the
' folder in the FolderGuid query value and passes a numeric type code. A cancel button returns to
' the content library at that same folder.
Imports System.Web
Imports System.Web.UI

Partial Public Class ContentItemNew
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).SetPageContext(PageContexts.ContentItemNew, "")

        lnkAttachment.Text = Resources.Strings.Attachment
        lnkAttachment.NavigateUrl = "ContentItemEdit.aspx?folder=" + Request.QueryString("FolderGuid") + "&type=" + CStr(4)

        lnkDocumentFragment.Text = Resources.Strings.DocumentFragment
        lnkDocumentFragment.NavigateUrl = "ContentItemEdit.aspx?folder=" + Request.QueryString("FolderGuid") + "&type=" + CStr(3)

        lnkImage.Text = Resources.Strings.Image
        lnkImage.NavigateUrl = "ContentItemEdit.aspx?folder=" + Request.QueryString("FolderGuid") + "&type=" + CStr(1)

        lnkTextItem.Text = Resources.Strings.Text
        lnkTextItem.NavigateUrl = "ContentItemEdit.aspx?folder=" + Request.QueryString("FolderGuid") + "&type=" + CStr(2)
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' Encodes the folder value so that it stays a single query parameter.
        Response.Redirect("ContentLibrary.aspx?FolderGuid=" + HttpUtility.UrlEncode(Request.QueryString("FolderGuid")))
    End Sub
End Class
