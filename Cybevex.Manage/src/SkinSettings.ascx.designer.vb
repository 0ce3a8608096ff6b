Option Strict On
Option Explicit On


Partial Public Class SkinSettings

    '''<summary>
    '''lblLogos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLogos As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''resetUrlCtrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents resetUrlCtrl As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lblSkinLogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSkinLogo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSkinLogoHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSkinLogoHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''spanLogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanLogo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''logoPreviewThumb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents logoPreviewThumb As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''logoPreview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents logoPreview As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''fileLogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fileLogo As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''lblSkinLogoMobile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSkinLogoMobile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSkinLogoMobileHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSkinLogoMobileHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''span1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents span1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''mobilePreview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mobilePreview As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''fileMobile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fileMobile As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''btnRemove control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRemove As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblColorScheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorScheme As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHeaderBackgroundColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderBackgroundColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHeaderBackgroundColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderBackgroundColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''headerBackgroundColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents headerBackgroundColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblPrimaryColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPrimaryColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPrimaryColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPrimaryColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''primaryColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents primaryColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblHeaderFontColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderFontColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHeaderFontColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderFontColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''headerFontColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents headerFontColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSecondaryColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSecondaryColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSecondaryColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSecondaryColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''secondaryColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents secondaryColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblHeaderLinkColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderLinkColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHeaderLinkColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderLinkColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''headerLinkColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents headerLinkColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblTextLinkColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTextLinkColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblTextLinkColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTextLinkColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''textLinkColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents textLinkColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblHeaderFontHoverColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderFontHoverColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHeaderFontHoverColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeaderFontHoverColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''headerFontHoverColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents headerFontHoverColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblRequiredFieldBackground control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRequiredFieldBackground As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRequiredFieldBackgroundHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRequiredFieldBackgroundHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''RequiredFieldBackground control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequiredFieldBackground As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlMobileColorScheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMobileColorScheme As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblMobileColorScheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMobileColorScheme As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAppBackgroundColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAppBackgroundColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAppBackgroundColorHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAppBackgroundColorHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''appBackgroundColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents appBackgroundColor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlProjectIconColors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlProjectIconColors As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblCircleColors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCircleColors As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCircleColorsHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCircleColorsHelp As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''circleColor1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents circleColor1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''circleColor2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents circleColor2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''circleColor3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents circleColor3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''circleColor4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents circleColor4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblExampleLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExampleLink As Global.System.Web.UI.WebControls.Label
End Class
