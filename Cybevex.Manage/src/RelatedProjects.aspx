<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.RelatedProjects" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<cc:PagedGridView ID="grdProjects" runat="server" AutoGenerateColumns="false" DataSourceID="odsProjects" EmptyDataText="<%$ Resources:Strings, NoRelatedProjects %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="ProjectEdit.aspx?id=<%# Eval("ProjectGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ModifiedBy" />
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsProjects" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetProjectsByContentItem">
<SelectParameters>
<asp:Parameter Name="ContentGuid" Type="String" />
<asp:Parameter Name="BusinessUnitGuid" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
