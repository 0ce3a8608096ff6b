<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectFolders" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<cc:PagedGridView ID="grdFolders" runat="server" AutoGenerateColumns="false" DataSourceID="odsFolders" EmptyDataText="<%$ Resources:Strings, NoFolders %>">
<Columns>
<asp:BoundField DataField="Folder_Name" HeaderText="<%$ Resources:Strings, FolderName %>" />
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsFolders" runat="server" TypeName="Cybevex.Controller.ProjectController" SelectMethod="GetFoldersByProject">
<SelectParameters>
<asp:Parameter Name="ProjectGuid" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
