<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Settings" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="SkinSettings" Src="~/SkinSettings.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<div id="pageDefaults" runat="server"></div>
<asp:Label ID="lblDefaultCulture" runat="server" />
<asp:DropDownList ID="lstDefaultCulture" runat="server" />
<asp:Label ID="lblDefaultLanguage" runat="server" />
<asp:DropDownList ID="lstDefaultLanguage" runat="server" />
<asp:Label ID="lblDefaultTimezone" runat="server" />
<asp:DropDownList ID="lstDefaultTimezone" runat="server" />
<asp:Label ID="lblPdfDefault" runat="server" />
<asp:RadioButton ID="rdoPdfDefault" runat="server" />
<asp:RadioButton ID="rdoPdfA" runat="server" />
<asp:Label ID="lblEmbedFonts" runat="server" />
<asp:CheckBox ID="chkEmbedFonts" runat="server" />
<asp:Label ID="lblDocxDefault" runat="server" />
<asp:RadioButton ID="rdoDocxDefault" runat="server" />
<asp:RadioButton ID="rdoDocx2010" runat="server" />
<table><tr id="trLogInteractionDefault" runat="server"></tr></table>
<asp:Label ID="lblLogInteractionDefault" runat="server" />
<asp:CheckBox ID="chkLogInteractionDefault" runat="server" />
<div id="pageSAML" runat="server"></div>
<asp:Label ID="lblSaml2" runat="server" />
<asp:CheckBox ID="chkSaml" runat="server" />
<asp:Panel ID="pnlSaml" runat="server" />
<asp:Label ID="lblCreateUsers" runat="server" />
<asp:CheckBox ID="chkCreateUsers" runat="server" />
<asp:Label ID="lblIssuer" runat="server" />
<asp:TextBox ID="txtIssuer" runat="server" />
<asp:Label ID="lblManageEntityId" runat="server" />
<asp:TextBox ID="txtManageEntityId" runat="server" />
<asp:Label ID="lblProduceEntityId" runat="server" />
<asp:TextBox ID="txtProduceEntityId" runat="server" />
<asp:Label ID="lblLoginUrl" runat="server" />
<asp:TextBox ID="txtLoginUrl" runat="server" />
<asp:Label ID="lblLogoutUrl" runat="server" />
<asp:TextBox ID="txtLogoutUrl" runat="server" />
<asp:RadioButton ID="chkCertificateThumbprint" runat="server" />
<asp:RadioButton ID="chkCertificateUpload" runat="server" />
<asp:Label ID="lblThumbprint" runat="server" />
<asp:TextBox ID="txtCertThumbprint" runat="server" />
<div id="lblCertDetails" runat="server"></div>
<asp:Literal ID="litCertDetails" runat="server" />
<asp:FileUpload ID="filCertificate" runat="server" />
<asp:RadioButton ID="chkSpCertificateThumbprint" runat="server" />
<asp:RadioButton ID="chkSpCertificateUpload" runat="server" />
<asp:Label ID="lblSpThumbprint" runat="server" />
<asp:TextBox ID="txtSpCertThumbprint" runat="server" />
<div id="lblSpCertDetails" runat="server"></div>
<asp:Literal ID="litSpCertDetails" runat="server" />
<asp:FileUpload ID="filSpCertificate" runat="server" />
<asp:Label ID="lblSamlLog" runat="server" />
<asp:CheckBox ID="chkSamlLog" runat="server" />
<asp:Label ID="lblLastFailedSamlLogin" runat="server" />
<asp:Label ID="lblLastSamlError" runat="server" />
<div id="pageDocuSign" runat="server"></div>
<asp:Label ID="lblProductionEnvironment" runat="server" />
<asp:CheckBox ID="chkProductionEnvironment" runat="server" />
<asp:Label ID="lblAdminAPIUsername" runat="server" />
<asp:TextBox ID="txtAdminAPIUsername" runat="server" />
<asp:Label ID="lblIntegratorKey" runat="server" />
<asp:TextBox ID="txtIntegratorKey" runat="server" />
<asp:Label ID="lblRSAPrivateKey" runat="server" />
<div id="lblRSAPrivateKeyDetails" runat="server"></div>
<asp:Literal ID="litRSAPrivateKeyDetails" runat="server" />
<asp:FileUpload ID="filRSAPrivateKey" runat="server" />
<asp:Label ID="lblEmbeddedSigningReturnUrl" runat="server" />
<asp:TextBox ID="txtEmbeddedSigningReturnUrl" runat="server" />
<asp:Label ID="lblLogMode" runat="server" />
<asp:CheckBox ID="chkLogMode" runat="server" />
<div id="pageUserProfileMapping" runat="server"></div>
<asp:Label ID="lblAccountUsername" runat="server" />
<asp:TextBox ID="txtFieldToUsername" runat="server" />
<asp:Label ID="lblFieldToGroups" runat="server" />
<asp:TextBox ID="txtFieldToGroups" runat="server" />
<asp:Label ID="lblFieldToPrefix" runat="server" />
<asp:TextBox ID="txtFieldToPrefix" runat="server" />
<asp:Label ID="lblFieldToJobTitle" runat="server" />
<asp:TextBox ID="txtFieldToJobTitle" runat="server" />
<asp:Label ID="lblFieldToFirstName" runat="server" />
<asp:TextBox ID="txtFieldToFirstName" runat="server" />
<asp:Label ID="lblFieldToOrganisation" runat="server" />
<asp:TextBox ID="txtFieldToOrganisation" runat="server" />
<asp:Label ID="lblFieldToLastName" runat="server" />
<asp:TextBox ID="txtFieldToLastName" runat="server" />
<asp:Label ID="lblFieldToPhoneNumber" runat="server" />
<asp:TextBox ID="txtFieldToPhoneNumber" runat="server" />
<asp:Label ID="lblFullName" runat="server" />
<asp:TextBox ID="txtFieldToFullName" runat="server" />
<asp:Label ID="lblFieldToFaxNumber" runat="server" />
<asp:TextBox ID="txtFieldToFaxNumber" runat="server" />
<asp:Label ID="lblFieldToEmail" runat="server" />
<asp:TextBox ID="txtFieldToEmail" runat="server" />
<asp:Label ID="lblFieldToSAddress1" runat="server" />
<asp:TextBox ID="txtFieldToSAddress1" runat="server" />
<asp:Label ID="lblFieldToPAddress1" runat="server" />
<asp:TextBox ID="txtFieldToPAddress1" runat="server" />
<asp:Label ID="lblFieldToSAddress2" runat="server" />
<asp:TextBox ID="txtFieldToSAddress2" runat="server" />
<asp:Label ID="lblFieldToPAddress2" runat="server" />
<asp:TextBox ID="txtFieldToPAddress2" runat="server" />
<asp:Label ID="lblFieldToSSuburb" runat="server" />
<asp:TextBox ID="txtFieldToSSuburb" runat="server" />
<asp:Label ID="lblFieldToPSuburb" runat="server" />
<asp:TextBox ID="txtFieldToPSuburb" runat="server" />
<asp:Label ID="lblFieldToSState" runat="server" />
<asp:TextBox ID="txtFieldToSState" runat="server" />
<asp:Label ID="lblFieldToPState" runat="server" />
<asp:TextBox ID="txtFieldToPState" runat="server" />
<asp:Label ID="lblFieldToSPostal" runat="server" />
<asp:TextBox ID="txtFieldToSPostal" runat="server" />
<asp:Label ID="lblFieldToPPostal" runat="server" />
<asp:TextBox ID="txtFieldToPPostal" runat="server" />
<asp:Label ID="lblFieldToSCountry" runat="server" />
<asp:TextBox ID="txtFieldToSCountry" runat="server" />
<asp:Label ID="lblFieldToPCountry" runat="server" />
<asp:TextBox ID="txtFieldToPCountry" runat="server" />
<asp:Literal ID="litRegionalOptions" runat="server" />
<asp:Label ID="lblFieldToCulture" runat="server" />
<asp:TextBox ID="txtFieldToCulture" runat="server" />
<asp:Label ID="lblFieldToLanguage" runat="server" />
<asp:TextBox ID="txtFieldToLanguage" runat="server" />
<asp:Label ID="lblFieldToTimezome" runat="server" />
<asp:TextBox ID="txtFieldToTimeZone" runat="server" />
<asp:Repeater ID="rptUserCustFields" runat="server"><ItemTemplate><div><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %> <asp:TextBox ID="txtCustUserFieldVal" runat="server" /></div></ItemTemplate></asp:Repeater>
<div id="pageSecurity" runat="server"></div>
<asp:Label ID="lblMinPasswordLength" runat="server" />
<asp:CheckBox ID="chkMinPasswordLength" runat="server" />
<asp:Label ID="lblMinPasswordLengthDescription" runat="server" />
<asp:TextBox ID="txtMinPasswordLength" runat="server" />
<asp:CustomValidator ID="ValMinimumPasswordLength" runat="server" />
<asp:Label ID="lblInvalidPasswordAttempts" runat="server" />
<asp:CheckBox ID="chkInvalidPasswordAttempts" runat="server" />
<asp:Label ID="lblInvalidPasswordAttemptsDescription" runat="server" />
<asp:TextBox ID="txtInvalidPasswordAttempts" runat="server" />
<asp:CustomValidator ID="ValInvalidPasswordAttempts" runat="server" />
<asp:Label ID="lblPasswordHistoryCount" runat="server" />
<asp:CheckBox ID="chkPasswordHistoryCount" runat="server" />
<asp:Label ID="lblPasswordHistoryCountDescription" runat="server" />
<asp:TextBox ID="txtPasswordHistoryCount" runat="server" />
<asp:CustomValidator ID="ValPasswordHistoryCount" runat="server" />
<asp:Label ID="lblMaximumPasswordAge" runat="server" />
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnConnectorSettings" runat="server" />
<div id="msg" runat="server"></div>
<asp:HiddenField ID="hidTabPage" runat="server" />
<asp:HiddenField ID="hidTab" runat="server" />
<div id="tabGeneral" runat="server"></div>
<div id="tabDefaults" runat="server"></div>
<div id="tabSAML" runat="server"></div>
<div id="tabUserProfileMapping" runat="server"></div>
<div id="tabSecurity" runat="server"></div>
<div id="tabRetention" runat="server"></div>
<div id="tabSkinSettings" runat="server"></div>
<div id="tabDocuSign" runat="server"></div>
<div id="pageGeneral" runat="server"></div>
<table><tr id="trManageUrl" runat="server"></tr></table>
<asp:Label ID="lblManageUrl" runat="server" />
<asp:TextBox ID="txtManageUrl" runat="server" />
<table><tr id="trProduceUrl" runat="server"></tr></table>
<asp:Label ID="lblProduceUrl" runat="server" />
<asp:TextBox ID="txtProduceUrl" runat="server" />
<asp:Label ID="lblApprovals" runat="server" />
<asp:CheckBox ID="chkApprovals" runat="server" />
<table><tr id="trTempDocFolder" runat="server"></tr></table>
<asp:Label ID="lblTempDocFolder" runat="server" />
<asp:TextBox ID="txtTempDocFolder" runat="server" />
<asp:CustomValidator ID="valTempDocFolder" runat="server" OnServerValidate="ValidateTempDocFolder" />
<asp:Label ID="lblFromEmailAddress" runat="server" />
<asp:TextBox ID="txtFromEmailAddress" runat="server" />
<asp:RequiredFieldValidator ID="valFromEmailAddress" runat="server" ControlToValidate="txtFromEmailAddress" />
<table><tr id="trUsernameText" runat="server"></tr></table>
<asp:Label ID="lblUsernameText" runat="server" />
<asp:TextBox ID="txtUsernameText" runat="server" />
<table><tr id="trSystemName" runat="server"></tr></table>
<asp:Label ID="lblSystemName" runat="server" />
<asp:Label ID="lblSystemNameHelp" runat="server" />
<asp:TextBox ID="txtSystemName" runat="server" />
<asp:Label ID="lblBrowserTabName" runat="server" />
<asp:Label ID="lblBrowserTabNameHelp" runat="server" />
<asp:TextBox ID="txtBrowserTabName" runat="server" />
<table><tr id="trGenDocStamp" runat="server"></tr></table>
<asp:Label ID="lblGenDocStamp" runat="server" />
<asp:Label ID="lblGenDocStampHelp" runat="server" />
<asp:TextBox ID="txtGenDocStamp" runat="server" />
<table><tr id="trGoogleAnalytics" runat="server"></tr></table>
<asp:Label ID="lblGoogleAnalytics" runat="server" />
<asp:TextBox ID="txtGoogleAnalytics" runat="server" />
<table><tr id="trEnableAuditing" runat="server"></tr></table>
<asp:Label ID="lblEnableAuditing" runat="server" />
<asp:CheckBox ID="chkEnableAuditing" runat="server" />
<table><tr id="trLogActions" runat="server"></tr></table>
<asp:Label ID="lblLogActions" runat="server" />
<asp:CheckBox ID="chkLogActions" runat="server" />
<table><tr id="trShowOptional" runat="server"></tr></table>
<asp:Label ID="lblShowOptional" runat="server" />
<asp:CheckBox ID="chkShowOptional" runat="server" />
<table><tr id="trShowProfilePage" runat="server"></tr></table>
<asp:Label ID="lblShowProfilePage" runat="server" />
<asp:CheckBox ID="chkShowProfilePage" runat="server" />
<table><tr id="trTransactionEmail" runat="server"></tr></table>
<asp:Label ID="lblTransactionEmail" runat="server" />
<asp:TextBox ID="txtTransactionEmail" runat="server" />
<table><tr id="trRequireEula" runat="server"></tr></table>
<asp:Label ID="lblRequireEula" runat="server" />
<asp:CheckBox ID="chkRequireEula" runat="server" />
<table><tr id="trEula" runat="server"></tr></table>
<asp:Label ID="lblEula" runat="server" />
<asp:TextBox ID="txtEula" runat="server" />
<table><tr id="trResetEula" runat="server"></tr></table>
<asp:Label ID="lblResetEula" runat="server" />
<asp:Button ID="btnResetEulaAcceptance" runat="server" />
<asp:CheckBox ID="chkMaximumPasswordAge" runat="server" />
<asp:Label ID="lblMaximumPasswordAgeDescription" runat="server" />
<asp:TextBox ID="txtMaximumPasswordAge" runat="server" />
<asp:CustomValidator ID="ValMaximumPasswordAge" runat="server" />
<asp:Label ID="lblComplexPasswords" runat="server" />
<asp:CheckBox ID="chkComplexPasswords" runat="server" />
<asp:Label ID="lblComplexPasswordsDescription" runat="server" />
<asp:Label ID="lblDisallowCommonPwds" runat="server" />
<asp:CheckBox ID="chkDisallowCommonPwds" runat="server" />
<asp:Label ID="lblDisallowCommonPwdsDescription" runat="server" />
<asp:Label ID="lblExcelEscape" runat="server" />
<asp:CheckBox ID="chkExcelEscape" runat="server" />
<asp:Label ID="lblSecurityEscapeExcelFormulas" runat="server" />
<table><tr id="trEncryptData" runat="server"></tr></table>
<asp:Label ID="lblEncryptData" runat="server" />
<asp:CheckBox ID="chkEncryptData" runat="server" />
<asp:Label ID="lblEncryptDescription" runat="server" />
<table><tr id="trTimeBetweenLogonAttempts" runat="server"></tr></table>
<asp:Label ID="lblTimeBetweenLogonAttemptsDescription" runat="server" />
<asp:TextBox ID="txtTimeBetweenLogonAttempts" runat="server" />
<asp:CustomValidator ID="valTimeBetweenLogonAttempts" runat="server" />
<div id="lblAppleCertPrintDetails" runat="server"></div>
<asp:Literal ID="litAppleCertPrintDetails" runat="server" />
<asp:FileUpload ID="filAppleUpload" runat="server" />
<asp:TextBox ID="txtAppleCertPassword" runat="server" />
<asp:TextBox ID="txtAndroidKey" runat="server" />
<div id="pageRetention" runat="server"></div>
<asp:Label ID="lblMaxVersions" runat="server" />
<asp:TextBox ID="txtMaxVersions" runat="server" />
<asp:CustomValidator ID="valMaxVersions" runat="server" />
<table><tr id="trCleanupHours" runat="server"></tr></table>
<asp:Label ID="lblCleanupHours" runat="server" />
<asp:TextBox ID="txtCleanupHours" runat="server" />
<asp:CustomValidator ID="valCleanupHours" runat="server" />
<table><tr id="trDownloadableDocNum" runat="server"></tr></table>
<asp:Label ID="lblDownloadableDocNum" runat="server" />
<asp:TextBox ID="txtDownloadableDocNum" runat="server" />
<asp:CustomValidator ID="valDownloadableDocNum" runat="server" />
<table><tr id="trGenerationDays" runat="server"></tr></table>
<asp:Label ID="lblGenerationDays" runat="server" />
<asp:TextBox ID="txtGenerationDays" runat="server" />
<asp:CustomValidator ID="valRetainGenerationDaysNum" runat="server" />
<table><tr id="trAuditDays" runat="server"></tr></table>
<asp:Label ID="lblAuditDays" runat="server" />
<asp:TextBox ID="txtAuditDays" runat="server" />
<asp:CustomValidator ID="valRetainAuditDaysNum" runat="server" />
<asp:Label ID="lblKeepWorkflowHistory" runat="server" />
<asp:CheckBox ID="chkKeepWorkflowHistory" runat="server" />
<table><tr id="trStoreLocationData" runat="server"></tr></table>
<asp:Label ID="lbStoreLocationData" runat="server" />
<asp:Label ID="lblChkStoreLocationDataHelp" runat="server" />
<asp:CheckBox ID="chkStoreLocationData" runat="server" />
<table><tr id="trWorkflowDays" runat="server"></tr></table>
<asp:Label ID="lblWorkflowDays" runat="server" />
<asp:TextBox ID="txtWorkflowDays" runat="server" />
<asp:CustomValidator ID="valRetainWorkflowDaysNum" runat="server" />
<div id="pageSkinSettings" runat="server"></div>
<uc:SkinSettings ID="businessUnitSkin" runat="server" />
</asp:Content>
