<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.UserEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<div id="SecurityDiv" runat="server"></div>
<asp:Button ID="btnSecurity" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblAccountUsername" runat="server" />
<asp:TextBox ID="txtAccountUsername" runat="server" />
<asp:RequiredFieldValidator ID="valUsername" runat="server" ControlToValidate="txtAccountUsername" />
<asp:Button ID="btnReset" runat="server" />
<table><tr id="trPassword1" runat="server"></tr></table>
<asp:Label ID="lblAccountPassword" runat="server" />
<asp:TextBox ID="txtAccountPassword" runat="server" />
<table><tr id="trPassword2" runat="server"></tr></table>
<asp:Label ID="lblConfirmPassword" runat="server" />
<asp:TextBox ID="txtConfirmPassword" runat="server" />
<asp:CustomValidator ID="valPassword" runat="server" />
<table><tr id="trChangePassword" runat="server"></tr></table>
<asp:CheckBox ID="chkChangePassword" runat="server" />
<asp:CheckBox ID="chkPasswordNeverExpires" runat="server" />
<asp:CheckBox ID="chkDisable" runat="server" />
<asp:CheckBox ID="chkLockedOut" runat="server" />
<table><tr id="trTwoFactor" runat="server"></tr></table>
<asp:CheckBox ID="chkTwoFactor" runat="server" />
<asp:Label ID="lblPrefix" runat="server" />
<asp:TextBox ID="txtPrefix" runat="server" />
<asp:Label ID="lblJobTitle" runat="server" />
<asp:TextBox ID="txtJobTitle" runat="server" />
<asp:Label ID="lblFirstName" runat="server" />
<asp:TextBox ID="txtFirstName" runat="server" />
<asp:Label ID="lblOrganisation" runat="server" />
<asp:TextBox ID="txtOrganisation" runat="server" />
<asp:Label ID="lblLastName" runat="server" />
<asp:TextBox ID="txtLastName" runat="server" />
<asp:Label ID="lblPhoneNumber" runat="server" />
<asp:TextBox ID="txtPhoneNumber" runat="server" />
<asp:Label ID="lblEmail" runat="server" />
<asp:TextBox ID="txtEmail" runat="server" />
<asp:Label ID="lblFaxNumber" runat="server" />
<asp:TextBox ID="txtFaxNumber" runat="server" />
<asp:Label ID="lblSAddress1" runat="server" />
<asp:TextBox ID="txtSAddress1" runat="server" />
<asp:Label ID="lblPAddress1" runat="server" />
<asp:TextBox ID="txtPAddress1" runat="server" />
<asp:Label ID="lblSAddress2" runat="server" />
<asp:TextBox ID="txtSAddress2" runat="server" />
<asp:Label ID="lblPAddress2" runat="server" />
<asp:TextBox ID="txtPAddress2" runat="server" />
<asp:Label ID="lblSSuburb" runat="server" />
<asp:TextBox ID="txtSSuburb" runat="server" />
<asp:Label ID="lblPSuburb" runat="server" />
<asp:TextBox ID="txtPSuburb" runat="server" />
<asp:Label ID="lblSState" runat="server" />
<asp:TextBox ID="txtSState" runat="server" />
<asp:Label ID="lblPState" runat="server" />
<asp:TextBox ID="txtPState" runat="server" />
<asp:Label ID="lblSPostal" runat="server" />
<asp:TextBox ID="txtSPostal" runat="server" />
<asp:Label ID="lblPPostal" runat="server" />
<asp:TextBox ID="txtPPostal" runat="server" />
<asp:Label ID="lblSCountry" runat="server" />
<asp:TextBox ID="txtSCountry" runat="server" />
<asp:Label ID="lblPCountry" runat="server" />
<asp:TextBox ID="txtPCountry" runat="server" />
<asp:Literal ID="litRegionalOptions" runat="server" />
<asp:Label ID="lblCulture" runat="server" />
<asp:DropDownList ID="lstCulture" runat="server" />
<asp:Label ID="lblLanguage" runat="server" />
<asp:DropDownList ID="lstLanguage" runat="server" />
<asp:Label ID="lblTimezome" runat="server" />
<asp:DropDownList ID="lstTimezone" runat="server" />
<table><tr id="trAdditional" runat="server"></tr></table>
<asp:Literal ID="litAdditional" runat="server" />
<asp:PlaceHolder ID="plhCustomFields" runat="server" />
</asp:Content>
