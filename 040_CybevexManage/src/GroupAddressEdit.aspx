<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.GroupAddressEdit" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblOrganisation" runat="server" />
<asp:TextBox ID="txtOrganisation" runat="server" />
<asp:Label ID="lblPhoneNumber" runat="server" />
<asp:TextBox ID="txtPhoneNumber" runat="server" />
<asp:Label ID="lblEmail" runat="server" />
<asp:TextBox ID="txtEmail" runat="server" />
<asp:Label ID="lblFaxNumber" runat="server" />
<asp:TextBox ID="txtFaxNumber" runat="server" />
<asp:Label ID="lblEmailIndividuals" runat="server" />
<asp:CheckBox ID="chkEmailIndividualGroupMembers" runat="server" />
<asp:Literal ID="Literal1" runat="server" />
<asp:Literal ID="Literal2" runat="server" />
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
<table><tr id="trAdditional" runat="server"></tr></table>
<asp:Literal ID="litAdditional" runat="server" />
<asp:PlaceHolder ID="plhCustomFields" runat="server" />
</asp:Content>
