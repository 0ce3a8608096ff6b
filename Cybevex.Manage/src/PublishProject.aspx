<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.PublishProject" MasterPageFile="~/ManageMaster.Master" %>
<%@ Register TagPrefix="cc" Namespace="Cybevex.Manage" Assembly="Cybevex.Manage" %>
<%@ Register TagPrefix="uc" TagName="SkinSettings" Src="~/SkinSettings.ascx" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Button ID="btnSave" runat="server" Text="<%$ Resources:Strings, Save %>" />
<cc:DeleteButton ID="btnDelete" runat="server" Text="<%$ Resources:Strings, Remove %>" CausesValidation="false" />
<div id="divSchedule" runat="server"><asp:Button ID="btnSchedule" runat="server" Text="<%$ Resources:Strings, Schedule %>" CausesValidation="false" /></div>
<asp:Button ID="btnBack" runat="server" Text="<%$ Resources:Strings, Back %>" CausesValidation="false" />
<div id="msg" runat="server"></div>
<asp:HiddenField ID="hidTabPage" runat="server" />
<asp:HiddenField ID="hidTab" runat="server" />
<input type="hidden" id="hidFolderId" name="hidFolderId" />
<input type="hidden" id="hidTemplateId" name="hidTemplateId" />
<input type="hidden" id="hidLayoutId" name="hidLayoutId" />
<input type="hidden" id="hidProjectType" name="hidProjectType" />
<input type="hidden" id="hidUpdateTemplate" name="hidUpdateTemplate" />
<input type="hidden" id="hidUpdateLayout" name="hidUpdateLayout" />
<table>
<tr><td><asp:Label ID="lblFolder" runat="server" Text="<%$ Resources:Strings, Folder %>" /></td>
<td><span id="spanFolder"></span> <a href="#" onclick="return openPicker('SelectFolder.aspx');"><asp:Literal runat="server" Text="<%$ Resources:Strings, SelectString %>" /></a>
<asp:CustomValidator ID="valFolderRequired" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblTemplate" runat="server" Text="<%$ Resources:Strings, Template %>" /></td>
<td><span id="spanTemplate"></span> <a href="#" onclick="return openPicker('SelectProject.aspx?Type=' + encodeURIComponent(document.getElementById('hidProjectType').value || '1'));"><asp:Literal runat="server" Text="<%$ Resources:Strings, SelectString %>" /></a>
<asp:DropDownList ID="lstProjectVersion" runat="server" /> <asp:CustomValidator ID="valTemplate" runat="server" /></td></tr>
<tr id="rowLayout" runat="server"><td><asp:Label ID="lblLayout" runat="server" Text="<%$ Resources:Strings, Layout %>" /></td>
<td><span id="spanLayout"></span> <a href="#" onclick="return openPicker('SelectProject.aspx?Type=2');"><asp:Literal runat="server" Text="<%$ Resources:Strings, SelectString %>" /></a>
<asp:DropDownList ID="lstLayoutVersion" runat="server" /> <asp:CustomValidator ID="valLayout" runat="server" /></td></tr>
<tr id="rowId" runat="server"><td><asp:Label ID="lblId" runat="server" Text="<%$ Resources:Strings, ID %>" /></td><td><asp:Label ID="lblPublishGuid" runat="server" /></td></tr>
<tr id="rowURL" runat="server"><td><asp:Label ID="lblURL" runat="server" Text="<%$ Resources:Strings, URL %>" /></td><td><asp:Label ID="lblProduceURL" runat="server" /></td></tr>
</table>
<div>
<span id="tabOptions" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabOptions', 'pageOptions'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, PublishOptions %>" /></a></span>
<span id="tabOutput" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabOutput', 'pageOutput'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, DocumentOutput %>" /></a></span>
<span id="tabPresOutput" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabPresOutput', 'pagePresOutput'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, PresentationOutput %>" /></a></span>
<span id="tabSpreadOutput" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabSpreadOutput', 'pageSpreadOutput'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, CellOutput %>" /></a></span>
<span id="tabSkinSettings" runat="server" ClientIDMode="Static"><a href="#" onclick="pageChange('tabSkinSettings', 'pageSkinSettings'); return false;"><asp:Literal runat="server" Text="<%$ Resources:Strings, LayoutOpt %>" /></a></span>
</div>
<div id="pageOptions" runat="server" ClientIDMode="Static">
<div id="nonDashboardOptions" runat="server">
<asp:CheckBox ID="chkAllowPreview" runat="server" Text="<%$ Resources:Strings, AllowPreview %>" /><br />
<asp:CheckBox ID="chkAllowRestart" runat="server" Text="<%$ Resources:Strings, AllowRestartWhenFinished %>" /><br />
<asp:CheckBox ID="chkAllowSave" runat="server" Text="<%$ Resources:Strings, AllowSave %>" /><br />
<asp:CheckBox ID="chkAutoCreateInProgressForms" runat="server" Text="<%$ Resources:Strings, AutoCreateInProgressForms %>" ToolTip="<%$ Resources:Strings, AutoCreateInProgressFormsTooltip %>" /><br />
<asp:CheckBox ID="chkLogPageTransition" runat="server" Text="<%$ Resources:Strings, LogPageTransition %>" /><br />
<asp:CheckBox ID="chkEnforceValidation" runat="server" Text="<%$ Resources:Strings, EnforceValidation %>" /><br />
<asp:CheckBox ID="chkUpdateFields" runat="server" Text="<%$ Resources:Strings, UpdateFields %>" /><br />
<asp:CheckBox ID="chkHideNavigationPane" runat="server" Text="<%$ Resources:Strings, HideNavigationPane %>" ToolTip="<%$ Resources:Strings, HideNavigationPaneTooltip %>" /><br />
<asp:CheckBox ID="chkShowFormActivity" runat="server" Text="<%$ Resources:Strings, ShowFormActivity %>" ToolTip="<%$ Resources:Strings, ShowFormActivityTooltip %>" /><br />
<asp:CheckBox ID="chkMatchProjectVersion" runat="server" Text="<%$ Resources:Strings, MatchProjectVersion %>" ToolTip="<%$ Resources:Strings, MatchProjectVersionTooltip %>" /><br />
<asp:CheckBox ID="chkOfflineDataSources" runat="server" Text="<%$ Resources:Strings, AllowOfflineLaunch %>" />
</div>
<asp:CheckBox ID="chkTroubleshooting" runat="server" AutoPostBack="true" Text="<%$ Resources:Strings, TroubleshootingMode %>" ToolTip="<%$ Resources:Strings, TroubleshootingModeTooltip %>" />
<table><tr id="trTroubleshootingModeOptions" runat="server"><td>
<asp:CheckBox ID="chkShowVariables" runat="server" Text="<%$ Resources:Strings, ShowVariables %>" /><br />
<asp:CheckBox ID="chkShowDatasourceData" runat="server" Text="<%$ Resources:Strings, ShowDatasourceData %>" /></td></tr></table>
<asp:CheckBox ID="chkSetAsHome" runat="server" Text="<%$ Resources:Strings, SetAsHomePage %>" /><br />
<asp:CheckBox ID="chkAvailability" runat="server" AutoPostBack="true" Text="<%$ Resources:Strings, RestrictAvailabilityDates %>" ToolTip="<%$ Resources:Strings, AvailabilityDateTooltip %>" />
<asp:CustomValidator ID="valAvailability" runat="server" OnServerValidate="CheckAvailability" />
<table>
<tr id="trFrom" runat="server"><td><asp:Label ID="lblFrom" runat="server" Text="<%$ Resources:Strings, From %>" /></td><td><uc:ctlDate ID="dteFrom" runat="server" /></td></tr>
<tr id="trUntil" runat="server"><td><asp:Label ID="lblUntil" runat="server" Text="<%$ Resources:Strings, UntilString %>" /></td><td><uc:ctlDate ID="dteUntil" runat="server" /></td></tr>
</table>
<asp:Literal runat="server" Text="<%$ Resources:Strings, CustomisableTextAndMessages %>" />
<table>
<tr><td><asp:Label ID="lblHelpText" runat="server" AssociatedControlID="txtHelpText" Text="<%$ Resources:Strings, HelpText %>" /></td><td><asp:TextBox ID="txtHelpText" runat="server" TextMode="MultiLine" /></td></tr>
<tr><td><asp:Label ID="lblFinishText" runat="server" AssociatedControlID="txtFinishText" Text="<%$ Resources:Strings, WizardFinishPage %>" /></td><td><asp:TextBox ID="txtFinishText" runat="server" TextMode="MultiLine" /></td></tr>
<tr><td><asp:Label ID="lblPostGenerateText" runat="server" AssociatedControlID="txtPostGenerateText" Text="<%$ Resources:Strings, PostGenerationInstructions %>" /></td><td><asp:TextBox ID="txtPostGenerateText" runat="server" TextMode="MultiLine" /></td></tr>
</table>
</div>
<div id="pageOutput" runat="server" ClientIDMode="Static">
<asp:CustomValidator ID="valOutput" runat="server" />
<table>
<tr><td><asp:CheckBox ID="chkDocx" runat="server" Text="<%$ Resources:Strings, WordDocxDesc %>" /></td><td colspan="2"><span id="optDocx"><asp:CheckBox ID="chkLockDocx" runat="server" Text="<%$ Resources:Strings, Lock %>" />
<asp:RadioButton ID="rdoDocx2007" runat="server" GroupName="DocxFormat" Text="2007" /> <asp:RadioButton ID="rdoDocx2010" runat="server" GroupName="DocxFormat" Text="2010" /></span></td></tr>
<tr><td><asp:CheckBox ID="chkPdf" runat="server" Text="<%$ Resources:Strings, PDFDesc %>" /></td><td><span id="optPdfLock"><asp:CheckBox ID="chkLockPdf" runat="server" Text="<%$ Resources:Strings, Lock %>" /></span></td>
<td><span id="optPdf"><asp:RadioButton ID="rdoPDF15" runat="server" GroupName="PdfFormat" Text="PDF 1.5" /> <asp:RadioButton ID="rdoPDFA" runat="server" GroupName="PdfFormat" Text="PDF/A" />
<asp:CheckBox ID="chkEmbedFonts" runat="server" Text="<%$ Resources:Strings, EmbedFonts %>" /> <asp:CheckBox ID="chkCreateOutline" runat="server" Text="<%$ Resources:Strings, CreateOutline %>" /></span></td></tr>
<tr><td><asp:CheckBox ID="chkDoc" runat="server" Text="<%$ Resources:Strings, WordBinaryDesc %>" /></td><td><asp:CheckBox ID="chkLockDoc" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkRtf" runat="server" Text="<%$ Resources:Strings, RtfDesc %>" /></td><td></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkOdt" runat="server" Text="<%$ Resources:Strings, OdtDesc %>" /></td><td></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkXps" runat="server" Text="<%$ Resources:Strings, XpsDesc %>" /></td><td><asp:CheckBox ID="chkLockXps" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkMht" runat="server" Text="<%$ Resources:Strings, MhtDesc %>" /></td><td></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkPs" runat="server" Text="<%$ Resources:Strings, PsDesc %>" /></td><td></td><td></td></tr>
</table>
</div>
<div id="pagePresOutput" runat="server" ClientIDMode="Static">
<asp:CustomValidator ID="valPresOutout" runat="server" />
<table>
<tr><td><asp:CheckBox ID="chkPptx" runat="server" Text="<%$ Resources:Strings, PowerPointPptxDesc %>" /></td><td><asp:CheckBox ID="chkLockPptx" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkPresPdf" runat="server" Text="<%$ Resources:Strings, PDFDesc %>" /></td><td><span id="optPresPdfLock"><asp:CheckBox ID="chkLockPresPdf" runat="server" Text="<%$ Resources:Strings, Lock %>" /></span></td>
<td><span id="optPresPdf"><asp:RadioButton ID="rdoPresPDF15" runat="server" GroupName="PresPdfFormat" Text="PDF 1.5" /> <asp:RadioButton ID="rdoPresPDFA" runat="server" GroupName="PresPdfFormat" Text="PDF/A" /></span></td></tr>
<tr><td><asp:CheckBox ID="chkOdp" runat="server" Text="<%$ Resources:Strings, OdpDesc %>" /></td><td></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkPresXps" runat="server" Text="<%$ Resources:Strings, XpsDesc %>" /></td><td><asp:CheckBox ID="chkLockPresXps" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
</table>
</div>
<div id="pageSpreadOutput" runat="server" ClientIDMode="Static">
<asp:CustomValidator ID="valSpreadOutput" runat="server" />
<table>
<tr><td><asp:CheckBox ID="chkXlsx" runat="server" Text="<%$ Resources:Strings, XlsxDesc %>" /></td><td><asp:CheckBox ID="chkLockXlsx" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkXls" runat="server" Text="<%$ Resources:Strings, XlsDesc %>" /></td><td><asp:CheckBox ID="chkLockXls" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkSpreadPdf" runat="server" Text="<%$ Resources:Strings, PDFDesc %>" /></td><td><span id="optSpreadPdfLock"><asp:CheckBox ID="chkLockSpreadPdf" runat="server" Text="<%$ Resources:Strings, Lock %>" /></span></td>
<td><span id="optSpreadPdf"><asp:RadioButton ID="rdoSpreadPDF15" runat="server" GroupName="SpreadPdfFormat" Text="PDF 1.5" /> <asp:RadioButton ID="rdoSpreadPDFA" runat="server" GroupName="SpreadPdfFormat" Text="PDF/A" /></span></td></tr>
<tr><td><asp:CheckBox ID="chkSpreadXps" runat="server" Text="<%$ Resources:Strings, XpsDesc %>" /></td><td><asp:CheckBox ID="chkLockSpreadXps" runat="server" Text="<%$ Resources:Strings, Lock %>" /></td><td></td></tr>
<tr><td><asp:CheckBox ID="chkOds" runat="server" Text="<%$ Resources:Strings, OdsDesc %>" /></td><td></td><td></td></tr>
</table>
</div>
<div id="pageSkinSettings" runat="server" ClientIDMode="Static"><uc:SkinSettings ID="projectSkin" runat="server" /></div>
<script type="text/javascript">
function byId(id) { return document.getElementById(id); }
// The pickers (SelectFolder.aspx, SelectProject.aspx) open in their own window and hand the choice back through
// saveFolder and saveProject, which the server also calls to show the current choice after each postback.
function openPicker(url) { window.open(url, 'picker', 'width=500,height=600,scrollbars=yes,resizable=yes'); return false; }
function setProjectType(type) { byId('hidProjectType').value = type; }
function saveFolder(id, name) { byId('hidFolderId').value = id; byId('spanFolder').textContent = name; }
function saveProject(type, id, name) {
    var layout = (type == 2);
    byId(layout ? 'hidLayoutId' : 'hidTemplateId').value = id;
    byId(layout ? 'spanLayout' : 'spanTemplate').textContent = name;
}
function pageChange(tab, page) {
    var pages = ['pageOptions', 'pageOutput', 'pagePresOutput', 'pageSpreadOutput', 'pageSkinSettings'];
    for (var i = 0; i < pages.length; i++) {
        var p = byId(pages[i]);
        if (p) p.style.display = (pages[i] == page ? '' : 'none');
    }
}
function confirmRemove(message) { return confirm(message); }
// The format options and the lock show only while their output format is ticked (the lock not for PDF/A).
function show(id, on) { var e = byId(id); if (e) e.style.display = on ? '' : 'none'; }
function checked(id) { var e = byId(id); return e != null && e.checked; }
function chkDocx_OnClick() { show('optDocx', checked('<%= chkDocx.ClientID %>')); }
function chkPdf_OnClick() { show('optPdf', checked('<%= chkPdf.ClientID %>')); rdoPDFA_OnClick(); }
function rdoPDFA_OnClick() { show('optPdfLock', checked('<%= chkPdf.ClientID %>') && !checked('<%= rdoPDFA.ClientID %>')); }
function chkPresPdf_OnClick() { show('optPresPdf', checked('<%= chkPresPdf.ClientID %>')); rdoPresPDFA_OnClick(); }
function rdoPresPDFA_OnClick() { show('optPresPdfLock', checked('<%= chkPresPdf.ClientID %>') && !checked('<%= rdoPresPDFA.ClientID %>')); }
function chkSpreadPdf_OnClick() { show('optSpreadPdf', checked('<%= chkSpreadPdf.ClientID %>')); rdoSpreadPDFA_OnClick(); }
function rdoSpreadPDFA_OnClick() { show('optSpreadPdfLock', checked('<%= chkSpreadPdf.ClientID %>') && !checked('<%= rdoSpreadPDFA.ClientID %>')); }
pageChange('tabOptions', 'pageOptions');
chkDocx_OnClick(); chkPdf_OnClick(); chkPresPdf_OnClick(); chkSpreadPdf_OnClick();
</script>
</asp:Content>
