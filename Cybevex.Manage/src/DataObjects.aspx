<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DataObjectsPage" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewDataObject %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:GridView ID="grdDataobjects" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoDataObjects %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="DataObjectEdit.aspx?DatasourceId=<%# Eval("DataServiceGuid") %>&amp;ID=<%# Eval("DataObjectGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("DisplayName")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetObjectType((Guid)Eval("ObjectType"))) %></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
