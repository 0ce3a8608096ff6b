<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<div id="ImportDiv" runat="server"><asp:Button ID="btnImport" runat="server" Text="<%$ Resources:Strings, Import %>" /></div>
<asp:Button ID="btnExport" runat="server" Text="<%$ Resources:Strings, Export %>" />
<asp:Button ID="btnPublish" runat="server" Text="<%$ Resources:Strings, Publish %>" />
<input type="button" id="btnWebDesign" runat="server" visible="false" value="<%$ Resources:Strings, Design %>" />
<asp:Button ID="btnVersions" runat="server" Text="<%$ Resources:Strings, ProjectVersions %>" />
<asp:Button ID="btnProjects" runat="server" Text="<%$ Resources:Strings, FragmentProjects %>" />
<asp:Button ID="btnFolders" runat="server" Text="<%$ Resources:Strings, ProjectPublishFolders %>" />
<asp:Button ID="btnResponses" runat="server" Text="<%$ Resources:Strings, Reports %>" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblProjectName" runat="server" Text="<%$ Resources:Strings, ProjectName %>" /></td><td><asp:Label ID="lblName" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblProjectType" runat="server" Text="<%$ Resources:Strings, ProjectType %>" /></td><td><asp:Label ID="txtProjectType" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblProjectID" runat="server" Text="<%$ Resources:Strings, ID %>" /></td><td><asp:Label ID="lblProjectGUID" runat="server" /></td></tr>
<tr id="trLockedBy" runat="server"><td><asp:Label ID="lblProjectLockedBy" runat="server" Text="<%$ Resources:Strings, LockedBy %>" /></td>
<td><asp:Label ID="txtProjectLockedBy" runat="server" /> <div id="UnlockDiv" runat="server"><asp:LinkButton ID="lnkUnlock" runat="server" Text="<%$ Resources:Strings, Unlock %>" /></div>
<asp:HiddenField ID="hfComment" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblFolder" runat="server" AssociatedControlID="lstFolder" Text="<%$ Resources:Strings, Folder %>" /></td><td><asp:DropDownList ID="lstFolder" runat="server" /></td></tr>
</table>
</asp:Content>
