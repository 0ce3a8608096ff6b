<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.UserSecurity" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="Controls_SecurityRoles" Src="~/Controls_SecurityRoles.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Repeater ID="rpGroups" runat="server"><ItemTemplate><div><asp:CheckBox ID="chkGroup" runat="server" Value='<%# Eval("ID") %>' Text='<%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %>' /></div></ItemTemplate></asp:Repeater>
<uc:Controls_SecurityRoles ID="chkSecurityRoles" runat="server" />
</asp:Content>
