<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Groups" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewGroup %>" />
<asp:GridView ID="grdGroups" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoGroups %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="GroupEdit.aspx?GroupGuid=<%# Eval("GroupGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetGroupType((bool)Eval("IsExternalGroup"))) %></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
