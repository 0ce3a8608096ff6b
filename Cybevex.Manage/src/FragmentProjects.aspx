<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.FragmentProjects" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:UpdatePanel ID="projectsPanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<cc:PagedGridView ID="grdProjects" runat="server" AutoGenerateColumns="false" DataSourceID="odsProjects" EmptyDataText="<%$ Resources:Strings, NoFragmentProjects %>">
<Columns>
<asp:TemplateField HeaderText="<%$ Resources:Strings, ProjectName %>"><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, Type %>"><ItemTemplate></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsProjects" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetProjectsUsingFragment">
<SelectParameters>
<asp:Parameter Name="ProjectGuid" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
