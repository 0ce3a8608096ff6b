<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Definitions" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<table>
<tr><td><asp:Label ID="litName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td><td colspan="3"><asp:TextBox ID="txtName" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, DateCreated %>" /></td><td><uc:ctlDate ID="dteFrom" runat="server" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, UntilString %>" /></td><td><uc:ctlDate ID="dteTo" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, NextRunDate %>" /></td><td><uc:ctlDate ID="dteNextFrom" runat="server" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, UntilString %>" /></td><td><uc:ctlDate ID="dteNextTo" runat="server" /></td></tr>
</table>
<asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" />
<cc:PagedGridView ID="grdDefinitions" runat="server" AutoGenerateColumns="false" DataSourceID="odsDefs" EmptyDataText="<%$ Resources:Strings, NoResults %>">
<Columns>
<asp:TemplateField><ItemTemplate><a href="DefinitionDetails.aspx?JobDefinitionId=<%# Eval("JobDefinitionId") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# GetUserName((Guid)Eval("OwnerGuid")) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="DateCreatedUtc" />
<asp:BoundField DataField="NextRunDateUtc" />
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsDefs" runat="server" TypeName="Cybevex.Controller.JobController" SelectMethod="GetJobDefinitionsBySearch">
<SelectParameters>
<asp:Parameter Name="BusinessUnitGuid" Type="Object" />
<asp:ControlParameter Name="name" ControlID="txtName" PropertyName="Text" Type="String" ConvertEmptyStringToNull="false" />
<asp:Parameter Name="DateCreatedFrom" Type="DateTime" />
<asp:Parameter Name="DateCreatedTo" Type="DateTime" />
<asp:Parameter Name="NextRunFrom" Type="DateTime" />
<asp:Parameter Name="NextRunTo" Type="DateTime" />
<asp:Parameter Name="sortExpression" Type="String" DefaultValue="" ConvertEmptyStringToNull="false" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
