<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Folders" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNewFolder" runat="server" Text="<%$ Resources:Strings, NewFolder %>" />
<asp:Button ID="btnEditFolder" runat="server" Text="<%$ Resources:Strings, EditFolder %>" />
<asp:Button ID="btnPublishProject" runat="server" Text="<%$ Resources:Strings, PublishProject %>" />
<table>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Folders %>" /></td><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Projects %>" /></td></tr>
<tr><td>
<asp:Repeater ID="rpFolders" runat="server"><ItemTemplate><div><asp:HyperLink ID="lnk" runat="server" CssClass="SelectLink" NavigateUrl="Folders.aspx?ID=" Text='<%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %>' /></div></ItemTemplate></asp:Repeater>
</td><td>
<asp:Repeater ID="rpTemplateGroups" runat="server"><ItemTemplate><div><a href="PublishProject.aspx?ID=<%# ContentId((Cybevex.Model.ProjectGroup)Container.DataItem) %>&amp;Type=<%# GetTypeId((Cybevex.Model.ProjectGroup)Container.DataItem) %>&amp;FolderID=<%# System.Web.HttpUtility.UrlEncode(Request.QueryString["ID"]) %>"><%# ContentName((Cybevex.Model.ProjectGroup)Container.DataItem) %></a></div></ItemTemplate></asp:Repeater>
</td></tr>
</table>
</asp:Content>
