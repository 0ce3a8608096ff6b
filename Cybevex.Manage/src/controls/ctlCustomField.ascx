<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ctlCustomField" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<table><tr id="trCustom" runat="server"><td><asp:Literal ID="lblTitle" runat="server" /></td>
<td><asp:TextBox ID="txtCustomValue" runat="server" />
<uc:ctlDate ID="dteCustomDate" runat="server" Visible="false" />
<div id="spnImg" runat="server" visible="false"><img id="imgPreview" runat="server" src="~/GetImage.ashx?Thumb=1" alt="" />
<asp:FileUpload ID="filCustomImage" runat="server" /></div>
<asp:HiddenField ID="hidCustomFieldID" runat="server" /></td></tr></table>
