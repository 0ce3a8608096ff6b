<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.TaskHistory" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="up" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnBack" runat="server" />
<asp:Label ID="lblProjectName" runat="server" />
<asp:Label ID="txtProjectName" runat="server" />
<asp:GridView ID="grdTaskHistory" runat="server" />
</asp:Content>
