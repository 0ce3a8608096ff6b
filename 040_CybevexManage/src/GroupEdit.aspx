<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.GroupEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="Controls_SecurityRoles" Src="~/Controls_SecurityRoles.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<div id="divAddress" runat="server"></div>
<asp:Button ID="btnAddress" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<table><tr id="trExternalGroup" runat="server"></tr></table>
<asp:Label ID="lblExternalGroup" runat="server" />
<asp:CheckBox ID="chkExternalGroup" runat="server" />
<uc:Controls_SecurityRoles ID="chkSecurityRoles" runat="server" />
</asp:Content>
