<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Reassign" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnReassign" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<table><tr><td id="tdUserName" runat="server"></td></tr></table>
<asp:Literal ID="litUserName" runat="server" />
<table><tr><td id="tdLastName" runat="server"></td></tr></table>
<asp:Literal ID="litLastName" runat="server" />
<table><tr><td id="tdFirstName" runat="server"></td></tr></table>
<asp:Literal ID="litFirstName" runat="server" />
<table><tr><td id="tdEmail" runat="server"></td></tr></table>
<asp:Literal ID="litEmail" runat="server" />
<table><tr><td id="tdFullname" runat="server"></td></tr></table>
<asp:Literal ID="litFullname" runat="server" />
<table><tr><td id="tdUserNameTxt" runat="server"></td></tr></table>
<asp:TextBox ID="txtUserName" runat="server" />
<table><tr><td id="tdLastNameTxt" runat="server"></td></tr></table>
<asp:TextBox ID="txtLastName" runat="server" />
<table><tr><td id="tdFirstNameTxt" runat="server"></td></tr></table>
<asp:TextBox ID="txtFirstName" runat="server" />
<table><tr><td id="tdEmailTxt" runat="server"></td></tr></table>
<asp:TextBox ID="txtEmail" runat="server" />
<table><tr><td id="tdFullnameTxt" runat="server"></td></tr></table>
<asp:TextBox ID="txtFullname" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<asp:GridView ID="grdUsers" runat="server" DataKeyNames="UserGuid" AutoGenerateColumns="false"><Columns><asp:CommandField ShowSelectButton="true" /><asp:BoundField DataField="UserName" /><asp:BoundField DataField="LastName" /><asp:BoundField DataField="FirstName" /></Columns></asp:GridView>
<asp:Literal ID="litComment" runat="server" />
<textarea id="txtComments" runat="server"></textarea>
</asp:Content>
