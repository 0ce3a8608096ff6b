<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.UserSecurity" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="Controls_SecurityRoles" Src="~/Controls_SecurityRoles.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Groups %>" /></td><td><asp:Literal runat="server" Text="<%$ Resources:Strings, DefaultString %>" /></td></tr>
<asp:Repeater ID="rpGroups" runat="server"><ItemTemplate><tr><td><asp:CheckBox ID="chkGroup" runat="server" Value='<%# Eval("ID") %>' Text='<%# DisplayName((Cybevex.DataObjects.UserGroup)Container.DataItem) %>' /></td><td><%# FormatDefault((Cybevex.DataObjects.UserGroup)Container.DataItem) %></td></tr></ItemTemplate></asp:Repeater>
</table>
<table><tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Roles %>" /></td><td><uc:Controls_SecurityRoles ID="chkSecurityRoles" runat="server" /></td></tr></table>
</asp:Content>
