<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentLibrary" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNewFolder" runat="server" />
<asp:Button ID="btnEditFolder" runat="server" />
<cc:DeleteButton ID="btnDeleteFolder" runat="server" />
<div id="folderLine" runat="server"></div>
<asp:Button ID="btnNewContent" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="litContentType" runat="server" />
<asp:DropDownList ID="lstContentType" runat="server" />
<asp:Label ID="litName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="ltCategory" runat="server" />
<asp:DropDownList ID="lstCategory" runat="server" />
<asp:Label ID="litDescription" runat="server" />
<asp:TextBox ID="txtDescription" runat="server" />
<asp:Label ID="ltContaining" runat="server" />
<asp:TextBox ID="txtFullText" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<asp:TreeView ID="treeFolders" runat="server" />
<cc:PagedGridView ID="grdContentItems" runat="server" AutoGenerateColumns="false" DataSourceID="odsContentItems">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="chkItem" value="<%# Eval("ContentItemGuid") %>" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField />
<asp:BoundField DataField="FolderName" />
<asp:BoundField />
<asp:BoundField DataField="ModifiedBy" />
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsContentItems" runat="server" TypeName="Cybevex.Controller.ContentItemController" SelectMethod="GetContentItems">
<SelectParameters>
<asp:Parameter Name="businessUnitGuid" Type="Object" />
<asp:Parameter Name="contentTypeId" Type="Int32" />
<asp:Parameter Name="name" Type="String" />
<asp:Parameter Name="description" Type="String" />
<asp:Parameter Name="categoryId" Type="Int32" />
<asp:Parameter Name="fullText" Type="String" />
<asp:Parameter Name="approval" Type="Object" />
<asp:Parameter Name="folderGuid" Type="Object" />
<asp:Parameter Name="userId" Type="Object" />
<asp:Parameter Name="noFolder" Type="Boolean" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
