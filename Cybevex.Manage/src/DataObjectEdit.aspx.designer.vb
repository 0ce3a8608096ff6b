Partial Public Class DataObjectEdit

    '''<summary>
    '''btnSave control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDelete As Global.Cybevex.Manage.DeleteButton

    '''<summary>
    '''btnBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''msg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents msg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''fieldWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fieldWarning As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''valSchemaFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valSchemaFields As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''valDisplayFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valDisplayFields As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lblObjectType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblObjectType As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstObjectType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstObjectType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valName As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lblDisplayObjectName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDisplayObjectName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtDisplayObjectName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDisplayObjectName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valDisplay As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''trMergeSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trMergeSource As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblMergeSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMergeSource As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkMergeSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMergeSource As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trCache control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trCache As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblAllowCache control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllowCache As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMobileChaceHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMobileChaceHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkAllowCache control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowCache As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trRefreshRate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trRefreshRate As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblCacheRefreshRate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCacheRefreshRate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtRefreshRate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRefreshRate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valCacheDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valCacheDuration As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''trCacheWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trCacheWarning As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblCacheWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCacheWarning As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCacheWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCacheWarning As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valCacheWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valCacheWarning As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lblCacheWarningMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCacheWarningMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCacheWarningMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCacheWarningMessage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trCacheExpiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trCacheExpiry As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblCacheExpiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCacheExpiry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCacheExpiryHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCacheExpiryHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCacheExpiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCacheExpiry As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valVacheExpiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valVacheExpiry As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''trCacheUseAnswerFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trCacheUseAnswerFile As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblCacheUseAnswerFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCacheUseAnswerFile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAnswerFileDataHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAnswerFileDataHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkUseAnswerFileData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUseAnswerFileData As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''tblFilterFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblFilterFields As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''lstAvailableFilterFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstAvailableFilterFields As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''lstFilterFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstFilterFields As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''tblSchemaFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblSchemaFields As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''lstAvailableSchemaFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstAvailableSchemaFields As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''lstSchemaFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstSchemaFields As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''tblDisplayFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblDisplayFields As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''lstAvailableDisplayFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstAvailableDisplayFields As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''lstDisplayFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstDisplayFields As Global.System.Web.UI.HtmlControls.HtmlSelect
End Class
