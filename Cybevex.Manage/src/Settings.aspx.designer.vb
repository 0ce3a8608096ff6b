Partial Public Class Settings
    Inherits BasePage

    Public Sub New()
    End Sub

    '''<summary>
    '''btnSave control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnConnectorSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnConnectorSettings As Global.System.Web.UI.WebControls.Button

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
    '''tabGeneral control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabGeneral As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabDefaults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabDefaults As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabSAML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabSAML As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabUserProfileMapping control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabUserProfileMapping As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabSecurity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabSecurity As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabRetention control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabRetention As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabSkinSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabSkinSettings As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tabDocuSign control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabDocuSign As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''pageGeneral control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageGeneral As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trManageUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trManageUrl As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblManageUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblManageUrl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtManageUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtManageUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trProduceUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProduceUrl As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblProduceUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProduceUrl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtProduceUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProduceUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblApprovals control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblApprovals As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkApprovals control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkApprovals As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trTempDocFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trTempDocFolder As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblTempDocFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTempDocFolder As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtTempDocFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTempDocFolder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valTempDocFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valTempDocFolder As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lblFromEmailAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFromEmailAddress As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFromEmailAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFromEmailAddress As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valFromEmailAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valFromEmailAddress As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''trUsernameText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trUsernameText As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblUsernameText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUsernameText As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtUsernameText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtUsernameText As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trSystemName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trSystemName As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblSystemName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSystemName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSystemNameHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSystemNameHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtSystemName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSystemName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblBrowserTabName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblBrowserTabName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblBrowserTabNameHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblBrowserTabNameHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtBrowserTabName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBrowserTabName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trGenDocStamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trGenDocStamp As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblGenDocStamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGenDocStamp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGenDocStampHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGenDocStampHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtGenDocStamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtGenDocStamp As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trGoogleAnalytics control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trGoogleAnalytics As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblGoogleAnalytics control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGoogleAnalytics As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtGoogleAnalytics control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtGoogleAnalytics As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trEnableAuditing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trEnableAuditing As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblEnableAuditing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEnableAuditing As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkEnableAuditing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEnableAuditing As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trLogActions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trLogActions As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblLogActions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLogActions As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkLogActions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkLogActions As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trShowOptional control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trShowOptional As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblShowOptional control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblShowOptional As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkShowOptional control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowOptional As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trShowProfilePage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trShowProfilePage As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblShowProfilePage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblShowProfilePage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkShowProfilePage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowProfilePage As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trTransactionEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trTransactionEmail As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblTransactionEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTransactionEmail As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtTransactionEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTransactionEmail As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trRequireEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trRequireEula As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblRequireEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRequireEula As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkRequireEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkRequireEula As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trEula As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEula As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEula As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trResetEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trResetEula As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblResetEula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblResetEula As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnResetEulaAcceptance control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnResetEulaAcceptance As Global.System.Web.UI.WebControls.Button
End Class
