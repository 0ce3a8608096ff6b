<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DataObjectEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<div id="fieldWarning" runat="server"></div>
<asp:CustomValidator ID="valSchemaFields" runat="server" />
<asp:CustomValidator ID="valDisplayFields" runat="server" />
<asp:Label ID="lblObjectType" runat="server" />
<asp:DropDownList ID="lstObjectType" runat="server" AutoPostBack="true" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<asp:Label ID="lblDisplayObjectName" runat="server" />
<asp:TextBox ID="txtDisplayObjectName" runat="server" />
<asp:RequiredFieldValidator ID="valDisplay" runat="server" ControlToValidate="txtDisplayObjectName" />
<table><tr id="trMergeSource" runat="server"></tr></table>
<asp:Label ID="lblMergeSource" runat="server" />
<asp:CheckBox ID="chkMergeSource" runat="server" />
<table><tr id="trCache" runat="server"></tr></table>
<asp:Label ID="lblAllowCache" runat="server" />
<asp:Label ID="lblMobileChaceHelp" runat="server" />
<asp:CheckBox ID="chkAllowCache" runat="server" />
<table><tr id="trRefreshRate" runat="server"></tr></table>
<asp:Label ID="lblCacheRefreshRate" runat="server" />
<asp:TextBox ID="txtRefreshRate" runat="server" />
<asp:CustomValidator ID="valCacheDuration" runat="server" OnServerValidate="ValidateTimeSpan" ControlToValidate="txtRefreshRate" />
<table><tr id="trCacheWarning" runat="server"></tr></table>
<asp:Label ID="lblCacheWarning" runat="server" />
<asp:TextBox ID="txtCacheWarning" runat="server" />
<asp:CustomValidator ID="valCacheWarning" runat="server" OnServerValidate="ValidateTimeSpan" ControlToValidate="txtCacheWarning" />
<asp:Label ID="lblCacheWarningMessage" runat="server" />
<asp:TextBox ID="txtCacheWarningMessage" runat="server" />
<table><tr id="trCacheExpiry" runat="server"></tr></table>
<asp:Label ID="lblCacheExpiry" runat="server" />
<asp:Label ID="lblCacheExpiryHelp" runat="server" />
<asp:TextBox ID="txtCacheExpiry" runat="server" />
<asp:CustomValidator ID="valVacheExpiry" runat="server" OnServerValidate="ValidateTimeSpan" ControlToValidate="txtCacheExpiry" />
<table><tr id="trCacheUseAnswerFile" runat="server"></tr></table>
<asp:Label ID="lblCacheUseAnswerFile" runat="server" />
<asp:Label ID="lblAnswerFileDataHelp" runat="server" />
<asp:CheckBox ID="chkUseAnswerFileData" runat="server" />
<table id="tblFilterFields" runat="server"></table>
<select id="lstAvailableFilterFields" runat="server"></select>
<select id="lstFilterFields" runat="server"></select>
<table id="tblSchemaFields" runat="server"></table>
<select id="lstAvailableSchemaFields" runat="server"></select>
<select id="lstSchemaFields" runat="server"></select>
<table id="tblDisplayFields" runat="server"></table>
<select id="lstAvailableDisplayFields" runat="server"></select>
<select id="lstDisplayFields" runat="server"></select>
</asp:Content>
