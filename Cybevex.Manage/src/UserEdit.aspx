<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.UserEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" CausesValidation="false" />
<div id="SecurityDiv" runat="server"><asp:Button ID="btnSecurity" runat="server" Text="<%$ Resources:Strings, UserSecurity %>" CausesValidation="false" /></div>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblAccountUsername" runat="server" AssociatedControlID="txtAccountUsername" /></td>
<td><asp:TextBox ID="txtAccountUsername" runat="server" /> <asp:RequiredFieldValidator ID="valUsername" runat="server" ControlToValidate="txtAccountUsername" />
<asp:Button ID="btnReset" runat="server" Text="<%$ Resources:Strings, ResetPassword %>" CausesValidation="false" /></td></tr>
<tr id="trPassword1" runat="server" visible="false"><td><asp:Label ID="lblAccountPassword" runat="server" AssociatedControlID="txtAccountPassword" Text="<%$ Resources:Strings, Password %>" /></td>
<td><asp:TextBox ID="txtAccountPassword" runat="server" TextMode="Password" /></td></tr>
<tr id="trPassword2" runat="server" visible="false"><td><asp:Label ID="lblConfirmPassword" runat="server" AssociatedControlID="txtConfirmPassword" Text="<%$ Resources:Strings, ConfirmPassword %>" /></td>
<td><asp:TextBox ID="txtConfirmPassword" runat="server" TextMode="Password" /> <asp:CustomValidator ID="valPassword" runat="server" Enabled="false" /></td></tr>
<tr id="trChangePassword" runat="server"><td></td><td><asp:CheckBox ID="chkChangePassword" runat="server" Text="<%$ Resources:Strings, RequiredPasswordChange %>" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkPasswordNeverExpires" runat="server" Text="<%$ Resources:Strings, PasswordNeverExpires %>" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkDisable" runat="server" Text="<%$ Resources:Strings, DisableAccount %>" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkLockedOut" runat="server" Text="<%$ Resources:Strings, LockedOut %>" /></td></tr>
<tr id="trTwoFactor" runat="server"><td></td><td><asp:CheckBox ID="chkTwoFactor" runat="server" Text="<%$ Resources:Strings, TwoFactor %>" /></td></tr>
</table>
<table>
<tr><td><asp:Label ID="lblPrefix" runat="server" AssociatedControlID="txtPrefix" Text="<%$ Resources:Strings, Prefix %>" /></td><td><asp:TextBox ID="txtPrefix" runat="server" /></td>
<td><asp:Label ID="lblJobTitle" runat="server" AssociatedControlID="txtJobTitle" Text="<%$ Resources:Strings, JobTitle %>" /></td><td><asp:TextBox ID="txtJobTitle" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFirstName" runat="server" AssociatedControlID="txtFirstName" Text="<%$ Resources:Strings, FirstName %>" /></td><td><asp:TextBox ID="txtFirstName" runat="server" /></td>
<td><asp:Label ID="lblOrganisation" runat="server" AssociatedControlID="txtOrganisation" Text="<%$ Resources:Strings, Organisation %>" /></td><td><asp:TextBox ID="txtOrganisation" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblLastName" runat="server" AssociatedControlID="txtLastName" Text="<%$ Resources:Strings, LastName %>" /></td><td><asp:TextBox ID="txtLastName" runat="server" /></td>
<td><asp:Label ID="lblPhoneNumber" runat="server" AssociatedControlID="txtPhoneNumber" Text="<%$ Resources:Strings, PhoneNumber %>" /></td><td><asp:TextBox ID="txtPhoneNumber" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblEmail" runat="server" AssociatedControlID="txtEmail" Text="<%$ Resources:Strings, Email %>" /></td><td><asp:TextBox ID="txtEmail" runat="server" /></td>
<td><asp:Label ID="lblFaxNumber" runat="server" AssociatedControlID="txtFaxNumber" Text="<%$ Resources:Strings, FaxNumber %>" /></td><td><asp:TextBox ID="txtFaxNumber" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Literal runat="server" Text="<%$ Resources:Strings, StreetAddress %>" /></td><td colspan="2"><asp:Literal runat="server" Text="<%$ Resources:Strings, PostalAddress %>" /></td></tr>
<tr><td><asp:Label ID="lblSAddress1" runat="server" AssociatedControlID="txtSAddress1" Text="<%$ Resources:Strings, AddressLine1 %>" /></td><td><asp:TextBox ID="txtSAddress1" runat="server" /></td>
<td><asp:Label ID="lblPAddress1" runat="server" AssociatedControlID="txtPAddress1" Text="<%$ Resources:Strings, AddressLine1 %>" /></td><td><asp:TextBox ID="txtPAddress1" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSAddress2" runat="server" AssociatedControlID="txtSAddress2" Text="<%$ Resources:Strings, AddressLine2 %>" /></td><td><asp:TextBox ID="txtSAddress2" runat="server" /></td>
<td><asp:Label ID="lblPAddress2" runat="server" AssociatedControlID="txtPAddress2" Text="<%$ Resources:Strings, AddressLine2 %>" /></td><td><asp:TextBox ID="txtPAddress2" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSSuburb" runat="server" AssociatedControlID="txtSSuburb" Text="<%$ Resources:Strings, SuburbTownCity %>" /></td><td><asp:TextBox ID="txtSSuburb" runat="server" /></td>
<td><asp:Label ID="lblPSuburb" runat="server" AssociatedControlID="txtPSuburb" Text="<%$ Resources:Strings, SuburbTownCity %>" /></td><td><asp:TextBox ID="txtPSuburb" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSState" runat="server" AssociatedControlID="txtSState" Text="<%$ Resources:Strings, StateProvinceRegion %>" /></td><td><asp:TextBox ID="txtSState" runat="server" /></td>
<td><asp:Label ID="lblPState" runat="server" AssociatedControlID="txtPState" Text="<%$ Resources:Strings, StateProvinceRegion %>" /></td><td><asp:TextBox ID="txtPState" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSPostal" runat="server" AssociatedControlID="txtSPostal" Text="<%$ Resources:Strings, PostalZipCode %>" /></td><td><asp:TextBox ID="txtSPostal" runat="server" /></td>
<td><asp:Label ID="lblPPostal" runat="server" AssociatedControlID="txtPPostal" Text="<%$ Resources:Strings, PostalZipCode %>" /></td><td><asp:TextBox ID="txtPPostal" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSCountry" runat="server" AssociatedControlID="txtSCountry" Text="<%$ Resources:Strings, Country %>" /></td><td><asp:TextBox ID="txtSCountry" runat="server" /></td>
<td><asp:Label ID="lblPCountry" runat="server" AssociatedControlID="txtPCountry" Text="<%$ Resources:Strings, Country %>" /></td><td><asp:TextBox ID="txtPCountry" runat="server" /></td></tr>
<tr><td colspan="4"><asp:Literal ID="litRegionalOptions" runat="server" Text="<%$ Resources:Strings, RegionalOptions %>" /></td></tr>
<tr><td><asp:Label ID="lblCulture" runat="server" AssociatedControlID="lstCulture" Text="<%$ Resources:Strings, DefaultCulture %>" /></td><td colspan="3"><asp:DropDownList ID="lstCulture" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblLanguage" runat="server" AssociatedControlID="lstLanguage" Text="<%$ Resources:Strings, Language %>" /></td><td colspan="3"><asp:DropDownList ID="lstLanguage" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblTimezome" runat="server" AssociatedControlID="lstTimezone" Text="<%$ Resources:Strings, Timezone %>" /></td><td colspan="3"><asp:DropDownList ID="lstTimezone" runat="server" /></td></tr>
<tr id="trAdditional" runat="server" visible="false"><td><asp:Literal ID="litAdditional" runat="server" Text="<%$ Resources:Strings, Additional %>" /></td>
<td colspan="3"><asp:PlaceHolder ID="plhCustomFields" runat="server" /></td></tr>
</table>
</asp:Content>
