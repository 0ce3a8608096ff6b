<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectImportDetail" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<div id="divImport" runat="server"><asp:Button ID="btnImport" runat="server" Text="<%$ Resources:Strings, Import %>" /></div>
<asp:Button ID="btnCancel" runat="server" Text="<%$ Resources:Strings, Cancel %>" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, ProjectName %>" /></td>
<td><asp:Repeater ID="rptFilenames" runat="server"><ItemTemplate><div><asp:TextBox ID="txtProjectName" runat="server" Text='<%# Eval("Name") %>' /> <asp:Label ID="lblProjectNameValue" runat="server" Visible="false" /></div></ItemTemplate></asp:Repeater></td></tr>
<tr><td><asp:Label ID="litComment" runat="server" AssociatedControlID="txtComment" /></td><td><asp:TextBox ID="txtComment" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFolder" runat="server" AssociatedControlID="lstFolder" Text="<%$ Resources:Strings, Folder %>" /></td><td><asp:DropDownList ID="lstFolder" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkOverwrite" runat="server" Text="<%$ Resources:Strings, OverwriteExisting %>" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkOverwriteContentItems" runat="server" Text="<%$ Resources:Strings, OverwriteExistingContentItems %>" /></td></tr>
</table>
</asp:Content>
