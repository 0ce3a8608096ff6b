<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Security" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewRole %>" />
<asp:GridView ID="grdRoles" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoRoles %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="SecurityEdit.aspx?ID=<%# Eval("RoleGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Description")) %></a></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
