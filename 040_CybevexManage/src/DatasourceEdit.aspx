<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DatasourceEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnTestConnection" runat="server" />
<div id="divObjects" runat="server"></div>
<asp:Button ID="btnObjects" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<asp:Label ID="lblConnectionType" runat="server" />
<asp:DropDownList ID="lstConnectionType" runat="server" AutoPostBack="true" />
<table><tr id="rowId" runat="server"></tr></table>
<asp:Label ID="lblId" runat="server" />
<asp:Label ID="lblDataServiceGuid" runat="server" />
<table><tr id="dseConnectionAttributes" runat="server"></tr></table>
<asp:Label ID="lblConnectionAttributes" runat="server" />
<asp:TextBox ID="txtConnectionAttributes" runat="server" />
<table><tr id="dseSchema" runat="server"></tr></table>
<asp:Label ID="lblSchema" runat="server" />
<asp:HyperLink ID="hypSchemaDownload" runat="server" />
<asp:Label ID="lblSchemaFileName" runat="server" />
<asp:LinkButton ID="lnkSchemaRemove" runat="server" />
<asp:LinkButton ID="lnkSchemaUpload" runat="server" />
<asp:FileUpload ID="filSchema" runat="server" />
<asp:HiddenField ID="hdnRemoveSchema" runat="server" />
<table><tr id="dseDefaultData" runat="server"></tr></table>
<asp:Label ID="lblDefaultData" runat="server" />
<asp:HyperLink ID="hypDefaultDataDownload" runat="server" />
<asp:Label ID="lblDefaultDataFileName" runat="server" />
<asp:LinkButton ID="lnkDefaultDataRemove" runat="server" />
<asp:LinkButton ID="lnkDefaultDataUpload" runat="server" />
<asp:FileUpload ID="filDefaultData" runat="server" />
<asp:HiddenField ID="hdnRemoveDefaultData" runat="server" />
<table><tr id="dseExportConnectionAttributes" runat="server"></tr></table>
<asp:CheckBox ID="chkExportConnectionAttributes" runat="server" />
<asp:Label ID="lblExportConnectionAttributesHelp" runat="server" />
<table><tr id="dseExportDefaultData" runat="server"></tr></table>
<asp:CheckBox ID="chkExportDefaultData" runat="server" />
<asp:Label ID="lblExportDefaultDataHelp" runat="server" />
<table><tr id="dseCredentials" runat="server"></tr></table>
<table><tr id="dseCredentialsOptions" runat="server"></tr></table>
<asp:RadioButton ID="optConnectWithProvided" runat="server" />
<table id="tblUsernameAndPassword" runat="server"></table>
<asp:Label ID="lblUserName" runat="server" />
<asp:TextBox ID="txtUserName" runat="server" />
<asp:Label ID="lblPassword" runat="server" />
<asp:TextBox ID="txtPassword" runat="server" />
<asp:RadioButton ID="optWindowsAuthentication" runat="server" />
<asp:RadioButton ID="optAccessToken" runat="server" />
<asp:RadioButton ID="optNoCredentials" runat="server" />
</asp:Content>
