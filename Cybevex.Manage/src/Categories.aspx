<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Categories" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewCategory %>" />
<asp:GridView ID="grdCategories" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoCategories %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CategoryEdit.aspx?ID=<%# Eval("CategoryId") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
