<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Folders" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnNewFolder" runat="server" />
<asp:Button ID="btnEditFolder" runat="server" />
<asp:Button ID="btnPublishProject" runat="server" />
<asp:Repeater ID="rpFolders" runat="server"><ItemTemplate><div><asp:HyperLink ID="lnk" runat="server" NavigateUrl="Folders.aspx?ID=" Text='<%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %>' /></div></ItemTemplate></asp:Repeater>
<asp:Repeater ID="rpTemplateGroups" runat="server"><ItemTemplate><div><a href="PublishProject.aspx?ID=<%# Eval("ProjectGroupGuid") %>&amp;FolderID=<%# System.Web.HttpUtility.HtmlEncode(Request.QueryString["ID"]) %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></div></ItemTemplate></asp:Repeater>
</asp:Content>
