<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ViewMessages" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:GridView ID="grdMessages" runat="server" />
<asp:XmlDataSource ID="datMessages" runat="server" />
</asp:Content>
