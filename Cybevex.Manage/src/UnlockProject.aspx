<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.UnlockProject" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnUnlock" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<table><tr><td><asp:Label ID="litComment" runat="server" AssociatedControlID="txtComment" /></td><td><asp:TextBox ID="txtComment" runat="server" /></td></tr></table>
</asp:Content>
