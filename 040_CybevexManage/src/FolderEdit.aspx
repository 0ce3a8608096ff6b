<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.FolderEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="Controls_SecurityGroups" Src="~/Controls_SecurityGroups.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<uc:Controls_SecurityGroups ID="chkSecurityGroups" runat="server" />
</asp:Content>
