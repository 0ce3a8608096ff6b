<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ConnectorSettings" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<div id="msg" runat="server" visible="false"></div>
<table>
<tr><td><asp:Label ID="lblConnector" runat="server" AssociatedControlID="lstConnectorSettings" Text="<%$ Resources:Strings, Connector %>" /></td>
<td><asp:DropDownList ID="lstConnectorSettings" runat="server" AutoPostBack="true" /></td></tr>
<asp:Repeater ID="rptElements" runat="server"><ItemTemplate><tr><td><%# TranslateResourcesTerm((string)Eval("Description")) %></td><td><asp:TextBox ID="txtConnectorSettingsElementTypeVal" runat="server" Text='<%# Eval("ElementValue") %>' /></td></tr></ItemTemplate></asp:Repeater>
</table>
<asp:Label ID="lblNone" runat="server" Visible="false" Text="<%$ Resources:Strings, None %>" />
</asp:Content>
