<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.FragmentProjects" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:UpdatePanel ID="projectsPanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<cc:PagedGridView ID="grdProjects" runat="server" />
<asp:ObjectDataSource ID="odsProjects" runat="server" />
</asp:Content>
