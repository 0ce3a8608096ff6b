<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SecurityEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="Controls_SecurityPermissions" Src="~/Controls_SecurityPermissions.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, RoleName %>" /></td>
<td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Permissions %>" /></td><td><uc:Controls_SecurityPermissions ID="chkSecurityPermissions" runat="server" /></td></tr>
</table>
</asp:Content>
