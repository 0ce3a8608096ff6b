<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectImport" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnUpload" runat="server" />
<div id="divImport" runat="server"></div>
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblFile" runat="server" />
<asp:FileUpload ID="fileUpload" runat="server" />
<asp:RequiredFieldValidator ID="valFileUpload" runat="server" ControlToValidate="fileUpload" />
</asp:Content>
