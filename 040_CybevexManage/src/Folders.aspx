<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Folders" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNewFolder" runat="server" />
<asp:Button ID="btnEditFolder" runat="server" />
<asp:Button ID="btnPublishProject" runat="server" />
<asp:Repeater ID="rpFolders" runat="server" />
<asp:Repeater ID="rpTemplateGroups" runat="server" />
</asp:Content>
