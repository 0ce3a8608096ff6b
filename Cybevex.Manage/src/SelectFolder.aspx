<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SelectFolder" %>
<html>
<head><title><asp:Literal runat="server" Text="<%$ Resources:Strings, Folders %>" /></title></head>
<body>
<form runat="server">
<script type="text/javascript">
// The opener (PublishProject.aspx) takes the chosen folder through saveFolder(id, name).
function pick(id, name) {
    if (window.opener && !window.opener.closed) window.opener.saveFolder(id, name);
    window.close();
    return false;
}
</script>
<asp:Repeater ID="rpFolders" runat="server"><ItemTemplate><div><a href="#" onclick="return pick('<%# Eval("FolderGuid") %>', <%# PrepareName((Cybevex.Model.Folder)Container.DataItem) %>);"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></div></ItemTemplate></asp:Repeater>
<input type="button" value="<%$ Resources:Strings, Cancel %>" runat="server" onclick="window.close();" />
</form>
</body>
</html>
