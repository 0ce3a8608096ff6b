<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectVersions" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<div id="msg" runat="server"></div>
<cc:PagedGridView ID="grdVersions" runat="server" AutoGenerateColumns="false" DataSourceID="odsVersions">
<Columns>
<asp:BoundField DataField="Template_Version" HeaderText="<%$ Resources:Strings, Version %>" />
<asp:TemplateField HeaderText="<%$ Resources:Strings, DateModified %>"><ItemTemplate><asp:LinkButton ID="lnkExport" runat="server" CommandName="Export" CommandArgument='<%# Eval("Template_Version") %>' /> <asp:Image ID="imgLock" runat="server" Visible="false" AlternateText="<%$ Resources:Strings, Locked %>" ToolTip="<%$ Resources:Strings, VersionInUse %>" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Modified_By" HeaderText="<%$ Resources:Strings, ModifiedBy %>" />
<asp:TemplateField HeaderText="<%$ Resources:Strings, Comment %>"><ItemTemplate><%# GetComment(Eval("Comment"), Eval("Import_Date")) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField Visible="false"><ItemTemplate><asp:LinkButton runat="server" CommandName="Restore" CommandArgument='<%# Eval("Template_Version") %>' Text="<%$ Resources:Strings, Restore %>" /></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsVersions" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetProjectVersions">
<SelectParameters>
<asp:Parameter Name="ProjectGuid" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
