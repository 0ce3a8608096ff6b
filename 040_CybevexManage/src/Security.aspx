<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Security" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:GridView ID="grdRoles" runat="server" />
</asp:Content>
