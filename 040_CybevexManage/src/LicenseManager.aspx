<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.LicenseManager" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblLicenseHolder" runat="server" />
<asp:TextBox ID="txtLicenseHolder" runat="server" />
<asp:RequiredFieldValidator ID="valLicenseHolder" runat="server" ControlToValidate="txtLicenseHolder" />
<asp:Label ID="lblTenancyKeyText" runat="server" />
<asp:Label ID="lblTenancyKey" runat="server" />
<asp:Label ID="lblTenancyKeyExpiry" runat="server" />
<asp:Button ID="btnGenTenancyKey" runat="server" />
<asp:Label ID="lblLicenseTypeText" runat="server" />
<asp:Label ID="lblLicenseType" runat="server" />
<asp:Label ID="lblUserCountText" runat="server" />
<asp:Label ID="lblUserCount" runat="server" />
<asp:Label ID="lblMobileAppUserCountText" runat="server" />
<asp:Label ID="lblMobileAppUserCount" runat="server" />
<asp:Label ID="lblAnonymousProjectCountText" runat="server" />
<asp:Label ID="lblAnonymousProjectCount" runat="server" />
<asp:Label ID="lblInternalProjectCountText" runat="server" />
<asp:Label ID="lblInternalProjectCount" runat="server" />
<asp:ListBox ID="lstUserModuleLicenses" runat="server" />
<asp:Label ID="lblFile" runat="server" />
<asp:FileUpload ID="fileUpload" runat="server" />
</asp:Content>
