<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Groups" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:GridView ID="grdGroups" runat="server" />
</asp:Content>
