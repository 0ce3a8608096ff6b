<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DataObjectEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<div id="fieldWarning" runat="server" visible="false"></div>
<asp:CustomValidator ID="valSchemaFields" runat="server" />
<asp:CustomValidator ID="valDisplayFields" runat="server" />
<input type="hidden" id="hidFilterFields" name="hidFilterFields" value="[]" />
<input type="hidden" id="hidSchemaFields" name="hidSchemaFields" value="[]" />
<input type="hidden" id="hidDisplayFields" name="hidDisplayFields" value="[]" />
<table>
<tr><td><asp:Label ID="lblObjectType" runat="server" AssociatedControlID="lstObjectType" Text="<%$ Resources:Strings, ObjectType %>" /></td>
<td><asp:DropDownList ID="lstObjectType" runat="server" AutoPostBack="true" /></td></tr>
<tr><td><asp:Label ID="lblName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td>
<td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr><td><asp:Label ID="lblDisplayObjectName" runat="server" AssociatedControlID="txtDisplayObjectName" Text="<%$ Resources:Strings, DisplayName %>" /></td>
<td><asp:TextBox ID="txtDisplayObjectName" runat="server" /> <asp:RequiredFieldValidator ID="valDisplay" runat="server" ControlToValidate="txtDisplayObjectName" /></td></tr>
<tr id="trMergeSource" runat="server" visible="false"><td><asp:Label ID="lblMergeSource" runat="server" AssociatedControlID="chkMergeSource" Text="<%$ Resources:Strings, MergeSource %>" /></td>
<td><asp:CheckBox ID="chkMergeSource" runat="server" /></td></tr>
<tr id="trCache" runat="server"><td><asp:Label ID="lblAllowCache" runat="server" AssociatedControlID="chkAllowCache" Text="<%$ Resources:Strings, MobileCache %>" /></td>
<td><asp:CheckBox ID="chkAllowCache" runat="server" /> <asp:Label ID="lblMobileChaceHelp" runat="server" Text="<%$ Resources:Strings, MobileCacheHelp %>" /></td></tr>
<tr id="trRefreshRate" runat="server" visible="false"><td><asp:Label ID="lblCacheRefreshRate" runat="server" AssociatedControlID="txtRefreshRate" Text="<%$ Resources:Strings, RefreshRate %>" /></td>
<td><asp:TextBox ID="txtRefreshRate" runat="server" /> <asp:CustomValidator ID="valCacheDuration" runat="server" OnServerValidate="ValidateTimeSpan" ControlToValidate="txtRefreshRate" ErrorMessage="<%$ Resources:Strings, InvalidTime %>" /></td></tr>
<tr id="trCacheWarning" runat="server" visible="false"><td><asp:Label ID="lblCacheWarning" runat="server" AssociatedControlID="txtCacheWarning" Text="<%$ Resources:Strings, CacheWarning %>" /></td>
<td><asp:TextBox ID="txtCacheWarning" runat="server" /> <asp:CustomValidator ID="valCacheWarning" runat="server" OnServerValidate="ValidateTimeSpan" ControlToValidate="txtCacheWarning" ErrorMessage="<%$ Resources:Strings, InvalidTime %>" />
<asp:Label ID="lblCacheWarningMessage" runat="server" AssociatedControlID="txtCacheWarningMessage" Text="<%$ Resources:Strings, WarningMessage %>" /> <asp:TextBox ID="txtCacheWarningMessage" runat="server" /></td></tr>
<tr id="trCacheExpiry" runat="server" visible="false"><td><asp:Label ID="lblCacheExpiry" runat="server" AssociatedControlID="txtCacheExpiry" Text="<%$ Resources:Strings, Expiry %>" /></td>
<td><asp:TextBox ID="txtCacheExpiry" runat="server" /> <asp:CustomValidator ID="valVacheExpiry" runat="server" OnServerValidate="ValidateTimeSpan" ControlToValidate="txtCacheExpiry" ErrorMessage="<%$ Resources:Strings, InvalidTime %>" />
<asp:Label ID="lblCacheExpiryHelp" runat="server" Text="<%$ Resources:Strings, CacheExpiryHelp %>" /></td></tr>
<tr id="trCacheUseAnswerFile" runat="server" visible="false"><td><asp:Label ID="lblCacheUseAnswerFile" runat="server" AssociatedControlID="chkUseAnswerFileData" Text="<%$ Resources:Strings, CacheUseAnswerFile %>" /></td>
<td><asp:CheckBox ID="chkUseAnswerFileData" runat="server" /> <asp:Label ID="lblAnswerFileDataHelp" runat="server" Text="<%$ Resources:Strings, AnswerFileDataHelp %>" /></td></tr>
</table>
<table id="tblFilterFields" runat="server">
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, AvailableFilterFields %>" /><br /><select id="lstAvailableFilterFields" runat="server" multiple="true" size="10"></select></td>
<td><input type="button" value="<%$ Resources:Strings, AddArrow %>" runat="server" onclick="moveFields('lstAvailableFilterFields', 'lstFilterFields');" /><br />
<input type="button" value="<%$ Resources:Strings, RemoveArrow %>" runat="server" onclick="moveFields('lstFilterFields', 'lstAvailableFilterFields');" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, FilterFields %>" /><br /><select id="lstFilterFields" runat="server" multiple="true" size="10"></select></td></tr>
</table>
<table id="tblSchemaFields" runat="server">
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, AvailableSchemaFields %>" /><br /><select id="lstAvailableSchemaFields" runat="server" multiple="true" size="10"></select></td>
<td><input type="button" value="<%$ Resources:Strings, AddArrow %>" runat="server" onclick="moveFields('lstAvailableSchemaFields', 'lstSchemaFields');" /><br />
<input type="button" value="<%$ Resources:Strings, RemoveArrow %>" runat="server" onclick="moveFields('lstSchemaFields', 'lstAvailableSchemaFields');" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, SchemaFields %>" /><br /><select id="lstSchemaFields" runat="server" multiple="true" size="10"></select></td></tr>
</table>
<table id="tblDisplayFields" runat="server">
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, AvailableDisplayFields %>" /><br /><select id="lstAvailableDisplayFields" runat="server" multiple="true" size="10"></select></td>
<td><input type="button" value="<%$ Resources:Strings, AddArrow %>" runat="server" onclick="moveFields('lstAvailableDisplayFields', 'lstDisplayFields');" /><br />
<input type="button" value="<%$ Resources:Strings, RemoveArrow %>" runat="server" onclick="moveFields('lstDisplayFields', 'lstAvailableDisplayFields');" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, DisplayFields %>" /><br /><select id="lstDisplayFields" runat="server" multiple="true" size="10"></select></td></tr>
</table>
<script type="text/javascript">
var fieldLists = {
    lstAvailableFilterFields: '<%= lstAvailableFilterFields.ClientID %>', lstFilterFields: '<%= lstFilterFields.ClientID %>',
    lstAvailableSchemaFields: '<%= lstAvailableSchemaFields.ClientID %>', lstSchemaFields: '<%= lstSchemaFields.ClientID %>',
    lstAvailableDisplayFields: '<%= lstAvailableDisplayFields.ClientID %>', lstDisplayFields: '<%= lstDisplayFields.ClientID %>'
};
function fieldList(name) { return document.getElementById(fieldLists[name]); }
function moveFields(from, to) {
    var source = fieldList(from), target = fieldList(to);
    if (!source || !target) return;
    for (var i = source.options.length - 1; i >= 0; i--) {
        if (source.options[i].selected) target.appendChild(source.options[i]);
    }
}
// The selected lists go to the server as JSON (btnSave_Click reads hidFilterFields, hidSchemaFields and hidDisplayFields).
function listState(name) {
    var list = fieldList(name), fields = [];
    if (!list) return '[]';
    for (var i = 0; i < list.options.length; i++) {
        var o = list.options[i];
        fields.push({ name: o.text, display: o.getAttribute('data-n') || '', isdisplay: o.getAttribute('data-d') || '',
            req: o.getAttribute('data-r') || '', hierarchyParentName: o.value });
    }
    return JSON.stringify(fields);
}
function saveState() {
    document.getElementById('hidFilterFields').value = listState('lstFilterFields');
    document.getElementById('hidSchemaFields').value = listState('lstSchemaFields');
    document.getElementById('hidDisplayFields').value = listState('lstDisplayFields');
    for (var name in fieldLists) {
        var list = fieldList(name);
        if (list) list.selectedIndex = -1;
    }
}
</script>
</asp:Content>
