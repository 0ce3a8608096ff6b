<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ctlDate" %>
<asp:TextBox ID="txtDate" runat="server" />
<asp:HyperLink ID="lnkPickDate" runat="server" ToolTip="<%$ Resources:Strings, SelectDate %>"><asp:Image ID="imgCal" runat="server" AlternateText="<%$ Resources:Strings, SelectDate %>" /></asp:HyperLink>
