<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.CustomFields" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewCustomField %>" />
<div id="msg" runat="server" visible="false"></div>
<asp:HiddenField ID="hidTabPage" runat="server" />
<asp:HiddenField ID="hidTab" runat="server" />
<div id="tabResponseMetadata" runat="server"><asp:Literal runat="server" Text="<%$ Resources:Strings, ResponseMetadata %>" /></div>
<div id="pageResponseMetadata" runat="server">
<asp:GridView ID="grdResponseMetadata" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoCustomFields %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("ResponseMetadataFieldGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</div>
<div id="tabUser" runat="server"><asp:Literal runat="server" Text="<%$ Resources:Strings, User %>" /></div>
<div id="pageUser" runat="server">
<asp:GridView ID="grdUserCustomFields" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoCustomFields %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("Id") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetValidationType(Eval("ValidationType", "{0:D}"))) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, FieldLength %>"><ItemTemplate><%# GetFieldLength(Eval("ValidationType", "{0:D}"), Eval("FieldLength", "{0}")) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, Location %>"><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetLocation(Eval("Location", "{0}"))) %></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</div>
<div id="tabGroup" runat="server"><asp:Literal runat="server" Text="<%$ Resources:Strings, GroupAddress %>" /></div>
<div id="pageGroup" runat="server">
<asp:GridView ID="grdGroupCustomFields" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoCustomFields %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("Id") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetValidationType(Eval("ValidationType", "{0:D}"))) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, FieldLength %>"><ItemTemplate><%# GetFieldLength(Eval("ValidationType", "{0:D}"), Eval("FieldLength", "{0}")) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, Location %>"><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetLocation(Eval("Location", "{0}"))) %></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</div>
<div id="tabContact" runat="server"><asp:Literal runat="server" Text="<%$ Resources:Strings, Contacts %>" />
<div id="pageContact" runat="server">
<asp:GridView ID="grdContactCustomFields" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoCustomFields %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("Id") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetValidationType(Eval("ValidationType", "{0:D}"))) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, FieldLength %>"><ItemTemplate><%# GetFieldLength(Eval("ValidationType", "{0:D}"), Eval("FieldLength", "{0}")) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, Location %>"><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetLocation(Eval("Location", "{0}"))) %></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</div>
</div>
</asp:Content>
