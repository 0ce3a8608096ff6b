<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ctlCustomField" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<table><tr id="trCustom" runat="server"></tr></table>
<asp:Literal ID="lblTitle" runat="server" />
<asp:TextBox ID="txtCustomValue" runat="server" />
<uc:ctlDate ID="dteCustomDate" runat="server" />
<div id="spnImg" runat="server"></div>
<img id="imgPreview" runat="server" />
<asp:FileUpload ID="filCustomImage" runat="server" />
<asp:HiddenField ID="hidCustomFieldID" runat="server" />
