<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DataObjectsPage" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:GridView ID="grdDataobjects" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="DataObjectEdit.aspx?ID=<%# Eval("DataObjectGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("DisplayName")) %></a></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ObjectType" />
</Columns>
</asp:GridView>
</asp:Content>
