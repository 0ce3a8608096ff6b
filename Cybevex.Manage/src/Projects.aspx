<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Projects" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNewFolder" runat="server" Text="<%$ Resources:Strings, NewFolder %>" />
<asp:Button ID="btnEditFolder" runat="server" Text="<%$ Resources:Strings, EditFolder %>" />
<cc:DeleteButton ID="btnDeleteFolder" runat="server" Text="<%$ Resources:Strings, DeleteFolder %>" />
<div id="folderLine" runat="server"></div>
<asp:Button ID="btnImport" runat="server" Text="<%$ Resources:Strings, Import %>" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<table>
<tr><td><asp:Label ID="litName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td><td><asp:TextBox ID="txtName" runat="server" /></td>
<td><asp:Label ID="litType" runat="server" AssociatedControlID="lstType" Text="<%$ Resources:Strings, Type %>" /></td>
<td><asp:DropDownList ID="lstType" runat="server">
<asp:ListItem Value="0" Text="<%$ Resources:Strings, All %>" />
<asp:ListItem Value="1" Text="<%$ Resources:Strings, Form %>" />
<asp:ListItem Value="2" Text="<%$ Resources:Strings, Layout %>" />
<asp:ListItem Value="4" Text="<%$ Resources:Strings, FragmentPage %>" />
<asp:ListItem Value="5" Text="<%$ Resources:Strings, FragmentPortion %>" />
<asp:ListItem Value="6" Text="<%$ Resources:Strings, Dashboard %>" />
</asp:DropDownList></td></tr>
<tr><td><asp:Label ID="ltContaining" runat="server" AssociatedControlID="txtFullText" Text="<%$ Resources:Strings, Containing %>" /></td><td><asp:TextBox ID="txtFullText" runat="server" /></td>
<td></td><td><asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" /></td></tr>
</table>
<asp:TreeView ID="treeFolders" runat="server" />
<cc:PagedGridView ID="grdProjects" runat="server" AutoGenerateColumns="false" DataSourceID="odsProjects" EmptyDataText="<%$ Resources:Strings, NoProjects %>">
<Columns>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ModifiedBy" />
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsProjects" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetProjects" />
</asp:Content>
