<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.CustomFieldEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<asp:HiddenField ID="fieldId" runat="server" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblTitle" runat="server" AssociatedControlID="txtTitle" Text="<%$ Resources:Strings, Title %>" /></td>
<td><asp:TextBox ID="txtTitle" runat="server" /> <asp:RequiredFieldValidator ID="valTitle" runat="server" ControlToValidate="txtTitle" /></td></tr>
<tr><td><asp:Label ID="lblLocation" runat="server" AssociatedControlID="lstLocation" Text="<%$ Resources:Strings, Location %>" /></td>
<td><asp:DropDownList ID="lstLocation" runat="server" OnSelectedIndexChanged="lstLocation_SelectedIndexChanged" AutoPostBack="true" /></td></tr>
<tr id="trType" runat="server"><td><asp:Label ID="lblType" runat="server" AssociatedControlID="lstType" Text="<%$ Resources:Strings, Type %>" /></td>
<td><asp:DropDownList ID="lstType" runat="server">
<asp:ListItem Value="0" Text="<%$ Resources:Strings, Text %>" />
<asp:ListItem Value="1" Text="<%$ Resources:Strings, DateString %>" />
<asp:ListItem Value="3" Text="<%$ Resources:Strings, Image %>" />
</asp:DropDownList></td></tr>
</table>
</asp:Content>
