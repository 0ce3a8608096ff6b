<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ViewMessages" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<asp:GridView ID="grdMessages" runat="server" AutoGenerateColumns="false" DataSourceID="datMessages"><Columns><asp:TemplateField><ItemTemplate><%# GetDescription(XPath("@Description").ToString()) %></ItemTemplate></asp:TemplateField><asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetLevelString(XPath("@Level").ToString())) %></ItemTemplate></asp:TemplateField></Columns></asp:GridView>
<asp:XmlDataSource ID="datMessages" runat="server" XPath="/Messages/Message" EnableCaching="false" />
</asp:Content>
