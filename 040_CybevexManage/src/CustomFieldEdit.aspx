<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.CustomFieldEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:HiddenField ID="fieldId" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblTitle" runat="server" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:RequiredFieldValidator ID="valTitle" runat="server" ControlToValidate="txtTitle" />
<asp:Label ID="lblLocation" runat="server" />
<asp:DropDownList ID="lstLocation" runat="server" OnSelectedIndexChanged="lstLocation_SelectedIndexChanged" AutoPostBack="true" />
<table><tr id="trType" runat="server"></tr></table>
<asp:Label ID="lblType" runat="server" />
<asp:DropDownList ID="lstType" runat="server" />
</asp:Content>
