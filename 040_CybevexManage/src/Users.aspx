<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Users" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnNew" runat="server" />
<div id="ExportDiv" runat="server"></div>
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnSync" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="litUserName" runat="server" />
<asp:TextBox ID="txtUserName" runat="server" />
<asp:Label ID="litPleaseEnter" runat="server" />
<asp:DropDownList ID="lstUserGroup" runat="server" />
<asp:Label ID="litFirstName" runat="server" />
<asp:TextBox ID="txtFirstName" runat="server" />
<asp:Label ID="lblShowActive" runat="server" />
<asp:DropDownList ID="lstShowActive" runat="server" />
<asp:Label ID="litLastName" runat="server" />
<asp:TextBox ID="txtLastName" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<cc:PagedGridView ID="grdUsers" runat="server" AutoGenerateColumns="false" DataSourceID="odsUsers" DataKeyNames="UserGuid">
<Columns>
<asp:TemplateField><ItemTemplate><a href="UserEdit.aspx?ID=<%# Eval("UserId") %>"><%# DisplayUserName((Cybevex.Model.User)Container.DataItem) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# DisplayFirstName((Cybevex.Model.User)Container.DataItem) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(((Cybevex.Model.User)Container.DataItem).AddressDetails?.LastName) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# DisplayRoles((Cybevex.Model.User)Container.DataItem) %></ItemTemplate></asp:TemplateField>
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
