<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Projects" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNewFolder" runat="server" />
<asp:Button ID="btnEditFolder" runat="server" />
<cc:DeleteButton ID="btnDeleteFolder" runat="server" />
<div id="folderLine" runat="server"></div>
<asp:Button ID="btnImport" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="litName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="litType" runat="server" />
<asp:DropDownList ID="lstType" runat="server" />
<asp:Label ID="ltContaining" runat="server" />
<asp:TextBox ID="txtFullText" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<asp:TreeView ID="treeFolders" runat="server" />
<cc:PagedGridView ID="grdProjects" runat="server" AutoGenerateColumns="false" DataSourceID="odsProjects">
<Columns>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ModifiedBy" />
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsProjects" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetProjects" />
</asp:Content>
