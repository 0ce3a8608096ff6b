<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DatasourceEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnTestConnection" runat="server" Text="<%$ Resources:Strings, TestConnection %>" />
<div id="divObjects" runat="server"><asp:Button ID="btnObjects" runat="server" Text="<%$ Resources:Strings, DataObjects %>" CausesValidation="false" /></div>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td>
<td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr><td><asp:Label ID="lblConnectionType" runat="server" AssociatedControlID="lstConnectionType" Text="<%$ Resources:Strings, ConnectionType %>" /></td>
<td><asp:DropDownList ID="lstConnectionType" runat="server" AutoPostBack="true" /></td></tr>
<tr id="rowId" runat="server"><td><asp:Label ID="lblId" runat="server" Text="<%$ Resources:Strings, ID %>" /></td>
<td><asp:Label ID="lblDataServiceGuid" runat="server" /></td></tr>
<tr id="dseConnectionAttributes" runat="server"><td><asp:Label ID="lblConnectionAttributes" runat="server" AssociatedControlID="txtConnectionAttributes" Text="<%$ Resources:Strings, ConnectionAttributes %>" /></td>
<td><asp:TextBox ID="txtConnectionAttributes" runat="server" /></td></tr>
<tr id="dseSchema" runat="server"><td><asp:Label ID="lblSchema" runat="server" AssociatedControlID="filSchema" Text="<%$ Resources:Strings, Schema %>" /></td>
<td><asp:HyperLink ID="hypSchemaDownload" runat="server" Visible="false" Text="<%$ Resources:Strings, Download %>" />
<asp:Label ID="lblSchemaFileName" runat="server" />
<asp:LinkButton ID="lnkSchemaRemove" runat="server" Visible="false" CausesValidation="false" Text="<%$ Resources:Strings, Remove %>" />
<asp:FileUpload ID="filSchema" runat="server" />
<asp:LinkButton ID="lnkSchemaUpload" runat="server" CausesValidation="false" Text="<%$ Resources:Strings, Upload %>" />
<asp:HiddenField ID="hdnRemoveSchema" runat="server" Value="false" /></td></tr>
<tr id="dseDefaultData" runat="server"><td><asp:Label ID="lblDefaultData" runat="server" AssociatedControlID="filDefaultData" Text="<%$ Resources:Strings, DefaultData %>" /></td>
<td><asp:HyperLink ID="hypDefaultDataDownload" runat="server" Visible="false" Text="<%$ Resources:Strings, Download %>" />
<asp:Label ID="lblDefaultDataFileName" runat="server" />
<asp:LinkButton ID="lnkDefaultDataRemove" runat="server" Visible="false" CausesValidation="false" Text="<%$ Resources:Strings, Remove %>" />
<asp:FileUpload ID="filDefaultData" runat="server" />
<asp:LinkButton ID="lnkDefaultDataUpload" runat="server" CausesValidation="false" Text="<%$ Resources:Strings, Upload %>" />
<asp:HiddenField ID="hdnRemoveDefaultData" runat="server" Value="false" /></td></tr>
<tr id="dseExportConnectionAttributes" runat="server"><td></td>
<td><asp:CheckBox ID="chkExportConnectionAttributes" runat="server" Text="<%$ Resources:Strings, ExportConnectionAttributes %>" /> <asp:Label ID="lblExportConnectionAttributesHelp" runat="server" /></td></tr>
<tr id="dseExportDefaultData" runat="server"><td></td>
<td><asp:CheckBox ID="chkExportDefaultData" runat="server" Text="<%$ Resources:Strings, ExportDefaultData %>" /> <asp:Label ID="lblExportDefaultDataHelp" runat="server" /></td></tr>
<tr id="dseCredentials" runat="server"><td colspan="2"><asp:Literal runat="server" Text="<%$ Resources:Strings, Credentials %>" /></td></tr>
<tr id="dseCredentialsOptions" runat="server"><td></td><td>
<asp:RadioButton ID="optNoCredentials" runat="server" GroupName="Credentials" Text="<%$ Resources:Strings, NoCredentials %>" /><br />
<asp:RadioButton ID="optConnectWithProvided" runat="server" GroupName="Credentials" Text="<%$ Resources:Strings, ConnectWithProvided %>" />
<table id="tblUsernameAndPassword" runat="server">
<tr><td><asp:Label ID="lblUserName" runat="server" AssociatedControlID="txtUserName" Text="<%$ Resources:Strings, Username %>" /></td><td><asp:TextBox ID="txtUserName" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblPassword" runat="server" AssociatedControlID="txtPassword" Text="<%$ Resources:Strings, Password %>" /></td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td></tr>
</table>
<asp:RadioButton ID="optWindowsAuthentication" runat="server" GroupName="Credentials" Text="<%$ Resources:Strings, WindowsAuthentication %>" /><br />
<asp:RadioButton ID="optAccessToken" runat="server" GroupName="Credentials" Text="<%$ Resources:Strings, AccessToken %>" />
</td></tr>
</table>
<script type="text/javascript">
// The user name and password boxes are for the "connect with provided credentials" option only.
function checkFields() {
    var provided = document.getElementById('<%= optConnectWithProvided.ClientID %>');
    var on = provided != null && provided.checked;
    var boxes = ['<%= txtUserName.ClientID %>', '<%= txtPassword.ClientID %>'];
    for (var i = 0; i < boxes.length; i++) {
        var box = document.getElementById(boxes[i]);
        if (box) box.disabled = !on;
    }
}
</script>
</asp:Content>
