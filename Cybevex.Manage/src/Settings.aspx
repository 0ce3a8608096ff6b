<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Settings" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="SkinSettings" Src="~/SkinSettings.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<asp:Button ID="btnConnectorSettings" runat="server" Text="<%$ Resources:Strings, ConnectorSettings %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<asp:HiddenField ID="hidTabPage" runat="server" />
<asp:HiddenField ID="hidTab" runat="server" />
<div>
<span id="tabGeneral" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabGeneral', 'pageGeneral'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, General %>" /></a></span>
<span id="tabDefaults" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabDefaults', 'pageDefaults'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, Defaults %>" /></a></span>
<span id="tabSAML" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabSAML', 'pageSAML'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, SingleSignOn %>" /></a></span>
<span id="tabUserProfileMapping" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabUserProfileMapping', 'pageUserProfileMapping'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, UserProfileMapping %>" /></a></span>
<span id="tabSecurity" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabSecurity', 'pageSecurity'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, Security %>" /></a></span>
<span id="tabRetention" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabRetention', 'pageRetention'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, Retention %>" /></a></span>
<span id="tabSkinSettings" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabSkinSettings', 'pageSkinSettings'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, LayoutOpt %>" /></a></span>
<span id="tabDocuSign" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabDocuSign', 'pageDocuSign'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, DocuSign %>" /></a></span>
</div>
<div id="pageGeneral" runat="server" ClientIDMode="Static"><table>
<tr id="trManageUrl" runat="server"><td><asp:Label ID="lblManageUrl" runat="server" AssociatedControlID="txtManageUrl" Text="<%$ Resources:Strings, ManageUrl %>" ToolTip="<%$ Resources:Strings, ManageUrlToolTip %>" /></td><td><asp:TextBox ID="txtManageUrl" runat="server" /></td></tr>
<tr id="trProduceUrl" runat="server"><td><asp:Label ID="lblProduceUrl" runat="server" AssociatedControlID="txtProduceUrl" Text="<%$ Resources:Strings, ProduceUrl %>" ToolTip="<%$ Resources:Strings, ProduceUrlToolTip %>" /></td><td><asp:TextBox ID="txtProduceUrl" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblApprovals" runat="server" AssociatedControlID="chkApprovals" Text="<%$ Resources:Strings, RequireApprovals %>" ToolTip="<%$ Resources:Strings, RequireApprovalsToolTip %>" /></td><td><asp:CheckBox ID="chkApprovals" runat="server" /></td></tr>
<tr id="trTempDocFolder" runat="server"><td><asp:Label ID="lblTempDocFolder" runat="server" AssociatedControlID="txtTempDocFolder" Text="<%$ Resources:Strings, TempDocFolder %>" ToolTip="<%$ Resources:Strings, TempDocFolderToolTip %>" /></td><td><asp:TextBox ID="txtTempDocFolder" runat="server" /> <asp:CustomValidator ID="valTempDocFolder" runat="server" OnServerValidate="ValidateTempDocFolder" ErrorMessage="<%$ Resources:Strings, ValidDirectory %>" /></td></tr>
<tr><td><asp:Label ID="lblFromEmailAddress" runat="server" AssociatedControlID="txtFromEmailAddress" Text="<%$ Resources:Strings, FromEmailAddress %>" ToolTip="<%$ Resources:Strings, FromEmailAddressToolTip %>" /></td><td><asp:TextBox ID="txtFromEmailAddress" runat="server" /> <asp:RequiredFieldValidator ID="valFromEmailAddress" runat="server" ControlToValidate="txtFromEmailAddress" /></td></tr>
<tr id="trUsernameText" runat="server"><td><asp:Label ID="lblUsernameText" runat="server" AssociatedControlID="txtUsernameText" Text="<%$ Resources:Strings, UsernameText %>" ToolTip="<%$ Resources:Strings, UsernameTextToolTip %>" /></td><td><asp:TextBox ID="txtUsernameText" runat="server" /></td></tr>
<tr id="trSystemName" runat="server"><td><asp:Label ID="lblSystemName" runat="server" AssociatedControlID="txtSystemName" Text="<%$ Resources:Strings, SystemName %>" /><br /><asp:Label ID="lblSystemNameHelp" runat="server" /></td><td><asp:TextBox ID="txtSystemName" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblBrowserTabName" runat="server" AssociatedControlID="txtBrowserTabName" /><br /><asp:Label ID="lblBrowserTabNameHelp" runat="server" /></td><td><asp:TextBox ID="txtBrowserTabName" runat="server" /></td></tr>
<tr id="trGenDocStamp" runat="server"><td><asp:Label ID="lblGenDocStamp" runat="server" AssociatedControlID="txtGenDocStamp" Text="<%$ Resources:Strings, GenDocStamp %>" /><br /><asp:Label ID="lblGenDocStampHelp" runat="server" /></td><td><asp:TextBox ID="txtGenDocStamp" runat="server" /></td></tr>
<tr id="trGoogleAnalytics" runat="server"><td><asp:Label ID="lblGoogleAnalytics" runat="server" AssociatedControlID="txtGoogleAnalytics" Text="<%$ Resources:Strings, GoogleAnalytics %>" ToolTip="<%$ Resources:Strings, GoogleAnalyticsToolTip %>" /></td><td><asp:TextBox ID="txtGoogleAnalytics" runat="server" /></td></tr>
<tr id="trEnableAuditing" runat="server"><td><asp:Label ID="lblEnableAuditing" runat="server" AssociatedControlID="chkEnableAuditing" Text="<%$ Resources:Strings, EnableAuditing %>" ToolTip="<%$ Resources:Strings, EnableAuditingToolTip %>" /></td><td><asp:CheckBox ID="chkEnableAuditing" runat="server" /></td></tr>
<tr id="trLogActions" runat="server"><td><asp:Label ID="lblLogActions" runat="server" AssociatedControlID="chkLogActions" Text="<%$ Resources:Strings, LogActions %>" ToolTip="<%$ Resources:Strings, LogActionsTooltip %>" /></td><td><asp:CheckBox ID="chkLogActions" runat="server" /></td></tr>
<tr id="trShowOptional" runat="server"><td><asp:Label ID="lblShowOptional" runat="server" AssociatedControlID="chkShowOptional" Text="<%$ Resources:Strings, ShowOptional %>" ToolTip="<%$ Resources:Strings, ShowOptionalToolTip %>" /></td><td><asp:CheckBox ID="chkShowOptional" runat="server" /></td></tr>
<tr id="trShowProfilePage" runat="server"><td><asp:Label ID="lblShowProfilePage" runat="server" AssociatedControlID="chkShowProfilePage" Text="<%$ Resources:Strings, ShowProfilePage %>" ToolTip="<%$ Resources:Strings, ShowProfilePageToolTip %>" /></td><td><asp:CheckBox ID="chkShowProfilePage" runat="server" /></td></tr>
<tr id="trTransactionEmail" runat="server"><td><asp:Label ID="lblTransactionEmail" runat="server" AssociatedControlID="txtTransactionEmail" Text="<%$ Resources:Strings, TransactionEmail %>" ToolTip="<%$ Resources:Strings, TransactionEmailToolTip %>" /></td><td><asp:TextBox ID="txtTransactionEmail" runat="server" /></td></tr>
<tr id="trRequireEula" runat="server"><td><asp:Label ID="lblRequireEula" runat="server" AssociatedControlID="chkRequireEula" Text="<%$ Resources:Strings, RequireEula %>" ToolTip="<%$ Resources:Strings, RequireEulaToolTip %>" /></td><td><asp:CheckBox ID="chkRequireEula" runat="server" /></td></tr>
<tr id="trEula" runat="server"><td><asp:Label ID="lblEula" runat="server" AssociatedControlID="txtEula" Text="<%$ Resources:Strings, EndUserLicenseAgreement %>" ToolTip="<%$ Resources:Strings, EndUserLicenseAgreementToolTip %>" /></td><td><asp:TextBox ID="txtEula" runat="server" TextMode="MultiLine" /></td></tr>
<tr id="trResetEula" runat="server"><td><asp:Label ID="lblResetEula" runat="server" AssociatedControlID="btnResetEulaAcceptance" Text="<%$ Resources:Strings, ResetEula %>" ToolTip="<%$ Resources:Strings, ResetEulaToolTip %>" /></td><td><asp:Button ID="btnResetEulaAcceptance" runat="server" Text="<%$ Resources:Strings, Reset %>" /></td></tr>
</table></div>
<div id="pageDefaults" runat="server" ClientIDMode="Static"><table>
<tr><td><asp:Label ID="lblDefaultCulture" runat="server" AssociatedControlID="lstDefaultCulture" Text="<%$ Resources:Strings, DefaultCulture %>" /></td><td><asp:DropDownList ID="lstDefaultCulture" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblDefaultLanguage" runat="server" AssociatedControlID="lstDefaultLanguage" Text="<%$ Resources:Strings, DefaultLanguage %>" /></td><td><asp:DropDownList ID="lstDefaultLanguage" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblDefaultTimezone" runat="server" AssociatedControlID="lstDefaultTimezone" Text="<%$ Resources:Strings, DefaultTimezone %>" /></td><td><asp:DropDownList ID="lstDefaultTimezone" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblPdfDefault" runat="server" Text="<%$ Resources:Strings, PdfFormat %>" /></td><td><asp:RadioButton ID="rdoPdfDefault" runat="server" GroupName="PdfFormat" Text="PDF 1.5" /> <asp:RadioButton ID="rdoPdfA" runat="server" GroupName="PdfFormat" Text="PDF/A" /></td></tr>
<tr><td><asp:Label ID="lblEmbedFonts" runat="server" AssociatedControlID="chkEmbedFonts" Text="<%$ Resources:Strings, DefaultPdfEmbedFonts %>" /></td><td><asp:CheckBox ID="chkEmbedFonts" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblDocxDefault" runat="server" Text="<%$ Resources:Strings, DocxDefaultFormat %>" /></td><td><asp:RadioButton ID="rdoDocxDefault" runat="server" GroupName="DocxFormat" Text="2007" /> <asp:RadioButton ID="rdoDocx2010" runat="server" GroupName="DocxFormat" Text="2010" /></td></tr>
<tr id="trLogInteractionDefault" runat="server"><td><asp:Label ID="lblLogInteractionDefault" runat="server" AssociatedControlID="chkLogInteractionDefault" Text="<%$ Resources:Strings, DefaultLogInteraction %>" /></td><td><asp:CheckBox ID="chkLogInteractionDefault" runat="server" /></td></tr>
</table></div>
<div id="pageSAML" runat="server" ClientIDMode="Static"><table>
<tr><td><asp:Label ID="lblSaml2" runat="server" AssociatedControlID="chkSaml" Text="<%$ Resources:Strings, Saml2 %>" /></td><td><asp:CheckBox ID="chkSaml" runat="server" /></td></tr>
</table>
<asp:Panel ID="pnlSaml" runat="server"><table>
<tr><td><asp:Label ID="lblCreateUsers" runat="server" AssociatedControlID="chkCreateUsers" Text="<%$ Resources:Strings, CreateUsers %>" ToolTip="<%$ Resources:Strings, CreateUsersTooltip %>" /></td><td><asp:CheckBox ID="chkCreateUsers" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblIssuer" runat="server" AssociatedControlID="txtIssuer" Text="<%$ Resources:Strings, Issuer %>" /></td><td><asp:TextBox ID="txtIssuer" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblManageEntityId" runat="server" AssociatedControlID="txtManageEntityId" Text="<%$ Resources:Strings, ManageEntityId %>" /></td><td><asp:TextBox ID="txtManageEntityId" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblProduceEntityId" runat="server" AssociatedControlID="txtProduceEntityId" Text="<%$ Resources:Strings, ProduceEntityId %>" /></td><td><asp:TextBox ID="txtProduceEntityId" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblLoginUrl" runat="server" AssociatedControlID="txtLoginUrl" Text="<%$ Resources:Strings, IdentityLoginUrl %>" /></td><td><asp:TextBox ID="txtLoginUrl" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblLogoutUrl" runat="server" AssociatedControlID="txtLogoutUrl" Text="<%$ Resources:Strings, IdentityLogoutUrl %>" /></td><td><asp:TextBox ID="txtLogoutUrl" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Certificate %>" /></td><td><asp:RadioButton ID="chkCertificateThumbprint" runat="server" GroupName="Certificate" Text="<%$ Resources:Strings, CertThumbprint %>" /> <asp:RadioButton ID="chkCertificateUpload" runat="server" GroupName="Certificate" Text="<%$ Resources:Strings, CertUpload %>" /><br /><asp:Label ID="lblThumbprint" runat="server" AssociatedControlID="txtCertThumbprint" Text="<%$ Resources:Strings, Thumbprint %>" /> <asp:TextBox ID="txtCertThumbprint" runat="server" /><div id="lblCertDetails" runat="server"><asp:Literal ID="litCertDetails" runat="server" /></div><asp:FileUpload ID="filCertificate" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, TalrarixCertificate %>" /></td><td><asp:RadioButton ID="chkSpCertificateThumbprint" runat="server" GroupName="SpCertificate" Text="<%$ Resources:Strings, CertThumbprint %>" /> <asp:RadioButton ID="chkSpCertificateUpload" runat="server" GroupName="SpCertificate" Text="<%$ Resources:Strings, CertUpload %>" /><br /><asp:Label ID="lblSpThumbprint" runat="server" AssociatedControlID="txtSpCertThumbprint" Text="<%$ Resources:Strings, Thumbprint %>" /> <asp:TextBox ID="txtSpCertThumbprint" runat="server" /><div id="lblSpCertDetails" runat="server"><asp:Literal ID="litSpCertDetails" runat="server" /></div><asp:FileUpload ID="filSpCertificate" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSamlLog" runat="server" AssociatedControlID="chkSamlLog" Text="<%$ Resources:Strings, LogMode %>" /></td><td><asp:CheckBox ID="chkSamlLog" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblLastFailedSamlLogin" runat="server" Text="<%$ Resources:Strings, LastFailedSamlLogin %>" /></td><td><asp:Label ID="lblLastSamlError" runat="server" /></td></tr>
</table></asp:Panel></div>
<div id="pageUserProfileMapping" runat="server" ClientIDMode="Static"><table>
<tr><td><asp:Label ID="lblAccountUsername" runat="server" AssociatedControlID="txtFieldToUsername" /></td><td><asp:TextBox ID="txtFieldToUsername" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToGroups" runat="server" AssociatedControlID="txtFieldToGroups" Text="<%$ Resources:Strings, Groups %>" /></td><td><asp:TextBox ID="txtFieldToGroups" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPrefix" runat="server" AssociatedControlID="txtFieldToPrefix" Text="<%$ Resources:Strings, Prefix %>" /></td><td><asp:TextBox ID="txtFieldToPrefix" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToJobTitle" runat="server" AssociatedControlID="txtFieldToJobTitle" Text="<%$ Resources:Strings, JobTitle %>" /></td><td><asp:TextBox ID="txtFieldToJobTitle" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToFirstName" runat="server" AssociatedControlID="txtFieldToFirstName" Text="<%$ Resources:Strings, FirstName %>" /></td><td><asp:TextBox ID="txtFieldToFirstName" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToOrganisation" runat="server" AssociatedControlID="txtFieldToOrganisation" Text="<%$ Resources:Strings, Organisation %>" /></td><td><asp:TextBox ID="txtFieldToOrganisation" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToLastName" runat="server" AssociatedControlID="txtFieldToLastName" Text="<%$ Resources:Strings, LastName %>" /></td><td><asp:TextBox ID="txtFieldToLastName" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPhoneNumber" runat="server" AssociatedControlID="txtFieldToPhoneNumber" Text="<%$ Resources:Strings, PhoneNumber %>" /></td><td><asp:TextBox ID="txtFieldToPhoneNumber" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFullName" runat="server" AssociatedControlID="txtFieldToFullName" Text="<%$ Resources:Strings, FullName %>" /></td><td><asp:TextBox ID="txtFieldToFullName" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToFaxNumber" runat="server" AssociatedControlID="txtFieldToFaxNumber" Text="<%$ Resources:Strings, FaxNumber %>" /></td><td><asp:TextBox ID="txtFieldToFaxNumber" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToEmail" runat="server" AssociatedControlID="txtFieldToEmail" Text="<%$ Resources:Strings, Email %>" /></td><td><asp:TextBox ID="txtFieldToEmail" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Literal runat="server" Text="<%$ Resources:Strings, StreetAddress %>" /></td></tr>
<tr><td><asp:Label ID="lblFieldToSAddress1" runat="server" AssociatedControlID="txtFieldToSAddress1" Text="<%$ Resources:Strings, AddressLine1 %>" /></td><td><asp:TextBox ID="txtFieldToSAddress1" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToSAddress2" runat="server" AssociatedControlID="txtFieldToSAddress2" Text="<%$ Resources:Strings, AddressLine2 %>" /></td><td><asp:TextBox ID="txtFieldToSAddress2" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToSSuburb" runat="server" AssociatedControlID="txtFieldToSSuburb" Text="<%$ Resources:Strings, SuburbTownCity %>" /></td><td><asp:TextBox ID="txtFieldToSSuburb" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToSState" runat="server" AssociatedControlID="txtFieldToSState" Text="<%$ Resources:Strings, StateProvinceRegion %>" /></td><td><asp:TextBox ID="txtFieldToSState" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToSPostal" runat="server" AssociatedControlID="txtFieldToSPostal" Text="<%$ Resources:Strings, PostalZipCode %>" /></td><td><asp:TextBox ID="txtFieldToSPostal" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToSCountry" runat="server" AssociatedControlID="txtFieldToSCountry" Text="<%$ Resources:Strings, Country %>" /></td><td><asp:TextBox ID="txtFieldToSCountry" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Literal runat="server" Text="<%$ Resources:Strings, PostalAddress %>" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPAddress1" runat="server" AssociatedControlID="txtFieldToPAddress1" Text="<%$ Resources:Strings, AddressLine1 %>" /></td><td><asp:TextBox ID="txtFieldToPAddress1" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPAddress2" runat="server" AssociatedControlID="txtFieldToPAddress2" Text="<%$ Resources:Strings, AddressLine2 %>" /></td><td><asp:TextBox ID="txtFieldToPAddress2" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPSuburb" runat="server" AssociatedControlID="txtFieldToPSuburb" Text="<%$ Resources:Strings, SuburbTownCity %>" /></td><td><asp:TextBox ID="txtFieldToPSuburb" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPState" runat="server" AssociatedControlID="txtFieldToPState" Text="<%$ Resources:Strings, StateProvinceRegion %>" /></td><td><asp:TextBox ID="txtFieldToPState" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPPostal" runat="server" AssociatedControlID="txtFieldToPPostal" Text="<%$ Resources:Strings, PostalZipCode %>" /></td><td><asp:TextBox ID="txtFieldToPPostal" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToPCountry" runat="server" AssociatedControlID="txtFieldToPCountry" Text="<%$ Resources:Strings, Country %>" /></td><td><asp:TextBox ID="txtFieldToPCountry" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Literal ID="litRegionalOptions" runat="server" Text="<%$ Resources:Strings, RegionalOptions %>" /></td></tr>
<tr><td><asp:Label ID="lblFieldToCulture" runat="server" AssociatedControlID="txtFieldToCulture" Text="<%$ Resources:Strings, DefaultCulture %>" /></td><td><asp:TextBox ID="txtFieldToCulture" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToLanguage" runat="server" AssociatedControlID="txtFieldToLanguage" Text="<%$ Resources:Strings, Language %>" /></td><td><asp:TextBox ID="txtFieldToLanguage" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFieldToTimezome" runat="server" AssociatedControlID="txtFieldToTimeZone" Text="<%$ Resources:Strings, Timezone %>" /></td><td><asp:TextBox ID="txtFieldToTimeZone" runat="server" /></td></tr>
<asp:Repeater ID="rptUserCustFields" runat="server"><ItemTemplate><tr><td><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></td><td><asp:TextBox ID="txtCustUserFieldVal" runat="server" /></td></tr></ItemTemplate></asp:Repeater>
</table></div>
<div id="pageSecurity" runat="server" ClientIDMode="Static"><table>
<tr><td><asp:Label ID="lblMinPasswordLength" runat="server" AssociatedControlID="chkMinPasswordLength" Text="<%$ Resources:Strings, SecurityPasswordLength %>" /></td><td><asp:CheckBox ID="chkMinPasswordLength" runat="server" /> <asp:Label ID="lblMinPasswordLengthDescription" runat="server" AssociatedControlID="txtMinPasswordLength" Text="<%$ Resources:Strings, SecurityPasswordLengthDescription %>" /> <asp:TextBox ID="txtMinPasswordLength" runat="server" /> <asp:CustomValidator ID="ValMinimumPasswordLength" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblInvalidPasswordAttempts" runat="server" AssociatedControlID="chkInvalidPasswordAttempts" Text="<%$ Resources:Strings, SecurityInvalidAttemptsBeforeLockOut %>" /></td><td><asp:CheckBox ID="chkInvalidPasswordAttempts" runat="server" /> <asp:Label ID="lblInvalidPasswordAttemptsDescription" runat="server" AssociatedControlID="txtInvalidPasswordAttempts" Text="<%$ Resources:Strings, SecurityInvalidAttemptsBeforeLockOutDescription %>" /> <asp:TextBox ID="txtInvalidPasswordAttempts" runat="server" /> <asp:CustomValidator ID="ValInvalidPasswordAttempts" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblPasswordHistoryCount" runat="server" AssociatedControlID="chkPasswordHistoryCount" Text="<%$ Resources:Strings, SecurityNumberOfOldPasswordsToKeep %>" /></td><td><asp:CheckBox ID="chkPasswordHistoryCount" runat="server" /> <asp:Label ID="lblPasswordHistoryCountDescription" runat="server" AssociatedControlID="txtPasswordHistoryCount" Text="<%$ Resources:Strings, SecurityNumberOfOldPasswordsToKeepDescription %>" /> <asp:TextBox ID="txtPasswordHistoryCount" runat="server" /> <asp:CustomValidator ID="ValPasswordHistoryCount" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblMaximumPasswordAge" runat="server" AssociatedControlID="chkMaximumPasswordAge" Text="<%$ Resources:Strings, SecurityMaximumPasswordAge %>" /></td><td><asp:CheckBox ID="chkMaximumPasswordAge" runat="server" /> <asp:Label ID="lblMaximumPasswordAgeDescription" runat="server" AssociatedControlID="txtMaximumPasswordAge" Text="<%$ Resources:Strings, SecurityMaximumPasswordAgeDescription %>" /> <asp:TextBox ID="txtMaximumPasswordAge" runat="server" /> <asp:CustomValidator ID="ValMaximumPasswordAge" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblComplexPasswords" runat="server" AssociatedControlID="chkComplexPasswords" Text="<%$ Resources:Strings, SecurityComplexPasswords %>" /></td><td><asp:CheckBox ID="chkComplexPasswords" runat="server" /> <asp:Label ID="lblComplexPasswordsDescription" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblDisallowCommonPwds" runat="server" AssociatedControlID="chkDisallowCommonPwds" Text="<%$ Resources:Strings, SecurityDisallowCommonPwds %>" /></td><td><asp:CheckBox ID="chkDisallowCommonPwds" runat="server" /> <asp:Label ID="lblDisallowCommonPwdsDescription" runat="server" Text="<%$ Resources:Strings, SecurityDisallowCommonPwdsDescription %>" /></td></tr>
<tr><td><asp:Label ID="lblExcelEscape" runat="server" AssociatedControlID="chkExcelEscape" Text="<%$ Resources:Strings, SecurityEscapeExcelFormulas %>" /></td><td><asp:CheckBox ID="chkExcelEscape" runat="server" /> <asp:Label ID="lblSecurityEscapeExcelFormulas" runat="server" Text="<%$ Resources:Strings, SecurityEscapeExcelFormulasDescription %>" /></td></tr>
<tr id="trEncryptData" runat="server"><td><asp:Label ID="lblEncryptData" runat="server" AssociatedControlID="chkEncryptData" Text="<%$ Resources:Strings, EncryptData %>" /></td><td><asp:CheckBox ID="chkEncryptData" runat="server" /> <asp:Label ID="lblEncryptDescription" runat="server" Text="<%$ Resources:Strings, EncryptDataDescription %>" /></td></tr>
<tr id="trTimeBetweenLogonAttempts" runat="server"><td><asp:Literal runat="server" Text="<%$ Resources:Strings, TimeBetweenLogonAttempts %>" /></td><td><asp:Label ID="lblTimeBetweenLogonAttemptsDescription" runat="server" AssociatedControlID="txtTimeBetweenLogonAttempts" Text="<%$ Resources:Strings, TimeBetweenLogonAttemptsDescription %>" /> <asp:TextBox ID="txtTimeBetweenLogonAttempts" runat="server" /> <asp:CustomValidator ID="valTimeBetweenLogonAttempts" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, iOSPushSettings %>" /></td><td><div id="lblAppleCertPrintDetails" runat="server"><asp:Literal ID="litAppleCertPrintDetails" runat="server" /></div><asp:FileUpload ID="filAppleUpload" runat="server" /> <asp:TextBox ID="txtAppleCertPassword" runat="server" TextMode="Password" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, AndroidPushNotificationsServerKey %>" /></td><td><asp:TextBox ID="txtAndroidKey" runat="server" TextMode="Password" /></td></tr>
</table></div>
<div id="pageRetention" runat="server" ClientIDMode="Static"><table>
<tr><td><asp:Label ID="lblMaxVersions" runat="server" AssociatedControlID="txtMaxVersions" Text="<%$ Resources:Strings, MaxVersions %>" ToolTip="<%$ Resources:Strings, MaxVersionsToolTip %>" /></td><td><asp:TextBox ID="txtMaxVersions" runat="server" /> <asp:CustomValidator ID="valMaxVersions" runat="server" /></td></tr>
<tr id="trCleanupHours" runat="server"><td><asp:Label ID="lblCleanupHours" runat="server" AssociatedControlID="txtCleanupHours" Text="<%$ Resources:Strings, CleanupHours %>" ToolTip="<%$ Resources:Strings, CleanupHoursToolTip %>" /></td><td><asp:TextBox ID="txtCleanupHours" runat="server" /> <asp:CustomValidator ID="valCleanupHours" runat="server" /></td></tr>
<tr id="trDownloadableDocNum" runat="server"><td><asp:Label ID="lblDownloadableDocNum" runat="server" AssociatedControlID="txtDownloadableDocNum" Text="<%$ Resources:Strings, NumberOfDownloadableDocuments %>" ToolTip="<%$ Resources:Strings, DownloadableDocNumToolTip %>" /></td><td><asp:TextBox ID="txtDownloadableDocNum" runat="server" /> <asp:CustomValidator ID="valDownloadableDocNum" runat="server" /></td></tr>
<tr id="trGenerationDays" runat="server"><td><asp:Label ID="lblGenerationDays" runat="server" AssociatedControlID="txtGenerationDays" Text="<%$ Resources:Strings, RetainGenerationDays %>" ToolTip="<%$ Resources:Strings, RetainGenerationDaysToolTip %>" /></td><td><asp:TextBox ID="txtGenerationDays" runat="server" /> <asp:CustomValidator ID="valRetainGenerationDaysNum" runat="server" /></td></tr>
<tr id="trAuditDays" runat="server"><td><asp:Label ID="lblAuditDays" runat="server" AssociatedControlID="txtAuditDays" Text="<%$ Resources:Strings, RetainAuditDays %>" ToolTip="<%$ Resources:Strings, RetainAuditDaysToolTip %>" /></td><td><asp:TextBox ID="txtAuditDays" runat="server" /> <asp:CustomValidator ID="valRetainAuditDaysNum" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblKeepWorkflowHistory" runat="server" AssociatedControlID="chkKeepWorkflowHistory" Text="<%$ Resources:Strings, KeepWorkflowHistory %>" ToolTip="<%$ Resources:Strings, KeepWorkflowHistoryToolTip %>" /></td><td><asp:CheckBox ID="chkKeepWorkflowHistory" runat="server" /></td></tr>
<tr id="trStoreLocationData" runat="server" visible="false"><td><asp:Label ID="lbStoreLocationData" runat="server" AssociatedControlID="chkStoreLocationData" Text="<%$ Resources:Strings, StoreLocationData %>" /></td><td><asp:CheckBox ID="chkStoreLocationData" runat="server" /> <asp:Label ID="lblChkStoreLocationDataHelp" runat="server" /></td></tr>
<tr id="trWorkflowDays" runat="server"><td><asp:Label ID="lblWorkflowDays" runat="server" AssociatedControlID="txtWorkflowDays" Text="<%$ Resources:Strings, RetainWorkflowDays %>" ToolTip="<%$ Resources:Strings, RetainWorkflowDaysToolTip %>" /></td><td><asp:TextBox ID="txtWorkflowDays" runat="server" /> <asp:CustomValidator ID="valRetainWorkflowDaysNum" runat="server" /></td></tr>
</table></div>
<div id="pageSkinSettings" runat="server" ClientIDMode="Static"><uc:SkinSettings ID="businessUnitSkin" runat="server" /></div>
<div id="pageDocuSign" runat="server" ClientIDMode="Static"><table>
<tr><td><asp:Label ID="lblProductionEnvironment" runat="server" AssociatedControlID="chkProductionEnvironment" Text="<%$ Resources:Strings, ProductionEnvironment %>" /></td><td><asp:CheckBox ID="chkProductionEnvironment" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblAdminAPIUsername" runat="server" AssociatedControlID="txtAdminAPIUsername" Text="<%$ Resources:Strings, AdminAPIUsername %>" /></td><td><asp:TextBox ID="txtAdminAPIUsername" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblIntegratorKey" runat="server" AssociatedControlID="txtIntegratorKey" Text="<%$ Resources:Strings, IntegratorKey %>" /></td><td><asp:TextBox ID="txtIntegratorKey" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblRSAPrivateKey" runat="server" AssociatedControlID="filRSAPrivateKey" Text="<%$ Resources:Strings, RSAPrivateKey %>" /></td><td><div id="lblRSAPrivateKeyDetails" runat="server"><asp:Literal ID="litRSAPrivateKeyDetails" runat="server" /></div><asp:FileUpload ID="filRSAPrivateKey" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblEmbeddedSigningReturnUrl" runat="server" AssociatedControlID="txtEmbeddedSigningReturnUrl" Text="<%$ Resources:Strings, EmbeddedSigningReturnUrl %>" /></td><td><asp:TextBox ID="txtEmbeddedSigningReturnUrl" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblLogMode" runat="server" AssociatedControlID="chkLogMode" Text="<%$ Resources:Strings, LogMode %>" /></td><td><asp:CheckBox ID="chkLogMode" runat="server" /></td></tr>
</table></div>
<script type="text/javascript">
function byId(id) { return document.getElementById(id); }
function checked(id) { var e = byId(id); return e != null && e.checked; }
function show(id, on) { var e = byId(id); if (e) e.style.display = on ? '' : 'none'; }
function enable(id, on) { var e = byId(id); if (e) e.disabled = !on; }
// Shows one settings page; its tab and page go back to the server (hidTab, hidTabPage) so a save reopens it.
function pageChange(tab, page) {
    var pages = ['pageGeneral', 'pageDefaults', 'pageSAML', 'pageUserProfileMapping', 'pageSecurity', 'pageRetention', 'pageSkinSettings', 'pageDocuSign'];
    for (var i = 0; i < pages.length; i++) show(pages[i], pages[i] == page);
    byId('<%= hidTab.ClientID %>').value = tab;
    byId('<%= hidTabPage.ClientID %>').value = page;
}
// The SAML fields follow the SAML box; the certificate inputs follow the thumbprint/upload choice.
function chkSaml_OnClick() {
    var panel = byId('<%= pnlSaml.ClientID %>'), on = checked('<%= chkSaml.ClientID %>');
    if (!panel) return;
    var inputs = panel.getElementsByTagName('input');
    for (var i = 0; i < inputs.length; i++) inputs[i].disabled = !on;
}
function certificateChanged() {
    var thumbprint = checked('<%= chkCertificateThumbprint.ClientID %>');
    show('<%= lblThumbprint.ClientID %>', thumbprint); show('<%= txtCertThumbprint.ClientID %>', thumbprint);
    show('<%= lblCertDetails.ClientID %>', !thumbprint); show('<%= filCertificate.ClientID %>', !thumbprint);
}
function spCertificateChanged() {
    var thumbprint = checked('<%= chkSpCertificateThumbprint.ClientID %>');
    show('<%= lblSpThumbprint.ClientID %>', thumbprint); show('<%= txtSpCertThumbprint.ClientID %>', thumbprint);
    show('<%= lblSpCertDetails.ClientID %>', !thumbprint); show('<%= filSpCertificate.ClientID %>', !thumbprint);
}
// Each password rule's number box is used only while its box is ticked.
function chkMinPasswordLength_OnClick() { enable('<%= txtMinPasswordLength.ClientID %>', checked('<%= chkMinPasswordLength.ClientID %>')); }
function chkInvalidPasswordAttempts_OnClick() { enable('<%= txtInvalidPasswordAttempts.ClientID %>', checked('<%= chkInvalidPasswordAttempts.ClientID %>')); }
function chkPasswordHistoryCount_OnClick() { enable('<%= txtPasswordHistoryCount.ClientID %>', checked('<%= chkPasswordHistoryCount.ClientID %>')); }
function chkMaximumPasswordAge_OnClick() { enable('<%= txtMaximumPasswordAge.ClientID %>', checked('<%= chkMaximumPasswordAge.ClientID %>')); }
pageChange('tabGeneral', 'pageGeneral');
</script>
</asp:Content>
