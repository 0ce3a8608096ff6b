<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.PublishProject" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="SkinSettings" Src="~/SkinSettings.ascx" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnSave" runat="server" />
<cc:DeleteButton ID="btnDelete" runat="server" />
<div id="divSchedule" runat="server"></div>
<asp:Button ID="btnSchedule" runat="server" />
<asp:Button ID="btnBack" runat="server" />
<div id="msg" runat="server"></div>
<asp:HiddenField ID="hidTabPage" runat="server" />
<asp:HiddenField ID="hidTab" runat="server" />
<asp:Label ID="lblFolder" runat="server" />
<asp:CustomValidator ID="valFolderRequired" runat="server" />
<asp:Label ID="lblTemplate" runat="server" />
<asp:DropDownList ID="lstProjectVersion" runat="server" />
<asp:CustomValidator ID="valTemplate" runat="server" />
<table><tr id="rowLayout" runat="server"></tr></table>
<asp:Label ID="lblLayout" runat="server" />
<asp:DropDownList ID="lstLayoutVersion" runat="server" />
<asp:CustomValidator ID="valLayout" runat="server" />
<table><tr id="rowId" runat="server"></tr></table>
<asp:Label ID="lblId" runat="server" />
<asp:Label ID="lblPublishGuid" runat="server" />
<table><tr id="rowURL" runat="server"></tr></table>
<asp:Label ID="lblURL" runat="server" />
<asp:Label ID="lblProduceURL" runat="server" />
<div id="tabOptions" runat="server"></div>
<div id="tabOutput" runat="server"></div>
<div id="tabPresOutput" runat="server"></div>
<div id="tabSpreadOutput" runat="server"></div>
<div id="tabSkinSettings" runat="server"></div>
<div id="pageOptions" runat="server"></div>
<div id="nonDashboardOptions" runat="server"></div>
<asp:CheckBox ID="chkAllowPreview" runat="server" />
<asp:CheckBox ID="chkAllowRestart" runat="server" />
<asp:CheckBox ID="chkAllowSave" runat="server" />
<asp:CheckBox ID="chkAutoCreateInProgressForms" runat="server" />
<asp:CheckBox ID="chkLogPageTransition" runat="server" />
<asp:CheckBox ID="chkEnforceValidation" runat="server" />
<asp:CheckBox ID="chkUpdateFields" runat="server" />
<asp:CheckBox ID="chkHideNavigationPane" runat="server" />
<asp:CheckBox ID="chkShowFormActivity" runat="server" />
<asp:CheckBox ID="chkMatchProjectVersion" runat="server" />
<asp:CheckBox ID="chkOfflineDataSources" runat="server" />
<asp:CheckBox ID="chkTroubleshooting" runat="server" AutoPostBack="true" />
<table><tr id="trTroubleshootingModeOptions" runat="server"></tr></table>
<asp:CheckBox ID="chkShowVariables" runat="server" />
<asp:CheckBox ID="chkShowDatasourceData" runat="server" />
<asp:CheckBox ID="chkSetAsHome" runat="server" />
<asp:CheckBox ID="chkAvailability" runat="server" AutoPostBack="true" />
<asp:CustomValidator ID="valAvailability" runat="server" OnServerValidate="CheckAvailability" />
<table><tr id="trFrom" runat="server"></tr></table>
<asp:Label ID="lblFrom" runat="server" />
<uc:ctlDate ID="dteFrom" runat="server" />
<table><tr id="trUntil" runat="server"></tr></table>
<asp:Label ID="lblUntil" runat="server" />
<uc:ctlDate ID="dteUntil" runat="server" />
<div id="pageOutput" runat="server"></div>
<asp:CustomValidator ID="valOutput" runat="server" />
<asp:CheckBox ID="chkDocx" runat="server" />
<asp:CheckBox ID="chkLockDocx" runat="server" />
<asp:RadioButton ID="rdoDocx2007" runat="server" />
<asp:RadioButton ID="rdoDocx2010" runat="server" />
<asp:CheckBox ID="chkPdf" runat="server" />
<asp:CheckBox ID="chkLockPdf" runat="server" />
<asp:RadioButton ID="rdoPDF15" runat="server" />
<asp:RadioButton ID="rdoPDFA" runat="server" />
<asp:CheckBox ID="chkEmbedFonts" runat="server" />
<asp:CheckBox ID="chkCreateOutline" runat="server" />
<asp:CheckBox ID="chkDoc" runat="server" />
<asp:CheckBox ID="chkLockDoc" runat="server" />
<asp:CheckBox ID="chkRtf" runat="server" />
<asp:CheckBox ID="chkOdt" runat="server" />
<asp:CheckBox ID="chkXps" runat="server" />
<asp:CheckBox ID="chkLockXps" runat="server" />
<asp:CheckBox ID="chkMht" runat="server" />
<asp:CheckBox ID="chkPs" runat="server" />
<div id="pagePresOutput" runat="server"></div>
<asp:CustomValidator ID="valPresOutout" runat="server" />
<asp:CheckBox ID="chkPptx" runat="server" />
<asp:CheckBox ID="chkLockPptx" runat="server" />
<asp:CheckBox ID="chkPresPdf" runat="server" />
<asp:CheckBox ID="chkLockPresPdf" runat="server" />
<asp:RadioButton ID="rdoPresPDF15" runat="server" />
<asp:RadioButton ID="rdoPresPDFA" runat="server" />
<asp:CheckBox ID="chkOdp" runat="server" />
<asp:CheckBox ID="chkPresXps" runat="server" />
<asp:CheckBox ID="chkLockPresXps" runat="server" />
<div id="pageSpreadOutput" runat="server"></div>
<asp:CustomValidator ID="valSpreadOutput" runat="server" />
<asp:CheckBox ID="chkXlsx" runat="server" />
<asp:CheckBox ID="chkLockXlsx" runat="server" />
<asp:CheckBox ID="chkXls" runat="server" />
<asp:CheckBox ID="chkLockXls" runat="server" />
<asp:CheckBox ID="chkSpreadPdf" runat="server" />
<asp:CheckBox ID="chkLockSpreadPdf" runat="server" />
<asp:RadioButton ID="rdoSpreadPDF15" runat="server" />
<asp:RadioButton ID="rdoSpreadPDFA" runat="server" />
<asp:CheckBox ID="chkSpreadXps" runat="server" />
<asp:CheckBox ID="chkLockSpreadXps" runat="server" />
<asp:CheckBox ID="chkOds" runat="server" />
<asp:Label ID="lblHelpText" runat="server" />
<asp:TextBox ID="txtHelpText" runat="server" />
<asp:Label ID="lblFinishText" runat="server" />
<asp:TextBox ID="txtFinishText" runat="server" />
<asp:Label ID="lblPostGenerateText" runat="server" />
<asp:TextBox ID="txtPostGenerateText" runat="server" />
<div id="pageSkinSettings" runat="server"></div>
<uc:SkinSettings ID="projectSkin" runat="server" />
</asp:Content>
