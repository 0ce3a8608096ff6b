<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DateSelect" %>
<html>
<head>
<title><asp:Literal runat="server" Text="<%$ Resources:Strings, SelectDate %>" /></title>
</head>
<body>
<form id="Form1" runat="server">
<asp:HiddenField ID="hidCurrentSelected" runat="server" />
<table>
<tr id="monthrow" runat="server"><td><asp:Literal runat="server" Text="<%$ Resources:Strings, ChooseMonth %>" /></td><td><asp:DropDownList ID="ddlMonth" runat="server" AutoPostBack="true" /></td></tr>
<tr id="yearrow" runat="server"><td><asp:Literal runat="server" Text="<%$ Resources:Strings, ChooseYear %>" /></td><td><asp:DropDownList ID="ddlYear" runat="server" AutoPostBack="true" /></td></tr>
</table>
<asp:Calendar ID="CalCalendar" runat="server" />
<asp:Label ID="lblError" runat="server" />
</form>
</body>
</html>
