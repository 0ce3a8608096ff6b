<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SelectProject" %>
<html>
<head><title><asp:Literal runat="server" Text="<%$ Resources:Strings, Projects %>" /></title></head>
<body>
<form runat="server">
<script type="text/javascript">
// The opener (PublishProject.aspx) takes the chosen project through saveProject(type, id, name); posting it back
// with hidUpdateTemplate (type 2: hidUpdateLayout) set fills the version list of the chosen project.
var projectType = <%= System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString["Type"] ?? "", true) %>;
function pick(id, name) {
    var opener = window.opener;
    if (opener && !opener.closed) {
        opener.saveProject(projectType, id, name);
        opener.document.getElementById(projectType == 2 ? 'hidUpdateLayout' : 'hidUpdateTemplate').value = '1';
        opener.document.forms[0].submit();
    }
    window.close();
    return false;
}
</script>
<asp:Repeater ID="rpProjects" runat="server"><ItemTemplate><div><a href="#" onclick="return pick('<%# Eval("ProjectGuid") %>', <%# PrepareName((Cybevex.Model.Project)Container.DataItem) %>);"><%# System.Web.HttpUtility.HtmlEncode(Eval("Name")) %></a></div></ItemTemplate></asp:Repeater>
<input type="button" id="btnClear" value="<%$ Resources:Strings, ClearSelection %>" onclick="return pick('', '\xa0');" runat="server" ClientIDMode="Static" />
<input type="button" value="<%$ Resources:Strings, Cancel %>" runat="server" onclick="window.close();" />
</form>
</body>
</html>
