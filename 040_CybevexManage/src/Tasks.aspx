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
<asp:GridView ID="grdTaskList" runat="server" />
</asp:Content>
