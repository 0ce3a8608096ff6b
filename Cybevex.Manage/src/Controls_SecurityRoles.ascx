<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Controls_SecurityRoles" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<cc:SecureCheckBoxList ID="chkRoles" runat="server" DataTextField="Description" DataValueField="RoleGuid" />
