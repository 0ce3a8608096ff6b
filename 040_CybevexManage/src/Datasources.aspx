<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Datasources" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:GridView ID="grdDatasources" runat="server" />
</asp:Content>
