<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentApproval" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnApprove" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<asp:RadioButton ID="optIndefinite" runat="server" />
<asp:RadioButton ID="optUntil" runat="server" />
<uc:ctlDate ID="dteUntil" runat="server" />
<asp:CustomValidator ID="valUntilDate" runat="server" OnServerValidate="CheckUntilDate" />
</asp:Content>
