Option Strict On
Option Explicit On


Partial Public Class Settings
    Inherits BasePage

    '''<summary>
    '''pageDefaults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageDefaults As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblDefaultCulture control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultCulture As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstDefaultCulture control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstDefaultCulture As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblDefaultLanguage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultLanguage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstDefaultLanguage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstDefaultLanguage As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblDefaultTimezone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultTimezone As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstDefaultTimezone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstDefaultTimezone As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblPdfDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPdfDefault As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rdoPdfDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdoPdfDefault As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rdoPdfA control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdoPdfA As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lblEmbedFonts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEmbedFonts As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkEmbedFonts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmbedFonts As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblDocxDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDocxDefault As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rdoDocxDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdoDocxDefault As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rdoDocx2010 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdoDocx2010 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''trLogInteractionDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trLogInteractionDefault As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lblLogInteractionDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLogInteractionDefault As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkLogInteractionDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkLogInteractionDefault As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pageSAML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageSAML As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblSaml2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSaml2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkSaml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSaml As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pnlSaml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSaml As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblCreateUsers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCreateUsers As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkCreateUsers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkCreateUsers As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblIssuer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIssuer As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtIssuer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIssuer As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblManageEntityId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblManageEntityId As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtManageEntityId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtManageEntityId As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblProduceEntityId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProduceEntityId As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtProduceEntityId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProduceEntityId As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblLoginUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLoginUrl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtLoginUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLoginUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblLogoutUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLogoutUrl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtLogoutUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLogoutUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chkCertificateThumbprint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkCertificateThumbprint As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''chkCertificateUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkCertificateUpload As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lblThumbprint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblThumbprint As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCertThumbprint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCertThumbprint As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblCertDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCertDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''litCertDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCertDetails As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''filCertificate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents filCertificate As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''chkSpCertificateThumbprint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSpCertificateThumbprint As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''chkSpCertificateUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSpCertificateUpload As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lblSpThumbprint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSpThumbprint As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtSpCertThumbprint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSpCertThumbprint As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSpCertDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSpCertDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''litSpCertDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSpCertDetails As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''filSpCertificate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents filSpCertificate As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''lblSamlLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSamlLog As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkSamlLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSamlLog As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblLastFailedSamlLogin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLastFailedSamlLogin As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblLastSamlError control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLastSamlError As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pageDocuSign control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageDocuSign As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblProductionEnvironment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProductionEnvironment As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkProductionEnvironment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkProductionEnvironment As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblAdminAPIUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAdminAPIUsername As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtAdminAPIUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAdminAPIUsername As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblIntegratorKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIntegratorKey As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtIntegratorKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIntegratorKey As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblRSAPrivateKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRSAPrivateKey As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRSAPrivateKeyDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRSAPrivateKeyDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''litRSAPrivateKeyDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litRSAPrivateKeyDetails As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''filRSAPrivateKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents filRSAPrivateKey As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''lblEmbeddedSigningReturnUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEmbeddedSigningReturnUrl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtEmbeddedSigningReturnUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmbeddedSigningReturnUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblLogMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLogMode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkLogMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkLogMode As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pageUserProfileMapping control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageUserProfileMapping As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblAccountUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAccountUsername As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToUsername As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToGroups As Global.System.Web.UI.WebControls.Label

End Class
