<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Users" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNew" runat="server" Text="<%$ Resources:Strings, NewUser %>" />
<div id="ExportDiv" runat="server"><asp:Button ID="btnExport" runat="server" Text="<%$ Resources:Strings, Export %>" /></div>
<asp:Button ID="btnSync" runat="server" Text="<%$ Resources:Strings, Sync %>" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<table>
<tr><td><asp:Label ID="litUserName" runat="server" AssociatedControlID="txtUserName" /></td><td><asp:TextBox ID="txtUserName" runat="server" /></td>
<td><asp:Label ID="litPleaseEnter" runat="server" AssociatedControlID="lstUserGroup" Text="<%$ Resources:Strings, Group %>" /></td><td><asp:DropDownList ID="lstUserGroup" runat="server" /></td></tr>
<tr><td><asp:Label ID="litFirstName" runat="server" AssociatedControlID="txtFirstName" Text="<%$ Resources:Strings, FirstName %>" /></td><td><asp:TextBox ID="txtFirstName" runat="server" /></td>
<td><asp:Label ID="lblShowActive" runat="server" AssociatedControlID="lstShowActive" Text="<%$ Resources:Strings, Show %>" /></td><td><asp:DropDownList ID="lstShowActive" runat="server" /></td></tr>
<tr><td><asp:Label ID="litLastName" runat="server" AssociatedControlID="txtLastName" Text="<%$ Resources:Strings, LastName %>" /></td><td><asp:TextBox ID="txtLastName" runat="server" /></td>
<td></td><td><asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" /></td></tr>
</table>
<cc:PagedGridView ID="grdUsers" runat="server" AutoGenerateColumns="false" DataSourceID="odsUsers" DataKeyNames="UserGuid" EmptyDataText="<%$ Resources:Strings, NoUsers %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="UserEdit.aspx?ID=<%# Eval("UserId") %>&amp;UserGuid=<%# Eval("UserGuid") %>"><%# DisplayUserName((Cybevex.Model.User)Container.DataItem) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# DisplayFirstName((Cybevex.Model.User)Container.DataItem) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, LastName %>"><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(((Cybevex.Model.User)Container.DataItem).AddressDetails?.LastName) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="<%$ Resources:Strings, Roles %>"><ItemTemplate><%# DisplayRoles((Cybevex.Model.User)Container.DataItem) %></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsUsers" runat="server" TypeName="Cybevex.Controller.UserController" SelectMethod="GetUsers">
<SelectParameters>
<asp:Parameter Name="BusinessUnitGuid" Type="Object" />
<asp:ControlParameter Name="searchGroup" ControlID="lstUserGroup" PropertyName="SelectedValue" Type="Int32" />
<asp:ControlParameter Name="searchUserName" ControlID="txtUserName" PropertyName="Text" Type="String" ConvertEmptyStringToNull="false" />
<asp:ControlParameter Name="searchFirstName" ControlID="txtFirstName" PropertyName="Text" Type="String" ConvertEmptyStringToNull="false" />
<asp:ControlParameter Name="searchLastName" ControlID="txtLastName" PropertyName="Text" Type="String" ConvertEmptyStringToNull="false" />
<asp:ControlParameter Name="showActive" ControlID="lstShowActive" PropertyName="SelectedValue" Type="Int32" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
