<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentVersions" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:Button ID="btnCompare" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<div id="msg" runat="server"></div>
<cc:PagedGridView ID="grdVersions" runat="server" />
<asp:ObjectDataSource ID="odsVersions" runat="server" />
</asp:Content>
