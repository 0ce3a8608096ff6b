<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Reassign" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnReassign" runat="server" Text="<%$ Resources:Strings, Reassign %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<div id="msg" runat="server"></div>
<table>
<tr><td id="tdUserName" runat="server"><asp:Literal ID="litUserName" runat="server" /></td><td id="tdUserNameTxt" runat="server"><asp:TextBox ID="txtUserName" runat="server" /></td></tr>
<tr><td id="tdLastName" runat="server"><asp:Literal ID="litLastName" runat="server" Text="<%$ Resources:Strings, LastName %>" /></td><td id="tdLastNameTxt" runat="server"><asp:TextBox ID="txtLastName" runat="server" /></td></tr>
<tr><td id="tdFirstName" runat="server"><asp:Literal ID="litFirstName" runat="server" Text="<%$ Resources:Strings, FirstName %>" /></td><td id="tdFirstNameTxt" runat="server"><asp:TextBox ID="txtFirstName" runat="server" /></td></tr>
<tr><td id="tdEmail" runat="server"><asp:Literal ID="litEmail" runat="server" Text="<%$ Resources:Strings, Email %>" /></td><td id="tdEmailTxt" runat="server"><asp:TextBox ID="txtEmail" runat="server" /></td></tr>
<tr><td id="tdFullname" runat="server"><asp:Literal ID="litFullname" runat="server" Text="<%$ Resources:Strings, FullName %>" /></td><td id="tdFullnameTxt" runat="server"><asp:TextBox ID="txtFullname" runat="server" /></td></tr>
</table>
<asp:Button ID="btnSearch" runat="server" Text="<%$ Resources:Strings, Search %>" />
<asp:GridView ID="grdUsers" runat="server" DataKeyNames="UserGuid" AutoGenerateColumns="false" EmptyDataText="<%$ Resources:Strings, NoUsers %>"><Columns><asp:CommandField ShowSelectButton="true" SelectText="<%$ Resources:Strings, SelectString %>" /><asp:BoundField DataField="UserName" /><asp:BoundField DataField="LastName" /><asp:BoundField DataField="FirstName" /></Columns></asp:GridView>
<asp:Literal ID="litComment" runat="server" Text="<%$ Resources:Strings, Comment %>" />
<textarea id="txtComments" runat="server"></textarea>
</asp:Content>
