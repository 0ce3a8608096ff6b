<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.GroupAddressEdit" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblOrganisation" runat="server" AssociatedControlID="txtOrganisation" Text="<%$ Resources:Strings, Organisation %>" /></td><td><asp:TextBox ID="txtOrganisation" runat="server" /></td>
<td><asp:Label ID="lblPhoneNumber" runat="server" AssociatedControlID="txtPhoneNumber" Text="<%$ Resources:Strings, PhoneNumber %>" /></td><td><asp:TextBox ID="txtPhoneNumber" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblEmail" runat="server" AssociatedControlID="txtEmail" Text="<%$ Resources:Strings, Email %>" /></td><td><asp:TextBox ID="txtEmail" runat="server" /></td>
<td><asp:Label ID="lblFaxNumber" runat="server" AssociatedControlID="txtFaxNumber" Text="<%$ Resources:Strings, FaxNumber %>" /></td><td><asp:TextBox ID="txtFaxNumber" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblEmailIndividuals" runat="server" AssociatedControlID="chkEmailIndividualGroupMembers" Text="<%$ Resources:Strings, EmailIndividualGroupMembers %>" /></td><td colspan="3"><asp:CheckBox ID="chkEmailIndividualGroupMembers" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Literal ID="Literal1" runat="server" Text="<%$ Resources:Strings, StreetAddress %>" /></td><td colspan="2"><asp:Literal ID="Literal2" runat="server" Text="<%$ Resources:Strings, PostalAddress %>" /></td></tr>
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
<tr id="trAdditional" runat="server" visible="false"><td><asp:Literal ID="litAdditional" runat="server" Text="<%$ Resources:Strings, Additional %>" /></td>
<td colspan="3"><asp:PlaceHolder ID="plhCustomFields" runat="server" /></td></tr>
</table>
</asp:Content>
