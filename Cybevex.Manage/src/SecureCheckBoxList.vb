Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A CheckBoxList for names users typed (groups, roles, permissions): each item's text is
''' HTML-encoded when it is written out, which a plain CheckBoxList does not do.
''' </summary>
Public Class SecureCheckBoxList
    Inherits CheckBoxList

    Protected Overrides Sub RenderItem(itemType As ListItemType, repeatIndex As Integer, repeatInfo As RepeatInfo, writer As HtmlTextWriter)
        Dim item As ListItem = Items(repeatIndex)
        Dim text As String = item.Text
        item.Text = HttpUtility.HtmlEncode(text)
        Try
            MyBase.RenderItem(itemType, repeatIndex, repeatInfo, writer)
        Finally
            item.Text = text
        End Try
    End Sub
End Class
