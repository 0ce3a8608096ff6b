<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ManagementConsole" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnDefinitions" runat="server" />
<asp:Button ID="btnPauseAll" runat="server" />
<asp:Button ID="btnResumeAll" runat="server" />
<asp:Button ID="btnCancelAll" runat="server" />
<asp:Button ID="btnPause" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<uc:ctlDate ID="dteFrom" runat="server" />
<uc:ctlDate ID="dteTo" runat="server" />
<asp:CustomValidator ID="valCompareDates" runat="server" />
<asp:Label ID="litStatus" runat="server" />
<asp:DropDownList ID="lstStatus" runat="server" />
<asp:Label ID="litIncludeScheduled" runat="server" />
<asp:CheckBox ID="chkIncludeScheduled" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<cc:PagedGridView ID="grdQueue" runat="server" AutoGenerateColumns="false" DataSourceID="odsQueue" DataKeyNames="JobId">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="chkJob" value="<%# Eval("JobId") %>" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="UserName" />
<asp:BoundField DataField="ProjectName" />
<asp:BoundField DataField="DateStartedUtc" />
<asp:BoundField DataField="Status" />
<asp:TemplateField><ItemTemplate><asp:HyperLink ID="lnkMessages" runat="server" Text="Messages" /></ItemTemplate></asp:TemplateField>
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
