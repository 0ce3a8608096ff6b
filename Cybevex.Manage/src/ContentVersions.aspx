<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentVersions" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<script type="text/javascript">
var count = 0;
function versionChecked(box) {
    count += box.checked ? 1 : -1;
    var compare = document.getElementById('<%= btnCompare.ClientID %>');
    if (compare) compare.disabled = (count != 2);
}
</script>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:Button ID="btnCompare" runat="server" Text="<%$ Resources:Strings, Compare %>" ToolTip="<%$ Resources:Strings, CompareTooltip %>" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<div id="msg" runat="server"></div>
<cc:PagedGridView ID="grdVersions" runat="server" AutoGenerateColumns="false" DataSourceID="odsVersions">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="chkVersion" value="<%# Eval("Version") %>" onclick="versionChecked(this);" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, DateModified %>"><ItemTemplate><asp:LinkButton ID="lnkExport" runat="server" CommandName="Export" CommandArgument='<%# Eval("Version") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ModifiedBy" HeaderText="<%$ Resources:Strings, ModifiedBy %>" />
<asp:TemplateField HeaderText="<%$ Resources:Strings, Approved %>"><ItemTemplate><%# GetApprovedText((Cybevex.Library.ContentVersion)Container.DataItem) %> <asp:LinkButton ID="lnkApprove" runat="server" Visible="false" CommandName="Approve" CommandArgument='<%# Eval("Version") %>' Text="<%$ Resources:Strings, Approve %>" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, Comment %>"><ItemTemplate><%# GetComment(Eval("VersionComment") ?? "", Eval("ImportModifiedDateUtc")) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton runat="server" CommandName="Restore" CommandArgument='<%# Eval("Version") %>' Text="<%$ Resources:Strings, Restore %>" /></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsVersions" runat="server" TypeName="Cybevex.Library.LibraryService" SelectMethod="GetContentVersions">
<SelectParameters>
<asp:Parameter Name="ProviderName" Type="String" />
<asp:Parameter Name="ContentItemGuid" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
