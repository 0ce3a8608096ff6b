<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.TaskHistory" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<table><tr><td><asp:Label ID="lblProjectName" runat="server" Text="<%$ Resources:Strings, ProjectName %>" /></td><td><asp:Label ID="txtProjectName" runat="server" /></td></tr></table>
<asp:GridView ID="grdTaskHistory" runat="server" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoHistory %>">
<Columns>
<asp:BoundField DataField="StateName" />
<asp:BoundField DataField="DateCreated" />
<asp:TemplateField><ItemTemplate><%# AssignedToDisplayName((Cybevex.Model.TaskListStateAssignedType)Eval("AssignedType"), (string)Eval("AssignedToUsername"), (string)Eval("AssignedToName"), (string)Eval("AssignedToGroup"), (string)Eval("LockedByUsername"), (string)Eval("LockedByName")) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="DateCompleted" />
</Columns>
</asp:GridView>
</asp:Content>
