<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DefinitionDetails" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnEdit" runat="server" Text="<%$ Resources:Strings, Edit %>" CausesValidation="false" />
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<table>
<tr><td><asp:Label ID="lblName" runat="server" AssociatedControlID="txtName" Text="<%$ Resources:Strings, Name %>" /></td>
<td><asp:TextBox ID="txtName" runat="server" /> <asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="chkEnabled" runat="server" Text="<%$ Resources:Strings, Enabled %>" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, DateCreated %>" /></td><td><asp:Literal ID="litDateCreated" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, DateModified %>" /></td><td><asp:Literal ID="litDateModified" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, NextRunDate %>" /></td><td><asp:Literal ID="litNextRunDate" runat="server" /></td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, Owner %>" /></td><td><asp:Literal ID="litOwner" runat="server" /></td></tr>
</table>
<table id="HistoryBreak" runat="server"><tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, History %>" /></td></tr></table>
<cc:PagedGridView ID="grdQueue" runat="server" AutoGenerateColumns="false" DataSourceID="odsQueue" EmptyDataText="<%$ Resources:Strings, NoHistory %>">
<Columns>
<asp:BoundField DataField="UserName" />
<asp:BoundField DataField="ProjectName" />
<asp:BoundField DataField="DateStartedUtc" />
<asp:BoundField DataField="Status" />
<asp:TemplateField><ItemTemplate><asp:HyperLink ID="lnkMessages" runat="server" NavigateUrl="~/ViewMessages.aspx?JobGuid=" Text="<%$ Resources:Strings, View %>" /></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsQueue" runat="server" TypeName="Cybevex.Controller.JobController" SelectMethod="GetQueue">
<SelectParameters>
<asp:QueryStringParameter Name="jobDefinitionId" QueryStringField="JobDefinitionId" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
