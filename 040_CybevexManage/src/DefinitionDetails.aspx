<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.DefinitionDetails" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnEdit" runat="server" />
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="valName" runat="server" ControlToValidate="txtName" />
<asp:CheckBox ID="chkEnabled" runat="server" />
<asp:Literal ID="litDateCreated" runat="server" />
<asp:Literal ID="litDateModified" runat="server" />
<asp:Literal ID="litNextRunDate" runat="server" />
<asp:Literal ID="litOwner" runat="server" />
<table id="HistoryBreak" runat="server"></table>
<cc:PagedGridView ID="grdQueue" runat="server" AutoGenerateColumns="false" DataSourceID="odsQueue">
<Columns>
<asp:BoundField DataField="UserName" />
<asp:BoundField DataField="ProjectName" />
<asp:BoundField DataField="DateStartedUtc" />
<asp:BoundField DataField="Status" />
<asp:TemplateField><ItemTemplate><asp:HyperLink ID="lnkMessages" runat="server" Text="Messages" /></ItemTemplate></asp:TemplateField>
</Columns>
</cc:PagedGridView>
<asp:ObjectDataSource ID="odsQueue" runat="server" TypeName="Cybevex.Controller.JobController" SelectMethod="GetQueue">
<SelectParameters>
<asp:QueryStringParameter Name="jobDefinitionId" QueryStringField="JobDefinitionId" Type="Object" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Content>
