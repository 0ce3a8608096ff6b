<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Users" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNew" runat="server" />
<div id="ExportDiv" runat="server"></div>
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnSync" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="litUserName" runat="server" />
<asp:TextBox ID="txtUserName" runat="server" />
<asp:Label ID="litPleaseEnter" runat="server" />
<asp:DropDownList ID="lstUserGroup" runat="server" />
<asp:Label ID="litFirstName" runat="server" />
<asp:TextBox ID="txtFirstName" runat="server" />
<asp:Label ID="lblShowActive" runat="server" />
<asp:DropDownList ID="lstShowActive" runat="server" />
<asp:Label ID="litLastName" runat="server" />
<asp:TextBox ID="txtLastName" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<cc:PagedGridView ID="grdUsers" runat="server" />
<asp:ObjectDataSource ID="odsUsers" runat="server" />
</asp:Content>
