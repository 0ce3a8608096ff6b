<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectImportDetail" MasterPageFile="~/ManageMaster.Master" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnImport" runat="server" />
<div id="divImport" runat="server"></div>
<asp:Button ID="btnCancel" runat="server" />
<div id="msg" runat="server"></div>
<asp:Repeater ID="rptFilenames" runat="server"><ItemTemplate><div><asp:TextBox ID="txtProjectName" runat="server" /> <asp:Label ID="lblProjectNameValue" runat="server" /></div></ItemTemplate></asp:Repeater>
<asp:Label ID="litComment" runat="server" />
<asp:TextBox ID="txtComment" runat="server" />
<asp:Label ID="lblFolder" runat="server" />
<asp:DropDownList ID="lstFolder" runat="server" />
<asp:CheckBox ID="chkOverwrite" runat="server" />
<asp:CheckBox ID="chkOverwriteContentItems" runat="server" />
</asp:Content>
