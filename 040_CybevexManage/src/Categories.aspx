<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Categories" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:GridView ID="grdCategories" runat="server" />
</asp:Content>
