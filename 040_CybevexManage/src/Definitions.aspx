<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Definitions" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnBack" runat="server" />
<asp:Label ID="litName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<uc:ctlDate ID="dteFrom" runat="server" />
<uc:ctlDate ID="dteTo" runat="server" />
<uc:ctlDate ID="dteNextFrom" runat="server" />
<uc:ctlDate ID="dteNextTo" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<cc:PagedGridView ID="grdDefinitions" runat="server" />
<asp:ObjectDataSource ID="odsDefs" runat="server" />
</asp:Content>
