<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentItemEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Literal ID="litProjects" runat="server" />
<asp:Button ID="btnVersions" runat="server" />
<asp:Button ID="btnProjects" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<table><tr id="trLocation" runat="server"></tr></table>
<asp:Label ID="lblLocation" runat="server" />
<asp:DropDownList ID="lstLocation" runat="server" AutoPostBack="true" />
<asp:Label ID="lblDescription" runat="server" />
<asp:TextBox ID="txtDescription" runat="server" />
<table><tr id="trScale" runat="server"></tr></table>
<asp:Label ID="lblScale" runat="server" />
<asp:TextBox ID="txtScale" runat="server" />
<asp:CompareValidator ID="valScale" runat="server" ControlToValidate="txtScale" Operator="DataTypeCheck" Type="Integer" />
<asp:Label ID="lblCategory" runat="server" />
<asp:DropDownList ID="lstCategory" runat="server" />
<asp:Label ID="lblFolder" runat="server" />
<asp:DropDownList ID="lstFolder" runat="server" />
<table><tr id="trNewBinary" runat="server"></tr></table>
<asp:Label ID="lblNewBinary" runat="server" />
<asp:FileUpload ID="fileSelecter" runat="server" />
<asp:CustomValidator ID="valFileFormat" runat="server" />
<table><tr id="trText" runat="server"></tr></table>
<asp:Label ID="lblText" runat="server" />
<asp:TextBox ID="txtText" runat="server" />
<asp:HiddenField ID="hidTextChanged" runat="server" />
<asp:Label ID="lblComment" runat="server" />
<asp:TextBox ID="txtComment" runat="server" />
<table><tr id="trLink" runat="server"></tr></table>
<asp:Label ID="lblLink" runat="server" />
<asp:TextBox ID="txtLink" runat="server" />
<a id="lnkDownload" runat="server"></a>
<img id="imgDisplay" runat="server" />
</asp:Content>
