<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentItemEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Literal ID="litProjects" runat="server" />
<asp:Button ID="btnVersions" runat="server" Text="<%$ Resources:Strings, ContentVersions %>" CausesValidation="false" />
<asp:Button ID="btnProjects" runat="server" Text="<%$ Resources:Strings, RelatedProjects %>" CausesValidation="false" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td>
<td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr id="trLocation" runat="server"><td><asp:Label ID="lblLocation" runat="server" AssociatedControlID="lstLocation" Text="<%$ Resources:Strings, Location %>" /></td>
<td><asp:DropDownList ID="lstLocation" runat="server" AutoPostBack="true" /></td></tr>
<tr><td><asp:Label ID="lblDescription" runat="server" AssociatedControlID="txtDescription" Text="<%$ Resources:Strings, Description %>" /></td>
<td><asp:TextBox ID="txtDescription" runat="server" /></td></tr>
<tr id="trScale" runat="server" visible="false"><td><asp:Label ID="lblScale" runat="server" AssociatedControlID="txtScale" Text="<%$ Resources:Strings, Scale %>" /></td>
<td><asp:TextBox ID="txtScale" runat="server" /> <asp:CompareValidator ID="valScale" runat="server" ControlToValidate="txtScale" Operator="DataTypeCheck" Type="Integer" Enabled="false" ErrorMessage="<%$ Resources:Strings, NumericType %>" /></td></tr>
<tr><td><asp:Label ID="lblCategory" runat="server" AssociatedControlID="lstCategory" Text="<%$ Resources:Strings, Category %>" /></td>
<td><asp:DropDownList ID="lstCategory" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFolder" runat="server" AssociatedControlID="lstFolder" Text="<%$ Resources:Strings, Folder %>" /></td>
<td><asp:DropDownList ID="lstFolder" runat="server" /></td></tr>
<tr id="trNewBinary" runat="server"><td><asp:Label ID="lblNewBinary" runat="server" AssociatedControlID="fileSelecter" /></td>
<td><asp:FileUpload ID="fileSelecter" runat="server" /> <asp:CustomValidator ID="valFileFormat" runat="server" Enabled="false" /></td></tr>
<tr id="trText" runat="server" visible="false"><td><asp:Label ID="lblText" runat="server" AssociatedControlID="txtText" Text="<%$ Resources:Strings, Text %>" /></td>
<td><asp:TextBox ID="txtText" runat="server" TextMode="MultiLine" Rows="10" /><asp:HiddenField ID="hidTextChanged" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblComment" runat="server" AssociatedControlID="txtComment" Text="<%$ Resources:Strings, VersionComment %>" /></td>
<td><asp:TextBox ID="txtComment" runat="server" /></td></tr>
<tr id="trLink" runat="server" visible="false"><td><asp:Label ID="lblLink" runat="server" AssociatedControlID="txtLink" Text="<%$ Resources:Strings, Link %>" /></td>
<td><asp:TextBox ID="txtLink" runat="server" /></td></tr>
</table>
<a id="lnkDownload" runat="server" visible="false" href="~/GetFragment.ashx"></a>
<img id="imgDisplay" runat="server" visible="false" src="~/GetImage.ashx?Guid=" alt="" />
<script type="text/javascript">
function resizeImage() {
    var width = <%= OriginalWidth() %>, height = <%= OriginalHeight() %>;
    var img = document.getElementById('<%= imgDisplay.ClientID %>');
    var box = document.getElementById('<%= txtScale.ClientID %>');
    if (!img || !box || width <= 0 || height <= 0) return;
    var scale = parseFloat(box.value);
    if (!(scale > 0)) scale = 100;
    img.width = Math.round(width * scale / 100);
    img.height = Math.round(height * scale / 100);
}
</script>
</asp:Content>
