<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.Controls_SecurityGroups" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<cc:SecureCheckBoxList ID="chkGroups" runat="server" DataTextField="Name" DataValueField="GroupGuid" />
