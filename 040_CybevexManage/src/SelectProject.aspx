<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SelectProject" %>
<asp:Repeater ID="rpProjects" runat="server"><ItemTemplate><div data-id="<%# Eval("ProjectGuid") %>"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></div></ItemTemplate></asp:Repeater>
