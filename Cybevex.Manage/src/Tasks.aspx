<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Tasks" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<table>
<tr><td><asp:Label ID="litProject" runat="server" AssociatedControlID="txtProject" Text="<%$ Resources:Strings, Project %>" /></td><td><asp:TextBox ID="txtProject" runat="server" /></td>
<td><asp:Label ID="litUser" runat="server" AssociatedControlID="txtUser" /></td><td><asp:TextBox ID="txtUser" runat="server" /></td></tr>
<tr><td><asp:Label ID="litLastName" runat="server" AssociatedControlID="txtLastName" Text="<%$ Resources:Strings, LastName %>" /></td><td><asp:TextBox ID="txtLastName" runat="server" /></td>
<td><asp:Label ID="litFirstName" runat="server" AssociatedControlID="txtFirstName" Text="<%$ Resources:Strings, FirstName %>" /></td><td><asp:TextBox ID="txtFirstName" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, From %>" /></td><td><uc:ctlDate ID="dteFrom" runat="server" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, UntilString %>" /></td><td><uc:ctlDate ID="dteTo" runat="server" /></td></tr>
<tr><td><asp:Label ID="litIncludeTerminated" runat="server" AssociatedControlID="chkIncludeTerminated" Text="<%$ Resources:Strings, IncludeTerminated %>" /></td><td><asp:CheckBox ID="chkIncludeTerminated" runat="server" /></td>
<td></td><td><asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" /></td></tr>
</table>
<asp:GridView ID="grdTaskList" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoResults %>">
<Columns>
<asp:BoundField DataField="DateCreated" />
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetAssignedToName((string)Eval("AssignedTo"), (Guid)Eval("AssignedGuid"), (Cybevex.Model.TaskListStateAssignedType)Eval("AssignedType"), (Guid)Eval("LockedByUserGuid"))) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ProjectName" />
<asp:TemplateField><ItemTemplate><asp:HyperLink runat="server" NavigateUrl='<%# "~/TaskHistory.aspx?ID=" + Eval("TaskListId") %>' Text="<%$ Resources:Strings, History %>" /><asp:PlaceHolder runat="server" Visible='<%# (bool)Eval("IsOpen") %>'> |
<asp:HyperLink runat="server" NavigateUrl='<%# "~/Reassign.aspx?ID=" + Eval("TaskListStateId") %>' Text="<%$ Resources:Strings, Reassign %>" /> |
<asp:LinkButton runat="server" CommandName="Unlock" CommandArgument='<%# Eval("TaskListStateId") %>' Text="<%$ Resources:Strings, Unlock %>" /> |
<asp:LinkButton runat="server" CommandName="Abort" CommandArgument='<%# Eval("TaskListStateId") %>' Text="<%$ Resources:Strings, Terminate %>" OnClientClick='<%# "return confirm(" + System.Web.HttpUtility.JavaScriptStringEncode((string)GetGlobalResourceObject("Strings", "ConfirmTerminate"), true) + ");" %>' /></asp:PlaceHolder></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
