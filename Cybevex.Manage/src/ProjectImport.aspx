<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectImport" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<div id="divImport" runat="server"><asp:Button ID="btnUpload" runat="server" Text="<%$ Resources:Strings, Upload %>" /></div>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblFile" runat="server" AssociatedControlID="fileUpload" Text="<%$ Resources:Strings, ProjectFile %>" /></td>
<td><asp:FileUpload ID="fileUpload" runat="server" /> <asp:RequiredFieldValidator ID="valFileUpload" runat="server" ControlToValidate="fileUpload" /></td></tr>
</table>
</asp:Content>
