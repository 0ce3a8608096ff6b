<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Datasources" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewDataSource %>" />
<asp:GridView ID="grdDatasources" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoDataSources %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="DatasourceEdit.aspx?ID=<%# Eval("DataServiceGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ProviderName" />
</Columns>
</asp:GridView>
</asp:Content>
