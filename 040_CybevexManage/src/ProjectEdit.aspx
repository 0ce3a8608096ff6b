<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ProjectEdit" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<div id="ImportDiv" runat="server"></div>
<asp:Button ID="btnImport" runat="server" />
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnPublish" runat="server" />
<input type="button" id="btnWebDesign" runat="server" />
<asp:Button ID="btnVersions" runat="server" />
<asp:Button ID="btnProjects" runat="server" />
<asp:Button ID="btnFolders" runat="server" />
<asp:Button ID="btnResponses" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblProjectName" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:Label ID="lblProjectType" runat="server" />
<asp:Label ID="txtProjectType" runat="server" />
<asp:Label ID="lblProjectID" runat="server" />
<asp:Label ID="lblProjectGUID" runat="server" />
<table><tr id="trLockedBy" runat="server"></tr></table>
<asp:Label ID="lblProjectLockedBy" runat="server" />
<asp:Label ID="txtProjectLockedBy" runat="server" />
<div id="UnlockDiv" runat="server"></div>
<asp:LinkButton ID="lnkUnlock" runat="server" />
<asp:HiddenField ID="hfComment" runat="server" />
<asp:Label ID="lblFolder" runat="server" />
<asp:DropDownList ID="lstFolder" runat="server" />
</asp:Content>
