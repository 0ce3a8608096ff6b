<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Reports" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="rsweb" Namespace="Microsoft.Reporting.WebForms" Assembly="Microsoft.ReportViewer.WebForms" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<table>
<tr><td><asp:Label ID="litReport" runat="server" AssociatedControlID="cboReport" Text="<%$ Resources:Strings, Report %>" /></td><td><asp:DropDownList ID="cboReport" runat="server" AutoPostBack="true" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, From %>" /></td><td><uc:ctlDate ID="dteFrom" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, UntilString %>" /></td><td><uc:ctlDate ID="dteTo" runat="server" /> <asp:CustomValidator ID="valCompareDates" runat="server" /></td></tr>
<tr><td><asp:Label ID="litProject" runat="server" Visible="false" AssociatedControlID="cboProject" Text="<%$ Resources:Strings, Project %>" /></td><td><asp:DropDownList ID="cboProject" runat="server" Visible="false" /></td></tr>
<tr><td><asp:Label ID="litIncludeText" runat="server" Visible="false" AssociatedControlID="chkIncludeText" Text="<%$ Resources:Strings, IncludeText %>" /></td><td><asp:CheckBox ID="chkIncludeText" runat="server" Visible="false" /></td></tr>
</table>
<asp:Button ID="btnView" runat="server" Text="<%$ Resources:Strings, View %>" />
<rsweb:ReportViewer ID="ReportViewer1" runat="server" />
</asp:Content>
