<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SelectFolder" %>
<asp:Repeater ID="rpFolders" runat="server" />
