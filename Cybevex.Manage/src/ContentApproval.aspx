<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentApproval" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnApprove" runat="server" Text="<%$ Resources:Strings, Approve %>" />
<asp:Button ID="btnCancel" runat="server" Text="<%$ Resources:Strings, Cancel %>" CausesValidation="false" />
<table>
<tr><td><asp:RadioButton ID="optIndefinite" runat="server" GroupName="Approval" Checked="true" Text="<%$ Resources:Strings, ApproveIndefinitely %>" /></td></tr>
<tr><td><asp:RadioButton ID="optUntil" runat="server" GroupName="Approval" Text="<%$ Resources:Strings, ApproveUntil %>" />
<uc:ctlDate ID="dteUntil" runat="server" /> <asp:CustomValidator ID="valUntilDate" runat="server" OnServerValidate="CheckUntilDate" /></td></tr>
</table>
</asp:Content>
