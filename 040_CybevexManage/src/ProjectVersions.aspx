<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectVersions" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<div id="msg" runat="server"></div>
<cc:PagedGridView ID="grdVersions" runat="server" AutoGenerateColumns="false" DataSourceID="odsVersions">
<Columns>
<asp:BoundField DataField="Version" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkExport" runat="server" CommandName="Export" CommandArgument='<%# Eval("Version") %>' /> <asp:Image ID="imgLock" runat="server" Visible="false" AlternateText="Locked" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Modified_By" />
<asp:BoundField DataField="Comment" />
<asp:TemplateField><ItemTemplate><asp:LinkButton runat="server" CommandName="Restore" CommandArgument='<%# Eval("Version") %>' Text="Restore" /></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsVersions" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetProjectVersions">
<SelectParameters>
<asp:Parameter Name="ProjectGuid" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
