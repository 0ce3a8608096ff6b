<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.GroupEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="Controls_SecurityRoles" Src="~/Controls_SecurityRoles.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<div id="divAddress" runat="server"><asp:Button ID="btnAddress" runat="server" Text="<%$ Resources:Strings, GroupAddress %>" CausesValidation="false" /></div>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, GroupName %>" /></td>
<td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr id="trExternalGroup" runat="server"><td><asp:Label ID="lblExternalGroup" runat="server" AssociatedControlID="chkExternalGroup" Text="<%$ Resources:Strings, ExternalGroup %>" /></td>
<td><asp:CheckBox ID="chkExternalGroup" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Roles %>" /></td><td><uc:Controls_SecurityRoles ID="chkSecurityRoles" runat="server" /></td></tr>
</table>
</asp:Content>
