<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Tasks" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="litProject" runat="server" />
<asp:TextBox ID="txtProject" runat="server" />
<asp:Label ID="litUser" runat="server" />
<asp:TextBox ID="txtUser" runat="server" />
<asp:Label ID="litLastName" runat="server" />
<asp:TextBox ID="txtLastName" runat="server" />
<asp:Label ID="litFirstName" runat="server" />
<asp:TextBox ID="txtFirstName" runat="server" />
<uc:ctlDate ID="dteFrom" runat="server" />
<uc:ctlDate ID="dteTo" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<asp:Label ID="litIncludeTerminated" runat="server" />
<asp:CheckBox ID="chkIncludeTerminated" runat="server" />
<asp:GridView ID="grdTaskList" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:BoundField DataField="DateCreated" />
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetAssignedToName((string)Eval("AssignedTo"), (Guid)Eval("AssignedGuid"), (Cybevex.Model.TaskListStateAssignedType)Eval("AssignedType"), (Guid)Eval("LockedByUserGuid"))) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ProjectName" />
<asp:TemplateField><ItemTemplate><a href="TaskHistory.aspx?ID=<%# Eval("TaskListId") %>">History</a><asp:PlaceHolder runat="server" Visible='<%# (bool)Eval("IsOpen") %>'> | <a href="Reassign.aspx?ID=<%# Eval("TaskListStateId") %>">Reassign</a> | <a href="Tasks.aspx?unlock=<%# Eval("TaskListStateId") %>">Unlock</a> | <a href="Tasks.aspx?abort=<%# Eval("TaskListStateId") %>">Terminate</a></asp:PlaceHolder></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</asp:Content>
