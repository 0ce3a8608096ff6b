<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentItemNew" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnCancel" runat="server" Text="<%$ Resources:Strings, Cancel %>" />
<ul>
<li><asp:HyperLink ID="lnkAttachment" runat="server" /></li>
<li><asp:HyperLink ID="lnkDocumentFragment" runat="server" /></li>
<li><asp:HyperLink ID="lnkImage" runat="server" /></li>
<li><asp:HyperLink ID="lnkTextItem" runat="server" /></li>
</ul>
</asp:Content>
