<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Security" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:GridView ID="grdRoles" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="SecurityEdit.aspx?ID=<%# Eval("RoleGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Description")) %></a></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
