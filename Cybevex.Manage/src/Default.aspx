<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage._Default" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
</asp:Content>
