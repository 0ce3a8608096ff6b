<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SelectFolder" %>
<asp:Repeater ID="rpFolders" runat="server"><ItemTemplate><div data-id="<%# Eval("FolderGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></div></ItemTemplate></asp:Repeater>
