<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ConnectorSettings" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblConnector" runat="server" />
<asp:DropDownList ID="lstConnectorSettings" runat="server" AutoPostBack="true" />
<asp:Repeater ID="rptElements" runat="server"><ItemTemplate><div><%# System.Web.HttpUtility.HtmlEncode(Eval("Description")) %> <asp:TextBox ID="txtConnectorSettingsElementTypeVal" runat="server" /></div></ItemTemplate></asp:Repeater>
<asp:Label ID="lblNone" runat="server" />
</asp:Content>
