<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Groups" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:GridView ID="grdGroups" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="GroupEdit.aspx?GroupGuid=<%# Eval("GroupGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="IsSystemGroup" />
</Columns>
</asp:GridView>
</asp:Content>
