<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Reports" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="rsweb" Namespace="Microsoft.Reporting.WebForms" Assembly="Microsoft.ReportViewer.WebForms" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnView" runat="server" />
<asp:Label ID="litReport" runat="server" />
<asp:DropDownList ID="cboReport" runat="server" AutoPostBack="true" />
<uc:ctlDate ID="dteFrom" runat="server" />
<uc:ctlDate ID="dteTo" runat="server" />
<asp:CustomValidator ID="valCompareDates" runat="server" />
<asp:Label ID="litProject" runat="server" />
<asp:DropDownList ID="cboProject" runat="server" />
<asp:Label ID="litIncludeText" runat="server" />
<asp:CheckBox ID="chkIncludeText" runat="server" />
<rsweb:ReportViewer ID="ReportViewer1" runat="server" />
</asp:Content>
