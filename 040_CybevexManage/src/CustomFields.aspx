<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.CustomFields" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNew" runat="server" />
<div id="msg" runat="server"></div>
<asp:HiddenField ID="hidTabPage" runat="server" />
<asp:HiddenField ID="hidTab" runat="server" />
<div id="tabResponseMetadata" runat="server"></div>
<div id="tabUser" runat="server"></div>
<div id="tabGroup" runat="server"></div>
<div id="tabContact" runat="server"></div>
<div id="pageResponseMetadata" runat="server"></div>
<asp:GridView ID="grdResponseMetadata" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("ResponseMetadataFieldGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
<div id="pageUser" runat="server"></div>
<asp:GridView ID="grdUserCustomFields" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("Id") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></a></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ValidationType" />
</Columns>
</asp:GridView>
<div id="pageGroup" runat="server"></div>
<asp:GridView ID="grdGroupCustomFields" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("Id") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></a></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ValidationType" />
</Columns>
</asp:GridView>
<div id="pageContact" runat="server"></div>
<asp:GridView ID="grdContactCustomFields" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><a href="CustomFieldEdit.aspx?ID=<%# Eval("Id") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Title")) %></a></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ValidationType" />
</Columns>
</asp:GridView>
</asp:Content>
