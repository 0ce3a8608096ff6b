<%@ Page Language="C#" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<h1><asp:Literal runat="server" Text="<%$ Resources:Strings, AccessDenied %>" /></h1>
<p>You do not have permission to view this page.</p>
</asp:Content>
