<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ContentItemNew" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnCancel" runat="server" />
<asp:HyperLink ID="lnkAttachment" runat="server" />
<asp:HyperLink ID="lnkDocumentFragment" runat="server" />
<asp:HyperLink ID="lnkImage" runat="server" />
<asp:HyperLink ID="lnkTextItem" runat="server" />
</asp:Content>
