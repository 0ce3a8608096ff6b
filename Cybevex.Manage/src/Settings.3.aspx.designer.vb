Partial Public Class Settings
    Inherits BasePage

    '''<summary>
    '''txtFieldToGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToGroups As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPrefix control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPrefix As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPrefix control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPrefix As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToJobTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToJobTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToJobTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToJobTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToFirstName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToFirstName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToFirstName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToFirstName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToOrganisation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToOrganisation As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToOrganisation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToOrganisation As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToLastName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToLastName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToLastName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToLastName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPhoneNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPhoneNumber As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPhoneNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPhoneNumber As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFullName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFullName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToFullName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToFullName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToFaxNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToFaxNumber As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToFaxNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToFaxNumber As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToEmail As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToEmail As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToSAddress1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToSAddress1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToSAddress1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToSAddress1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPAddress1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPAddress1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPAddress1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPAddress1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToSAddress2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToSAddress2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToSAddress2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToSAddress2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPAddress2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPAddress2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPAddress2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPAddress2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToSSuburb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToSSuburb As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToSSuburb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToSSuburb As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPSuburb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPSuburb As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPSuburb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPSuburb As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToSState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToSState As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToSState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToSState As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPState As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPState As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToSPostal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToSPostal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToSPostal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToSPostal As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPPostal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPPostal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPPostal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPPostal As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToSCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToSCountry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToSCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToSCountry As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToPCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToPCountry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToPCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToPCountry As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''litRegionalOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litRegionalOptions As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblFieldToCulture control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToCulture As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToCulture control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToCulture As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToLanguage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToLanguage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToLanguage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToLanguage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblFieldToTimezome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFieldToTimezome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFieldToTimeZone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFieldToTimeZone As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''rptUserCustFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptUserCustFields As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pageSecurity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pageSecurity As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblMinPasswordLength control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMinPasswordLength As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkMinPasswordLength control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMinPasswordLength As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblMinPasswordLengthDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMinPasswordLengthDescription As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtMinPasswordLength control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMinPasswordLength As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ValMinimumPasswordLength control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ValMinimumPasswordLength As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lblInvalidPasswordAttempts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInvalidPasswordAttempts As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkInvalidPasswordAttempts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkInvalidPasswordAttempts As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblInvalidPasswordAttemptsDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInvalidPasswordAttemptsDescription As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtInvalidPasswordAttempts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtInvalidPasswordAttempts As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ValInvalidPasswordAttempts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ValInvalidPasswordAttempts As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lblPasswordHistoryCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPasswordHistoryCount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkPasswordHistoryCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkPasswordHistoryCount As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblPasswordHistoryCountDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPasswordHistoryCountDescription As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtPasswordHistoryCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPasswordHistoryCount As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ValPasswordHistoryCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ValPasswordHistoryCount As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lblMaximumPasswordAge control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaximumPasswordAge As Global.System.Web.UI.WebControls.Label
End Class
