<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ScheduleProject" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<%@ Register TagPrefix="uc" TagName="ctlRecurrencePattern" Src="~/RecurrencePattern.ascx" %>
<%@ Register TagPrefix="uc" TagName="ctlTime" Src="~/ctlTime.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<div id="msg" runat="server"></div>
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<uc:ctlDate ID="dteStartDate" runat="server" />
<asp:CustomValidator ID="valStartDate" runat="server" />
<uc:ctlTime ID="dteStartTime" runat="server" />
<asp:CustomValidator ID="valStartTime" runat="server" />
<asp:TextBox ID="txtDeleteAfterWait" runat="server" />
<asp:CompareValidator ID="valDeleteAfterWait" runat="server" ControlToValidate="txtDeleteAfterWait" Operator="DataTypeCheck" Type="Integer" />
<asp:CheckBox ID="chkRecurrence" runat="server" AutoPostBack="true" />
<asp:CustomValidator ID="valRecurrencePattern" runat="server" />
<table><tr id="trRecurPattern" runat="server"></tr></table>
<uc:ctlRecurrencePattern ID="RecurPattern" runat="server" />
<asp:CustomValidator ID="valEndByDate" runat="server" />
<table><tr id="trFolderCheck" runat="server"></tr></table>
<asp:CheckBox ID="chkWatch" runat="server" AutoPostBack="true" />
<table><tr id="trFolder" runat="server"></tr></table>
<asp:TextBox ID="txtFolder" runat="server" />
<asp:RequiredFieldValidator ID="valFolder" runat="server" ControlToValidate="txtFolder" />
<asp:DropDownList ID="lstFileType" runat="server" AutoPostBack="true" />
<table><tr id="trDatasource" runat="server"></tr></table>
<asp:DropDownList ID="lstDataSource" runat="server" />
<asp:RequiredFieldValidator ID="valDataSource" runat="server" ControlToValidate="lstDataSource" />
</asp:Content>
