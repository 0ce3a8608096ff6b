Option Strict On
Option Explicit On


Partial Public Class ManageMaster

    '''<summary>
    '''BaseStyleSheet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BaseStyleSheet As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''StyleSheet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StyleSheet As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''lnkStylesRtl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkStylesRtl As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''BreadCrumbs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BreadCrumbs As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ProduceMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ProduceMenu As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ProduceLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ProduceLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''WebDesignMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebDesignMenu As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''WebDesignLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebDesignLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''LogoutMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LogoutMenu As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkSignOut control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSignOut As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ProjectsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ProjectsLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''FoldersLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FoldersLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ContentLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContentLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''DatasourcesLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DatasourcesLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''CustomFieldLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CustomFieldLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''CategoryLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CategoryLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''UsersDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UsersDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''UsersLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UsersLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''GroupsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GroupsLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''RolesLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RolesLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''AdministrationDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AdministrationDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ConsoleLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ConsoleLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''WorkflowLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WorkflowLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''LicenseLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LicenseLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''SettingsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SettingsLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''litVersionNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litVersionNumber As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''LicenceExpiryInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LicenceExpiryInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Content As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
