<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DateSelect" %>
<html>
<head>
</head>
<body>
<form id="Form1" runat="server">
<asp:HiddenField ID="hidCurrentSelected" runat="server" />
<asp:Calendar ID="CalCalendar" runat="server" />
<table><tr id="monthrow" runat="server"></tr></table>
<asp:DropDownList ID="ddlMonth" runat="server" AutoPostBack="true" />
<table><tr id="yearrow" runat="server"></tr></table>
<asp:DropDownList ID="ddlYear" runat="server" AutoPostBack="true" />
<asp:Label ID="lblError" runat="server" />
</form>
</body>
</html>
