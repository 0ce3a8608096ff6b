<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ManagementConsole" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<script type="text/javascript">var selectedState = 0;</script>
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnDefinitions" runat="server" Text="<%$ Resources:Strings, Definitions %>" />
<asp:Button ID="btnPauseAll" runat="server" Text="<%$ Resources:Strings, PauseAll %>" />
<asp:Button ID="btnResumeAll" runat="server" Text="<%$ Resources:Strings, ResumeAll %>" />
<asp:Button ID="btnCancelAll" runat="server" Text="<%$ Resources:Strings, CancelAll %>" />
<asp:Button ID="btnPause" runat="server" Text="<%$ Resources:Strings, Pause %>" OnClientClick="return selectedState > 0;" />
<asp:Button ID="btnCancel" runat="server" Text="<%$ Resources:Strings, Cancel %>" OnClientClick="return selectedState > 0;" />
<table>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, From %>" /></td><td><uc:ctlDate ID="dteFrom" runat="server" /></td>
<td><asp:Literal runat="server" Text="<%$ Resources:Strings, UntilString %>" /></td><td><uc:ctlDate ID="dteTo" runat="server" /> <asp:CustomValidator ID="valCompareDates" runat="server" /></td></tr>
<tr><td><asp:Label ID="litStatus" runat="server" Text="<%$ Resources:Strings, Status %>" /></td><td><asp:DropDownList ID="lstStatus" runat="server" /></td>
<td><asp:Label ID="litIncludeScheduled" runat="server" Text="<%$ Resources:Strings, IncludeScheduled %>" /></td><td><asp:CheckBox ID="chkIncludeScheduled" runat="server" /></td></tr>
</table>
<asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" />
<cc:PagedGridView ID="grdQueue" runat="server" AutoGenerateColumns="false" DataSourceID="odsQueue" DataKeyNames="JobId">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="chkSelect" value="<%# Eval("JobId") %>" onclick="selectedState += this.checked ? 1 : -1;" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetUserName((Guid)Eval("UserGuid"), (string)Eval("UserName"), (bool)Eval("Scheduled"))) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ProjectName" />
<asp:BoundField DataField="DateStartedUtc" />
<asp:TemplateField><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(GetStatusString((Cybevex.Model.JobStatus)Eval("Status"))) %></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:HyperLink ID="lnkMessages" runat="server" NavigateUrl="~/ViewMessages.aspx?JobGuid=" Text="<%$ Resources:Strings, View %>" /></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsQueue" runat="server" TypeName="Cybevex.Controller.JobController" SelectMethod="GetQueue">
<SelectParameters>
<asp:Parameter Name="BusinessUnitGuid" Type="Object" />
<asp:Parameter Name="StartDate" Type="DateTime" />
<asp:Parameter Name="FinishDate" Type="DateTime" />
<asp:ControlParameter Name="currentStatus" ControlID="lstStatus" PropertyName="SelectedValue" Type="Int32" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
