<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DataObjectCustom" %>
