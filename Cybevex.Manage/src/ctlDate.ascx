<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ctlDate" %>
<asp:TextBox ID="txtDate" runat="server" />
<asp:HyperLink ID="lnkPickDate" runat="server" Text="<%$ Resources:Strings, SelectDate %>" />
<asp:Image ID="imgCal" runat="server" Visible="false" AlternateText="<%$ Resources:Strings, SelectDate %>" />
