<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ctlTime" %>
<asp:TextBox ID="txtTime" runat="server" />
