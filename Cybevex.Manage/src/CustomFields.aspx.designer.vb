Option Strict On
Option Explicit On

Partial Public Class CustomFields

    '''<summary>
    '''btnNew control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnNew As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''msg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents msg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''hidTabPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidTabPage As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hidTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidTab As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''tabResponseMetadata control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabResponseMetadata As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabUser As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabGroup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabGroup As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabContact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabContact As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''pageResponseMetadata control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageResponseMetadata As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''grdResponseMetadata control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdResponseMetadata As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''pageUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageUser As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''grdUserCustomFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdUserCustomFields As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''pageGroup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageGroup As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''grdGroupCustomFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdGroupCustomFields As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''pageContact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageContact As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''grdContactCustomFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdContactCustomFields As Global.System.Web.UI.WebControls.GridView
End Class
