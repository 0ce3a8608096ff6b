<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ScheduleProject" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<%@ Register TagPrefix="uc" TagName="ctlRecurrencePattern" Src="~/RecurrencePattern.ascx" %>
<%@ Register TagPrefix="uc" TagName="ctlTime" Src="~/ctlTime.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Name %>" /></td><td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, StartDate %>" /></td><td><uc:ctlDate ID="dteStartDate" runat="server" /> <asp:CustomValidator ID="valStartDate" runat="server" ErrorMessage="<%$ Resources:Strings, InvalidStartDate %>" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, StartTime %>" /></td><td><uc:ctlTime ID="dteStartTime" runat="server" /> <asp:CustomValidator ID="valStartTime" runat="server" ErrorMessage="<%$ Resources:Strings, InvalidStartTime %>" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, DeleteAfterWait %>" /></td><td><asp:TextBox ID="txtDeleteAfterWait" runat="server" /> <asp:CompareValidator ID="valDeleteAfterWait" runat="server" ControlToValidate="txtDeleteAfterWait" Operator="DataTypeCheck" Type="Integer" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkRecurrence" runat="server" AutoPostBack="true" Text="<%$ Resources:Strings, Recurring %>" /> <asp:CustomValidator ID="valRecurrencePattern" runat="server" ErrorMessage="<%$ Resources:Strings, InvalidRecurrencePattern %>" /></td></tr>
<tr id="trRecurPattern" runat="server" visible="false"><td><asp:Literal runat="server" Text="<%$ Resources:Strings, RecurrencePattern %>" /></td><td><uc:ctlRecurrencePattern ID="RecurPattern" runat="server" /> <asp:CustomValidator ID="valEndByDate" runat="server" ErrorMessage="<%$ Resources:Strings, InvalidEndByDate %>" /></td></tr>
<tr id="trFolderCheck" runat="server" visible="false"><td></td><td><asp:CheckBox ID="chkWatch" runat="server" AutoPostBack="true" Text="<%$ Resources:Strings, WatchFolder %>" /></td></tr>
<tr id="trFolder" runat="server" visible="false"><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Folder %>" /></td>
<td><asp:TextBox ID="txtFolder" runat="server" /> <asp:RequiredFieldValidator ID="valFolder" runat="server" ControlToValidate="txtFolder" />
<asp:Literal runat="server" Text="<%$ Resources:Strings, FileType %>" /> <asp:DropDownList ID="lstFileType" runat="server" AutoPostBack="true" /></td></tr>
<tr id="trDatasource" runat="server" visible="false"><td><asp:Literal runat="server" Text="<%$ Resources:Strings, DataSource %>" /></td>
<td><asp:DropDownList ID="lstDataSource" runat="server" /> <asp:RequiredFieldValidator ID="valDataSource" runat="server" ControlToValidate="lstDataSource" InitialValue="00000000-0000-0000-0000-000000000000" /></td></tr>
</table>
</asp:Content>
