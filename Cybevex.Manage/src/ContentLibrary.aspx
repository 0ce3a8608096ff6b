<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentLibrary" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNewFolder" runat="server" Text="<%$ Resources:Strings, NewFolder %>" />
<asp:Button ID="btnEditFolder" runat="server" Text="<%$ Resources:Strings, EditFolder %>" />
<cc:DeleteButton ID="btnDeleteFolder" runat="server" Text="<%$ Resources:Strings, DeleteFolder %>" />
<div id="folderLine" runat="server"></div>
<asp:Button ID="btnNewContent" runat="server" Text="<%$ Resources:Strings, NewContentItem %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<table>
<tr><td><asp:Label ID="litContentType" runat="server" AssociatedControlID="lstContentType" Text="<%$ Resources:Strings, ContentType %>" /></td><td><asp:DropDownList ID="lstContentType" runat="server" /></td>
<td><asp:Label ID="litName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td><td><asp:TextBox ID="txtName" runat="server" /></td></tr>
<tr><td><asp:Label ID="ltCategory" runat="server" AssociatedControlID="lstCategory" Text="<%$ Resources:Strings, Category %>" /></td><td><asp:DropDownList ID="lstCategory" runat="server" /></td>
<td><asp:Label ID="litDescription" runat="server" AssociatedControlID="txtDescription" Text="<%$ Resources:Strings, Description %>" /></td><td><asp:TextBox ID="txtDescription" runat="server" /></td></tr>
<tr><td><asp:Label ID="ltContaining" runat="server" AssociatedControlID="txtFullText" Text="<%$ Resources:Strings, Containing %>" /></td><td><asp:TextBox ID="txtFullText" runat="server" /></td>
<td></td><td><asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" /></td></tr>
</table>
<asp:TreeView ID="treeFolders" runat="server" />
<cc:PagedGridView ID="grdContentItems" runat="server" AutoGenerateColumns="false" DataSourceID="odsContentItems" EmptyDataText="<%$ Resources:Strings, NoContentItems %>">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="chkDelete" value="<%# Eval("ContentItemGuid") %>" /></ItemTemplate></asp:TemplateField>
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
<img id="imgPreview" src="" alt="" style="display:none; position:absolute;" />
<script type="text/javascript">
function preview(e, id) {
    var img = document.getElementById('imgPreview');
    img.src = 'GetImage.ashx?Thumb=1&Guid=' + encodeURIComponent(id);
    img.style.left = (e.pageX + 10) + 'px';
    img.style.top = (e.pageY + 10) + 'px';
    img.style.display = 'block';
}
function previewClose() {
    document.getElementById('imgPreview').style.display = 'none';
}
</script>
</asp:Content>
