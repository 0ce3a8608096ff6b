<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Controls_SecurityPermissions" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<cc:SecureCheckBoxList ID="chkPermissions" runat="server" DataTextField="Name" DataValueField="PermissionGuid" />
