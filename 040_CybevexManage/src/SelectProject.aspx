<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SelectProject" %>
<asp:Repeater ID="rpProjects" runat="server" />
