Imports Cybevex.Model
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports Talrarix.MvcControllers
Imports Microsoft.Security.Application

Public Class PublishProject
    Inherits BasePage

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As Global.Cybevex.Manage.DeleteButton
    Protected WithEvents divSchedule As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSchedule As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents msg As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hidTabPage As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hidTab As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lblFolder As Global.System.Web.UI.WebControls.Label
    Protected WithEvents valFolderRequired As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents lblTemplate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lstProjectVersion As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents valTemplate As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rowLayout As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblLayout As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lstLayoutVersion As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents valLayout As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rowId As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblId As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPublishGuid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rowURL As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblURL As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProduceURL As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tabOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tabOutput As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tabPresOutput As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tabSpreadOutput As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tabSkinSettings As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pageOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents nonDashboardOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chkAllowPreview As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAllowRestart As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAllowSave As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAutoCreateInProgressForms As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLogPageTransition As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEnforceValidation As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkUpdateFields As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkHideNavigationPane As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowFormActivity As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMatchProjectVersion As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkOfflineDataSources As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkTroubleshooting As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents trTroubleshootingModeOptions As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents chkShowVariables As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowDatasourceData As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSetAsHome As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAvailability As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents valAvailability As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents trFrom As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblFrom As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dteFrom As Global.Cybevex.Manage.ctlDate
    Protected WithEvents trUntil As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblUntil As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dteUntil As Global.Cybevex.Manage.ctlDate
    Protected WithEvents pageOutput As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents valOutput As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents chkDocx As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockDocx As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents rdoDocx2007 As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoDocx2010 As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents chkPdf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockPdf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents rdoPDF15 As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoPDFA As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents chkEmbedFonts As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkCreateOutline As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkDoc As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockDoc As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkRtf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkOdt As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkXps As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockXps As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMht As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPs As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents pagePresOutput As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents valPresOutout As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents chkPptx As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockPptx As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPresPdf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockPresPdf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents rdoPresPDF15 As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoPresPDFA As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents chkOdp As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPresXps As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockPresXps As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents pageSpreadOutput As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents valSpreadOutput As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents chkXlsx As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockXlsx As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkXls As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockXls As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSpreadPdf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockSpreadPdf As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents rdoSpreadPDF15 As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoSpreadPDFA As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents chkSpreadXps As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkLockSpreadXps As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkOds As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblHelpText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtHelpText As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblFinishText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtFinishText As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPostGenerateText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPostGenerateText As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pageSkinSettings As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents projectSkin As Global.Cybevex.Manage.SkinSettings

    ''' <summary>
    ''' Runs on every request, postbacks included, before Load. When the Type query value is
    ''' present, it queues the client function setProjectType with that value converted to an
    ''' Integer, so the page scripts know the project type from the start. A non-numeric Type makes
    ''' CInt throw here.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Request.QueryString("Type") <> "" Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SetType", String.Format("setProjectType({0});", CInt(Request.QueryString("Type"))), True)
        End If
    End Sub

    ''' <summary>
    ''' Builds the form in one of two modes. On a postback it reads the folder, template and layout
    ''' from the hidden fields that the client pickers fill, re-checks that they belong to the
    ''' user's business unit, and re-registers the scripts that show those selections. On the first
    ''' load it applies global defaults and query-string state. When an ID is given, it also loads
    ''' the existing published group into every control.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim folderId As Guid
        Dim currentFolder As Folder = New Folder()
        Dim projectID As Guid
        Dim template As Model.Project
        Dim layoutID As Guid
        Dim layout As Model.Project

        ' This is the current user's business unit, used below for the license lookups and the
        ' global option lookups.
        Dim busId = UserSettings.BusinessUnit

        ' The Publish permission is checked before anything is read or shown. A second check, for
        ' Design, is added further down for requests that come from the project folders page.
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Publish)
        CType(Master, ManageMaster).SetPageContext(PageContexts.PublishProject, "")

        valFolderRequired.ErrorMessage = String.Format(Cybevex.Manage.Resources.Strings.RequiredField, Cybevex.Manage.Resources.Strings.Folder)
        valOutput.ErrorMessage = Cybevex.Manage.Resources.Strings.MsgOutput
        ' The delete button asks for confirmation on the client. Returning false from
        ' confirmRemove cancels the postback, so btnDelete_Click never runs.
        btnDelete.Attributes.Add("onclick", String.Format("return confirmRemove('{0}');", Resources.Strings.ConfirmRemove))
        chkDocx.Attributes.Add("onclick", "chkDocx_OnClick()")
        chkPdf.Attributes.Add("onclick", "chkPdf_OnClick()")
        chkPresPdf.Attributes.Add("onclick", "chkPresPdf_OnClick()")
        chkSpreadPdf.Attributes.Add("onclick", "chkSpreadPdf_OnClick()")
        rdoPDFA.Attributes.Add("onclick", "rdoPDFA_OnClick();")
        rdoPDF15.Attributes.Add("onclick", "rdoPDFA_OnClick();")
        rdoPresPDFA.Attributes.Add("onclick", "rdoPresPDFA_OnClick();")
        rdoPresPDF15.Attributes.Add("onclick", "rdoPresPDFA_OnClick();")
        rdoSpreadPDFA.Attributes.Add("onclick", "rdoSpreadPDFA_OnClick();")
        rdoSpreadPDF15.Attributes.Add("onclick", "rdoSpreadPDFA_OnClick();")

        ' The skin control is told whether mobile app users are licensed. Any NumAppUsersAllowed
        ' above zero counts.
        projectSkin.HasMobileLicenses = LicenseController.GetLicense(busId).NumAppUsersAllowed > 0

        If Page.IsPostBack Then
            ' hidFolderId holds the folder guid picked on the client. Re-registering it through
            ' SetFolder keeps the picker's display after the postback. Malformed text makes New
            ' Guid throw.
            If Request.Form("hidFolderId") <> "" Then
                folderId = New Guid(Request.Form("hidFolderId"))
                currentFolder = FolderController.GetFolder(folderId)
                SetFolder(currentFolder.FolderGuid, currentFolder.Name)
            End If
            ' The template chosen on the client must belong to the user's business unit, or the
            ' master page's AccessDenied is called.
            If Request.Form("hidTemplateId") <> "" Then
                projectID = New Guid(Request.Form("hidTemplateId"))
                template = ProjectController.GetProject(projectID)

                If template.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                End If

                SetProject(template)

                ' hidUpdateTemplate is "1" only on the postback raised by changing the template.
                ' Only then is the version list rebuilt. Other postbacks keep the list, and its
                ' selection, from view state.
                If Request.Form("hidUpdateTemplate") = "1" Then
                    FillVersionDropdown(lstProjectVersion, projectID)
                End If
            Else
                ' With no template chosen, the client display is reset and the versions are
                ' cleared, so a version from an earlier template cannot be submitted.
                SetProject(Nothing)
                lstProjectVersion.Items.Clear()
            End If

            ' The layout is optional. It gets the same ownership check and refill rule as the
            ' template. When no layout is posted, only its version list is cleared.
            If Request.Form("hidLayoutId") <> "" Then
                layoutID = New Guid(Request.Form("hidLayoutId"))
                layout = ProjectController.GetProject(layoutID)

                If layout.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                End If

                SetLayout(layout.ProjectGuid, layout.Name)

                If Request.Form("hidUpdateLayout") = "1" Then
                    FillVersionDropdown(lstLayoutVersion, layoutID)
                End If
            Else
                lstLayoutVersion.Items.Clear()
            End If

            ' hidTab survives the postback, so the tab the user was on is reopened by replaying
            ' pageChange with both hidden values.
            If Not String.IsNullOrEmpty(hidTab.Value) Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "pageChange($('#hidTab').val(), $('#hidTabPage').val());", True)
            End If
        Else
            ' First load only: the file extensions are appended to the checkbox captions. On
            ' postbacks the captions come back with the rest of the control state, so repeating
            ' this would append the extensions a second time.
            chkDoc.Text += " (doc)"
            chkDocx.Text += " (docx, docm)"
            chkPdf.Text += " (pdf)"
            chkRtf.Text += " (rtf)"
            chkOdt.Text += " (odt)"
            chkXps.Text += " (xps)"
            chkMht.Text += " (mht)"
            chkPptx.Text += " (pptx)"
            chkPresPdf.Text += " (pdf)"
            chkOdp.Text += " (odp)"
            chkPresXps.Text += " (xps)"

            ' A stored global PDF format of 1 selects the PDF/A buttons in all three PDF groups.
            ' Any other value selects the PDF 1.5 buttons. When editing, BindOutputFormat later
            ' overrides these defaults with the stored outputs.
            If GlobalOptionsController.GetPdfFormat(busId, False) = 1 Then
                rdoPDFA.Checked = True
                rdoPresPDFA.Checked = True
                rdoSpreadPDFA.Checked = True
            Else
                rdoPDF15.Checked = True
                rdoPresPDF15.Checked = True
                rdoSpreadPDF15.Checked = True
            End If

            chkEmbedFonts.Checked = GlobalOptionsController.GetEmbedFonts(busId, False)

            ' The same default scheme applies to Word output: 1 selects the 2010 button, anything
            ' else selects 2007.
            If GlobalOptionsController.GetDocxFormat(busId, False) = 1 Then
                rdoDocx2010.Checked = True
            Else
                rdoDocx2007.Checked = True
            End If

            ' Page transition logging defaults to on only when the interaction log module is
            ' licensed and the global option is set. An edited group's stored value replaces this
            ' default below.
            chkLogPageTransition.Checked = LicenseController.HasModule(busId, CybevexModule.InteractionLog) AndAlso GlobalOptionsController.GetLogInteraction(busId, False)

            ' These flags arrive through redirects. Saved=1 comes from btnSave_Click or from the
            ' skin control's RedirectUrl, and both Saved and Removed also run updateSkin on the
            ' client. Error=1 shows a fixed message. Any other Error value is URL-decoded,
            ' sanitized and shown as the warning text.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Cybevex.Manage.Resources.Strings.MsgSaved, False)
                ClientScript.RegisterStartupScript(GetType(Page), Guid.NewGuid().ToString(), "updateSkin();", True)
            ElseIf Request.QueryString("Removed") = "1" Then
                DisplayMessage(Cybevex.ViewModel.Core.Resources.Strings.MsgDeletedImage, False)
                ClientScript.RegisterStartupScript(GetType(Page), Guid.NewGuid().ToString(), "updateSkin();", True)
            ElseIf Request.QueryString("Error") = "1" Then
                DisplayMessage(Cybevex.Manage.Resources.Strings.MsgSettingsError, True)
            ElseIf Request.QueryString("Error") IsNot Nothing Then
                DisplayMessage(Cybevex.Common.HtmlParsing.Sanitize(HttpUtility.UrlDecode(Request.QueryString("Error"))), True)
            End If
            ' The tab and page names from the query go into quoted JavaScript literals, so
            ' JavaScriptStringEncode keeps them from closing the quotes.
            If Not String.IsNullOrEmpty(Request.QueryString("tab")) Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "pageChange('" + HttpUtility.JavaScriptStringEncode(Request.QueryString("tab")) + "', '" + HttpUtility.JavaScriptStringEncode(Request.QueryString("page")) + "');", True)
            End If

            ' No ID means a new publication. The schedule, delete, id and URL parts are hidden
            ' because no group exists yet.
            If Request.QueryString("ID") = "" Then
                divSchedule.Visible = False
                btnSchedule.Visible = False
                btnDelete.Visible = False
                rowId.Visible = False
                rowURL.Visible = False
            Else
                ' A Label renders its text as raw HTML, so the ID from the query is HTML-encoded
                ' first.
                lblPublishGuid.Text = Microsoft.Security.Application.Encoder.HtmlEncode(Request.QueryString("ID"))
            End If

            ' A FolderID in the query preselects that folder. For a new publication, Docx, Pptx
            ' and Xlsx output are checked as starting defaults. The same defaults are set again
            ' when a ProjectID is given.
            If Request.QueryString("FolderID") <> "" Then
                folderId = New Guid(Request.QueryString("FolderID"))
                currentFolder = FolderController.GetFolder(folderId)
                SetFolder(currentFolder.FolderGuid, currentFolder.Name)

                If Request.QueryString("ID") = "" Then
                    chkDocx.Checked = True
                    chkPptx.Checked = True
                    chkXlsx.Checked = True
                End If
            End If
            ' A ProjectID in the query preselects the project and always loads its version list,
            ' whether the page is creating or editing.
            If Request.QueryString("ProjectID") <> "" Then
                projectID = New Guid(Request.QueryString("ProjectID"))
                template = ProjectController.GetProject(projectID)
                SetProject(template)

                If Request.QueryString("ID") = "" Then
                    chkDocx.Checked = True
                    chkPptx.Checked = True
                    chkXlsx.Checked = True
                End If

                FillVersionDropdown(lstProjectVersion, New Guid(Request.QueryString("ProjectID")))
            End If
            ' Arriving from the project folders page also requires the Design permission.
            If Request.QueryString("FromProjectFolders") = "1" Then
                CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
            End If

            If Request.QueryString("ID") <> "" Then
                ' Editing, so load back information for this published version
                Dim group As Model.ProjectGroup = ProjectGroupController.GetProjectGroup(New Guid(Request.QueryString("ID")), True, Nothing)
                If group IsNot Nothing AndAlso ProjectController.GetProject(group.ContentGuid).BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                End If
                ' The stored TroubleshootingMode flags are unpacked into the three troubleshooting
                ' checkboxes. btnSave_Click shows how these flags are built.
                Dim troubleshooting = New TroubleshootingMode(group.TroubleshootingMode)

                txtHelpText.Text = group.HelpText
                txtFinishText.Text = group.FinishText
                txtPostGenerateText.Text = group.PostGenerateText


                chkAllowPreview.Checked = group.AllowPreview
                chkAllowRestart.Checked = group.AllowRestart
                chkAllowSave.Checked = group.AllowSave
                chkAutoCreateInProgressForms.Checked = group.AutoCreateInProgressForms
                chkUpdateFields.Checked = group.UpdateDocumentFields
                chkEnforceValidation.Checked = group.EnforceValidation
                chkHideNavigationPane.Checked = group.HideNavigationPane
                chkAvailability.Checked = group.EnforceAvailabilityPeriod
                chkShowFormActivity.Checked = group.ShowFormActivity
                chkMatchProjectVersion.Checked = group.MatchProjectVersion
                chkOfflineDataSources.Checked = group.OfflineDataSources
                chkLogPageTransition.Checked = group.LogPageTransition
                chkTroubleshooting.Checked = troubleshooting.HasTroubleshooting
                chkShowVariables.Checked = troubleshooting.ShowVariables
                chkShowDatasourceData.Checked = troubleshooting.ShowDatasourceData
                chkSetAsHome.Checked = group.IsHomePage

                projectSkin.Skin = group.Skin
                ' After the skin control saves, it redirects here with Saved=1 and the skin tab
                ' selected. folderId holds the FolderID from the query when one was given;
                ' otherwise it is still its default value.
                projectSkin.RedirectUrl = String.Format("PublishProject.aspx?FolderID={0}&ID={1}&ProjectID={2}&type={3}&Saved=1&tab=tabSkinSettings&page=pageSkinSettings", folderId.ToString(), group.ProjectGroupGuid.ToString(), group.ContentGuid.ToString(), Request.QueryString("type"))

                ' The start and finish dates are both optional. A missing date leaves the date
                ' control untouched.
                If group.PublishStartDate IsNot Nothing Then
                    dteFrom.Value = group.PublishStartDate.Value
                End If
                If group.PublishFinishDate IsNot Nothing Then
                    dteUntil.Value = group.PublishFinishDate.Value
                End If

                template = ProjectController.GetProject(group.ContentGuid)
                SetProject(template)

                FillVersionDropdown(lstProjectVersion, template.ProjectGuid)
                ' An empty stored version selects the "0" item that FillVersionDropdown puts
                ' first, meaning no fixed version.
                lstProjectVersion.SelectedValue = If(Not String.IsNullOrEmpty(group.ContentVersion), group.ContentVersion, "0")

                ' This runs after the first-load defaults, so the stored outputs set the
                ' checkboxes and radio buttons for every format the group has.
                BindOutputFormat(group.ProjectGroupGuid)

                ' A layout is shown only when LayoutGuid has a value other than Guid.Empty. Its
                ' version list and selection follow the same rule as the template's.
                If group.LayoutGuid IsNot Nothing AndAlso group.LayoutGuid <> Guid.Empty Then
                    layout = ProjectController.GetProject(group.LayoutGuid.Value)
                    SetLayout(layout.ProjectGuid, layout.Name)

                    FillVersionDropdown(lstLayoutVersion, layout.ProjectGuid)
                    lstLayoutVersion.SelectedValue = If(Not String.IsNullOrEmpty(group.LayoutVersion), group.LayoutVersion, "0")
                End If

                ' The public form URL is built from the folder name and the project name, then
                ' HTML-encoded for the label. The reset URL for the skin control depends only on
                ' the group guid.
                lblProduceURL.Text = Encoder.HtmlEncode(GetTemplateWizardUrl(currentFolder.Name, template.Name))
                projectSkin.ResetUrl = Encoder.HtmlEncode(GetResetUrl(group.ProjectGroupGuid))
            End If

            ' When Type is 6, the layout row, all three output tabs, the non-dashboard options and
            ' both finish texts are hidden, leaving only the options that still apply.
            If Request.QueryString("Type") <> "" AndAlso CDbl(Request.QueryString("Type")) = 6 Then
                rowLayout.Visible = False

                tabOutput.Visible = False
                pageOutput.Visible = False

                tabPresOutput.Visible = False
                pagePresOutput.Visible = False

                tabSpreadOutput.Visible = False
                pageSpreadOutput.Visible = False

                nonDashboardOptions.Visible = False

                lblFinishText.Visible = False
                txtFinishText.Visible = False
                lblPostGenerateText.Visible = False
                txtPostGenerateText.Visible = False
            End If

            ' The date rows and the troubleshooting rows are synced once with the checkbox states
            ' loaded above. The CheckedChanged handlers keep them in sync on later postbacks.
            DisplayAvailabilityDates()
            DisplayTroubleshootingOptions()
        End If
        ' This runs on every response. It clears both update flags on the client, so a later
        ' postback neither rebuilds a version list nor skips validation unless a picker sets the
        ' flag again.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ResetUpdate", "document.getElementById('hidUpdateTemplate').value = '';document.getElementById('hidUpdateLayout').value = '';", True)
    End Sub

    ''' <summary>
    ''' The return page depends on how this page was reached: the project folders page, the project
    ''' editor when a ProjectID is present, or else the folder list.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If Request.QueryString("FromProjectFolders") = "1" Then
            Response.Redirect("ProjectFolders.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ProjectID")))
        ElseIf Request.QueryString("ProjectID") <> "" Then
            Response.Redirect("ProjectEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ProjectID")))
        Else
            Response.Redirect("Folders.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("FolderID")))
        End If
    End Sub

    ''' <summary>
    ''' Unpublishes the group named by the ID query value. Ownership is checked through the group's
    ''' project before deletion. The audit entry records the project, group and folder ids exactly
    ''' as they appear in the query string.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim deleteGroup As Model.ProjectGroup = ProjectGroupController.GetProjectGroup(New Guid(Request.QueryString("ID")), True, Nothing)
        If deleteGroup IsNot Nothing AndAlso ProjectController.GetProject(deleteGroup.ContentGuid).BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
            Exit Sub
        End If
        ProjectGroupController.Delete(New Guid(Request.QueryString("ID")))
        AuditLogger.LogEvent("UnPublish Project", "Project Guid: " & Request.QueryString("ProjectID") & " | Project Group Guid: " & Request.QueryString("ID") & " | UnPublished Folder Guid: " & Request.QueryString("FolderID"))
        Response.Redirect("Folders.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("FolderID")))
    End Sub

    ''' <summary>
    ''' Saves the publication in a fixed order. It checks that the page is valid, reads the
    ''' hidden-field selections, rejects a duplicate in the folder, checks the license, loads or
    ''' creates the group, copies the options, writes the group, rewrites the outputs for content
    ''' projects, and finally redirects to a fresh GET of this page.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim group As Model.ProjectGroup = New Model.ProjectGroup()
        Dim folderId As Guid
        Dim projectID As Guid
        Dim layoutId As Nullable(Of Guid)
        Dim output As GroupOutput = New GroupOutput()
        Dim projectVersion As String = Nothing
        Dim layoutVersion As String = Nothing
        Dim selectedProjectType As ProjectType

        ' Nothing is saved unless every validator passed. On picker-change postbacks,
        ' SkipValidation makes the folder, template and layout validators pass.
        If Page.IsValid Then
            ' An empty hidden field leaves the matching guid at its default. projectID and
            ' folderId are used that way in the duplicate check and the license check.
            If Request.Form("hidFolderId") <> "" Then
                folderId = New Guid(Request.Form("hidFolderId"))
            End If
            If Request.Form("hidTemplateId") <> "" Then
                projectID = New Guid(Request.Form("hidTemplateId"))
                ' The "0" item means no fixed version, and it is stored as Nothing.
                If lstProjectVersion.SelectedValue <> "0" Then
                    projectVersion = lstProjectVersion.SelectedValue
                End If
            End If
            If Request.Form("hidLayoutId") <> "" Then
                layoutId = New Guid(Request.Form("hidLayoutId"))
                If lstLayoutVersion.SelectedValue <> "0" Then
                    layoutVersion = lstLayoutVersion.SelectedValue
                End If
            End If

            ' For edits the project type comes from the hidden field the client keeps. For new
            ' publications it is replaced below by the type stored on the project.
            selectedProjectType = CType(Request.Form("hidProjectType"), ProjectType)

            ' A folder may publish a given project only once. Any group in the folder with the
            ' same ContentGuid stops the save, unless it is the group being edited. Example:
            ' editing group A of project P in folder F, where group B also publishes P, shows
            ' MsgProjectFolderExists.
            For Each pg As ProjectGroup In ProjectGroupController.GetProjectGroupsByFolder(folderId)
                If pg.ContentGuid = projectID Then
                    If Request.QueryString("ID") <> "" Then
                        If Request.QueryString("ID") = "" OrElse Request.QueryString("ID") = pg.ProjectGroupGuid.ToString() Then Continue For
                    End If
                    DisplayMessage(Cybevex.Manage.Resources.Strings.MsgProjectFolderExists, True)
                    Exit Sub
                End If
            Next

            ' CheckForProjectLicense reports why it failed through licenseError. A reason not
            ' listed here leaves the message empty, but the save still stops.
            Dim licenseError As LicenseCheckError = Nothing
            If Not LicenseController.CheckForProjectLicense(UserSettings.BusinessUnit, folderId, projectID, False, 1, licenseError) Then
                Dim message As String = String.Empty
                Select Case licenseError
                    Case LicenseCheckError.LicenseExpired
                        message = Resources.Strings.MsgPublishFailedLicenseExpired
                    Case LicenseCheckError.AnonymousProjectLicensesExceedsLimit
                        message = Resources.Strings.MsgAnonymousProjectLicensesExceedsLimit
                    Case LicenseCheckError.InternalProjectLicensesExceedsLimit
                        message = Resources.Strings.MsgInternalProjectLicensesExceedsLimit
                End Select

                DisplayMessage(message, True)
                Exit Sub
            End If

            ' When editing, the stored group is reloaded, so any property not assigned below keeps
            ' its stored value.
            If Request.QueryString("ID") <> "" Then
                group = ProjectGroupController.GetProjectGroup(New Guid(Request.QueryString("ID")), True, Nothing)
                If group IsNot Nothing AndAlso ProjectController.GetProject(group.ContentGuid).BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                    Exit Sub
                End If
            Else
                ' On a first publish, the group reuses the project's guid as its own when no group
                ' already has that guid. Example: publishing project P for the first time gives a
                ' group with id P; publishing P to a second folder gets a new guid.
                If ProjectGroupController.GetProjectGroup(projectID, False, Nothing) Is Nothing Then
                    group.ProjectGroupGuid = projectID
                Else
                    group.ProjectGroupGuid = Guid.NewGuid()
                End If
                selectedProjectType = CType(ProjectController.GetProject(projectID).ProjectTypeId, ProjectType)
            End If

            ' The control is given the group's current skin before Save, and further down the
            ' group takes its skin back from the control.
            projectSkin.Skin = group.Skin
            projectSkin.Save()

            ' Dashboard publications ignore most options. Further down, each option is forced off
            ' for them and the navigation pane is forced hidden, whatever the checkboxes show.
            Dim isDashboard As Boolean = selectedProjectType = ProjectType.Dashboard

            group.FolderGuid = folderId
            group.ContentGuid = projectID

            group.LayoutGuid = layoutId

            group.ContentVersion = projectVersion
            group.LayoutVersion = layoutVersion

            group.HelpText = Me.txtHelpText.Text
            group.FinishText = Me.txtFinishText.Text
            group.PostGenerateText = Me.txtPostGenerateText.Text

            group.AllowPreview = chkAllowPreview.Checked AndAlso Not isDashboard
            group.LogPageTransition = chkLogPageTransition.Checked AndAlso Not isDashboard
            group.AllowRestart = Me.chkAllowRestart.Checked AndAlso Not isDashboard
            group.AllowSave = chkAllowSave.Checked AndAlso Not isDashboard
            group.AutoCreateInProgressForms = chkAutoCreateInProgressForms.Checked AndAlso Not isDashboard
            group.UpdateDocumentFields = Me.chkUpdateFields.Checked AndAlso Not isDashboard
            group.EnforceValidation = Me.chkEnforceValidation.Checked AndAlso Not isDashboard
            group.HideNavigationPane = If(Me.chkHideNavigationPane.Checked, True, isDashboard)
            group.ShowFormActivity = Me.chkShowFormActivity.Checked AndAlso Not isDashboard
            ' Availability and home-page settings apply to every project type.
            group.EnforceAvailabilityPeriod = chkAvailability.Checked
            group.MatchProjectVersion = chkMatchProjectVersion.Checked AndAlso Not isDashboard
            group.OfflineDataSources = chkOfflineDataSources.Checked AndAlso Not isDashboard
            group.IsHomePage = chkSetAsHome.Checked
            group.Skin = Me.projectSkin.Skin

            ' Troubleshooting starts at Nothing, meaning no flags set. Example: troubleshooting
            ' checked, variables shown and datasource data hidden gives FullMessages Or
            ' HideDatasourceData.
            Dim troubleshootingFlags As TroubleshootingType = Nothing
            If chkTroubleshooting.Checked Then
                troubleshootingFlags = TroubleshootingType.FullMessages
                If Not chkShowVariables.Checked Then
                    troubleshootingFlags = troubleshootingFlags Or TroubleshootingType.HideVariables
                End If
                If Not chkShowDatasourceData.Checked Then
                    troubleshootingFlags = troubleshootingFlags Or TroubleshootingType.HideDatasourceData
                End If
            End If
            group.TroubleshootingMode = troubleshootingFlags

            ' Dates are kept only while availability is enforced. An invalid or empty date is
            ' stored as Nothing, leaving that end of the period open.
            If chkAvailability.Checked Then
                If dteFrom.IsValidDate() Then
                    group.PublishStartDate = dteFrom.Value
                Else
                    group.PublishStartDate = Nothing
                End If

                If dteUntil.IsValidDate() Then
                    group.PublishFinishDate = dteUntil.Value
                Else
                    group.PublishFinishDate = Nothing
                End If
            Else
                group.PublishStartDate = Nothing
                group.PublishFinishDate = Nothing
            End If

            ' The group is written before its outputs, so the outputs below are stored against the
            ' group's guid.
            ProjectGroupController.Update(group)

            ' Only content projects store output formats. Their existing outputs are deleted
            ' first, so the stored set matches the checked boxes exactly. For other types the
            ' existing outputs are left untouched.
            If selectedProjectType = ProjectType.Content Then
                GroupOutputController.Delete(group.ProjectGroupGuid)
                output.GroupGuid = group.ProjectGroupGuid

                ' A single GroupOutput instance is reused for every format. Each checked format
                ' sets OutputType, and Lock where it has a lock box, then calls Update once.
                If chkDoc.Checked Then
                    output.OutputType = OutputType.Doc
                    output.Lock = chkLockDoc.Checked
                    GroupOutputController.Update(output)
                End If

                If chkDocx.Checked Then
                    ' The 2007 radio button selects Docx; otherwise Docx2010 is stored.
                    If rdoDocx2007.Checked Then
                        output.OutputType = OutputType.Docx
                    Else
                        output.OutputType = OutputType.Docx2010
                    End If
                    output.Lock = chkLockDocx.Checked
                    GroupOutputController.Update(output)
                End If

                ' PDF/A is always stored with Lock False, whatever the lock box shows. The
                ' presentation and spreadsheet PDF blocks follow the same rule. Only the document
                ' PDF carries the embedded-font and outline settings.
                If chkPdf.Checked Then
                    If rdoPDFA.Checked Then
                        output.OutputType = OutputType.PDFa
                        output.Lock = False
                    Else
                        output.OutputType = OutputType.PDF
                        output.Lock = chkLockPdf.Checked
                    End If
                    output.EmbedFullFonts = chkEmbedFonts.Checked
                    output.CreateOutline = chkCreateOutline.Checked
                    GroupOutputController.Update(output)
                End If

                If chkRtf.Checked Then
                    output.OutputType = OutputType.Rtf
                    GroupOutputController.Update(output)
                End If

                If chkOdt.Checked Then
                    output.OutputType = OutputType.Odt
                    GroupOutputController.Update(output)
                End If

                If chkXps.Checked Then
                    output.OutputType = OutputType.Xps
                    output.Lock = chkLockXps.Checked
                    GroupOutputController.Update(output)
                End If

                If chkMht.Checked Then
                    output.OutputType = OutputType.Mht
                    GroupOutputController.Update(output)
                End If

                If chkPptx.Checked Then
                    output.OutputType = OutputType.Pptx
                    output.Lock = chkLockPptx.Checked
                    GroupOutputController.Update(output)
                End If

                If chkPresPdf.Checked Then
                    If rdoPresPDFA.Checked Then
                        output.OutputType = OutputType.PresPdfA
                        output.Lock = False
                    Else
                        output.OutputType = OutputType.PresPdf
                        output.Lock = chkLockPresPdf.Checked
                    End If
                    GroupOutputController.Update(output)
                End If

                If chkOdp.Checked Then
                    output.OutputType = OutputType.Odp
                    GroupOutputController.Update(output)
                End If

                If chkPresXps.Checked Then
                    output.OutputType = OutputType.PresXps
                    output.Lock = chkLockPresXps.Checked
                    GroupOutputController.Update(output)
                End If

                If chkPs.Checked Then
                    output.OutputType = OutputType.Ps
                    GroupOutputController.Update(output)
                End If

                If chkXlsx.Checked Then
                    output.OutputType = OutputType.Xlsx
                    output.Lock = chkLockXlsx.Checked
                    GroupOutputController.Update(output)
                End If

                If chkXls.Checked Then
                    output.OutputType = OutputType.Xls
                    output.Lock = chkLockXls.Checked
                    GroupOutputController.Update(output)
                End If

                If chkSpreadPdf.Checked Then
                    If rdoSpreadPDFA.Checked Then
                        output.OutputType = OutputType.SpreadPdfA
                        output.Lock = False
                    Else
                        output.OutputType = OutputType.SpreadPdf
                        output.Lock = chkLockSpreadPdf.Checked
                    End If
                    GroupOutputController.Update(output)
                End If

                If chkOds.Checked Then
                    output.OutputType = OutputType.Ods
                    GroupOutputController.Update(output)
                End If

                If chkSpreadXps.Checked Then
                    output.OutputType = OutputType.SpreadXps
                    output.Lock = chkLockSpreadXps.Checked
                    GroupOutputController.Update(output)
                End If
            End If

            ' The audit action name separates edits from new publications by whether an ID was in
            ' the query.
            AuditLogger.LogEvent(If(Request.QueryString("ID") <> "", "Edit Published Project", "Publish Project"), "Project Guid: " & group.ContentGuid.ToString() & " | Project Group Guid: " & group.ProjectGroupGuid.ToString() & " | Published Folder Guid: " & group.FolderGuid.ToString())
            ' Redirecting to a GET with Saved=1, the group ID, the numeric project type and the
            ' open tab makes the page reload in first-load mode. It then shows the stored state
            ' and the saved message, and refreshing the browser does not post the form again.
            Response.Redirect("PublishProject.aspx?Saved=1&FolderID=" & HttpUtility.UrlEncode(folderId.ToString()) & "&ID=" & HttpUtility.UrlEncode(group.ProjectGroupGuid.ToString()) & "&ProjectID=" & HttpUtility.UrlEncode(group.ContentGuid.ToString()) & "&type=" & HttpUtility.UrlEncode(CStr(CInt(selectedProjectType))) & "&tab=" & HttpUtility.UrlEncode(hidTab.Value) & "&page=" & HttpUtility.UrlEncode(hidTabPage.Value))
        End If
    End Sub

    ''' <summary>
    ''' Encoder.JavaScriptEncode returns the name already wrapped in quotes, which is why the second
    ''' argument has no quotes around it while the guid does.
    ''' </summary>
    Private Sub SetFolder(ByVal id As Guid, ByVal name As String)
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SetFolder", String.Format("saveFolder('{0}', {1});", id.ToString(), Encoder.JavaScriptEncode(name)), True)
    End Sub

    ''' <summary>
    ''' Both branches register under the same key, SetContent, and pass the Type query value as the
    ''' first argument. With no project, saveProject gets an empty id and a blank name.
    ''' </summary>
    Private Sub SetProject(ByVal selectedProject As Model.Project)
        If selectedProject Is Nothing Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SetContent", String.Format("saveProject({0}, '', '\xa0');", CInt(Request.QueryString("Type"))), True)
        Else
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SetContent", String.Format("saveProject({0}, '{1}', {2});", CInt(Request.QueryString("Type")), selectedProject.ProjectGuid.ToString(), Encoder.JavaScriptEncode(selectedProject.Name)), True)
        End If
    End Sub

    ''' <summary>
    ''' The layout uses its own script key, so it can be registered alongside the project's
    ''' SetContent script in the same response.
    ''' </summary>
    Private Sub SetLayout(ByVal id As Guid, ByVal name As String)
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SetLayout", String.Format("saveProject(2, '{0}', {1});", id.ToString(), Encoder.JavaScriptEncode(name)), True)
    End Sub

    ''' <summary>
    ''' Maps each stored output of the group back onto the form. Paired types, such as Docx and
    ''' Docx2010 or PDF and PDFa, share one checkbox and choose the radio button. For the PDF/A
    ''' variants the lock box is unchecked. Formats the group does not have keep whatever state they
    ''' already had.
    ''' </summary>
    Private Sub BindOutputFormat(ByVal groupGuid As Guid)
        Dim outputTypes As GroupOutputCollection = GroupOutputController.GetGroupOutput(groupGuid)

        For Each output As GroupOutput In outputTypes
            Select Case output.OutputType
                Case OutputType.Doc
                    chkDoc.Checked = True
                    chkLockDoc.Checked = output.Lock
                Case OutputType.Docx, OutputType.Docx2010
                    chkDocx.Checked = True
                    chkLockDocx.Checked = output.Lock

                    If output.OutputType = OutputType.Docx2010 Then
                        rdoDocx2007.Checked = False
                        rdoDocx2010.Checked = True
                    Else
                        rdoDocx2007.Checked = True
                        rdoDocx2010.Checked = False
                    End If
                Case OutputType.PDF, OutputType.PDFa
                    chkPdf.Checked = True
                    If output.OutputType = OutputType.PDFa Then
                        rdoPDF15.Checked = False
                        rdoPDFA.Checked = True
                        chkLockPdf.Checked = False
                    Else
                        rdoPDF15.Checked = True
                        rdoPDFA.Checked = False
                        chkLockPdf.Checked = output.Lock
                    End If
                    chkEmbedFonts.Checked = output.EmbedFullFonts
                    chkCreateOutline.Checked = output.CreateOutline
                Case OutputType.Rtf
                    chkRtf.Checked = True
                Case OutputType.Odt
                    chkOdt.Checked = True
                Case OutputType.Xps
                    chkXps.Checked = True
                    chkLockXps.Checked = output.Lock
                Case OutputType.Mht
                    chkMht.Checked = True
                Case OutputType.Pptx
                    chkPptx.Checked = True
                    chkLockPptx.Checked = output.Lock
                Case OutputType.PresPdf, OutputType.PresPdfA
                    chkPresPdf.Checked = True
                    If output.OutputType = OutputType.PresPdfA Then
                        rdoPresPDF15.Checked = False
                        rdoPresPDFA.Checked = True
                        chkLockPresPdf.Checked = False
                    Else
                        rdoPresPDF15.Checked = True
                        rdoPresPDFA.Checked = False
                        chkLockPresPdf.Checked = output.Lock
                    End If
                Case OutputType.PresXps
                    chkPresXps.Checked = True
                    chkLockPresXps.Checked = output.Lock
                Case OutputType.Ps
                    chkPs.Checked = True
                Case OutputType.Odp
                    chkOdp.Checked = True
                Case OutputType.Xlsx
                    chkXlsx.Checked = True
                    chkLockXlsx.Checked = output.Lock
                Case OutputType.Xls
                    chkXls.Checked = True
                    chkLockXls.Checked = output.Lock
                Case OutputType.SpreadPdf, OutputType.SpreadPdfA
                    chkSpreadPdf.Checked = True
                    If output.OutputType = OutputType.SpreadPdfA Then
                        rdoSpreadPDF15.Checked = False
                        rdoSpreadPDFA.Checked = True
                        chkLockSpreadPdf.Checked = False
                    Else
                        rdoSpreadPDF15.Checked = True
                        rdoSpreadPDFA.Checked = False
                        chkLockSpreadPdf.Checked = output.Lock
                    End If
                Case OutputType.Ods
                    chkOds.Checked = True
                Case OutputType.SpreadXps
                    chkSpreadXps.Checked = True
                    chkLockSpreadXps.Checked = output.Lock
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the project's version rows. Example: a row with Template_Version 3, a
    ''' Modified_Date and the Comment "fix" becomes the item "3 - &lt;local date&gt; (fix)" with
    ''' value 3. A null date or an empty comment drops that part of the text.
    ''' </summary>
    Private Sub FillVersionDropdown(ByVal dropdown As DropDownList, ByVal projectGuid As Guid)
        dropdown.Items.Clear()
        Dim projects As DataTable = ProjectController.GetProjectVersions(projectGuid)
        For Each pRow As DataRow In projects.Rows
            Dim targetItem As ListItem = New ListItem
            Dim templateName As String
            If pRow("Modified_Date") Is System.DBNull.Value Then
                templateName = pRow("Template_Version")
            Else
                templateName = pRow("Template_Version") & " - " & UserSettings.FormatLocalDate(CDate(pRow("Modified_Date")), "", False)
            End If
            If pRow("Comment") IsNot System.DBNull.Value Then
                If Not String.IsNullOrEmpty(pRow("Comment")) Then
                    templateName = templateName & (" (" & pRow("Comment") & ")")
                End If
            End If
            targetItem.Text = templateName
            targetItem.Value = pRow("Template_Version")
            dropdown.Items.Add(targetItem)
        Next

        ' The latest-version item is inserted after the loop at index 0, so it is listed first and
        ' selected by default. Its value 0 is what the validators and btnSave_Click test for.
        dropdown.Items.Insert(0, New ListItem(Resources.Strings.LatestVersion, 0))
    End Sub

    ''' <summary>
    ''' This is true on a postback raised by changing the template or layout picker. Or evaluates
    ''' both sides, and either flag is enough.
    ''' </summary>
    Private Function SkipValidation() As Boolean
        Return Request.Form("hidUpdateTemplate") = "1" Or Request.Form("hidUpdateLayout") = "1"
    End Function

    ''' <summary>
    ''' A folder must be chosen. The posted hidFolderId must be non-empty and must differ from
    ''' Guid.Empty's text, or the save is blocked.
    ''' </summary>
    Protected Sub valFolderRequired_ServerValidate(ByVal source As Object, ByVal args As ServerValidateEventArgs) Handles valFolderRequired.ServerValidate
        If SkipValidation() Then
            args.IsValid = True
            Return
        End If
        If Request.Form("hidFolderId") <> "" Then
            If Request.Form("hidFolderId") <> Guid.Empty.ToString() Then
                args.IsValid = True
                Return
            End If
        End If

        args.IsValid = False
    End Sub

    ''' <summary>
    ''' One validator reports two conditions, so its message is set for each case. A template is
    ''' required, and a fixed version cannot be combined with matching the project version.
    ''' </summary>
    Protected Sub valTemplate_ServerValidate(ByVal source As Object, ByVal args As ServerValidateEventArgs) Handles valTemplate.ServerValidate
        If SkipValidation() Then
            args.IsValid = True
            Return
        End If
        If Request.Form("hidTemplateId") <> "" Then
            If chkMatchProjectVersion.Checked AndAlso lstProjectVersion.SelectedValue <> "0" Then
                valTemplate.ErrorMessage = Resources.Strings.VersionCannotBeDefinedWithMatchProjectVersion
                args.IsValid = False
                Return
            End If

            args.IsValid = True
            Return
        End If

        valTemplate.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Project)
        args.IsValid = False
    End Sub

    ''' <summary>
    ''' The layout is optional. When one is chosen, it follows the same version rule as the
    ''' template.
    ''' </summary>
    Protected Sub valLayout_ServerValidate(ByVal source As Object, ByVal args As ServerValidateEventArgs) Handles valLayout.ServerValidate
        If SkipValidation() Then
            args.IsValid = True
            Return
        End If
        If Request.Form("hidLayoutId") <> "" Then
            If chkMatchProjectVersion.Checked AndAlso lstLayoutVersion.SelectedValue <> "0" Then
                valLayout.ErrorMessage = Resources.Strings.VersionCannotBeDefinedWithMatchProjectVersion
                args.IsValid = False
                Return
            End If
        End If

        args.IsValid = True
    End Sub

    ''' <summary>
    ''' InnerText encodes the message, so text from the query string is shown as text, not markup.
    ''' The class switches between the warning style and the normal style.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    ''' <summary>
    ''' Example: a ProduceUrl ending in a slash has it trimmed before "/wizard/" and the group guid
    ''' are added. An empty setting yields a URL that starts at "/wizard/".
    ''' </summary>
    Private Shared Function GetResetUrl(ByVal projectGroupGuid As Guid) As String
        Dim produceUrl As String = ""

        If Not String.IsNullOrEmpty(ApplicationSettings.ProduceUrl) Then
            produceUrl = ApplicationSettings.ProduceUrl.TrimEnd("/"c)
        End If

        Return produceUrl & "/wizard/" & projectGroupGuid.ToString()
    End Function

    ''' <summary>
    ''' Builds the public form address from the configured ProduceUrl. A "/b/" business unit segment
    ''' is added only when the catalog holds more than one business unit and the ProduceUrl option
    ''' returned by GetProduceUrl matches the application setting.
    ''' </summary>
    Private Function GetTemplateWizardUrl(ByVal folderName As String, ByVal projectName As String) As String
        Dim produceUrl As String = ApplicationSettings.ProduceUrl
        Dim wizUrl As String = ""
        If Not String.IsNullOrEmpty(produceUrl) Then
            wizUrl = produceUrl.TrimEnd("/"c)
        End If

        If New CybevexCatalog().BusinessUnits.Count() > 1 AndAlso GlobalOptionsController.GetProduceUrl(Guid.Empty, False, True) = produceUrl Then
            Dim businessUnitIdentifier = BusinessUnitController.GetBusinessUnit(UserSettings.BusinessUnit).IdentifyBusinessUnit
            wizUrl += "/b/" & businessUnitIdentifier.ToString()
        End If

        ' When the folder name or the project name contains any of < > * % & : \ ? or a dot, both
        ' names go into the query string. Otherwise they become path segments. Example: a folder
        ' named Q1.Reports uses the folder= and form= form.
        If Regex.IsMatch(folderName + projectName, "[<>\*%&:\\\?.]+") Then
            wizUrl += "/Form/?folder=" + Encoder.UrlEncode(folderName) + "&form=" + Encoder.UrlEncode(projectName)
        Else
            wizUrl += "/Form/" + Encoder.UrlPathEncode(folderName) + "/" + Encoder.UrlPathEncode(projectName) + "/"
        End If

        Return wizUrl
    End Function

    ''' <summary>
    ''' The schedule page gets the folder, the group ID and the type straight from this page's query
    ''' string.
    ''' </summary>
    Protected Sub btnSchedule_Click(sender As Object, e As EventArgs) Handles btnSchedule.Click
        Response.Redirect("ScheduleProject.aspx?FolderId=" & HttpUtility.UrlEncode(Request.QueryString("FolderId")) & "&ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&type=" & HttpUtility.UrlEncode(Request.QueryString("type")))
    End Sub

    ''' <summary>
    ''' Runs only when availability is enforced. A valid end date must be later than today, and a
    ''' valid start date must not be after it. Without a valid end date, a valid start date is
    ''' required. Example: end date today fails; start date after end date fails; start date only
    ''' passes; neither date fails.
    ''' </summary>
    Protected Sub CheckAvailability(source As Object, args As ServerValidateEventArgs)
        If chkAvailability.Checked Then
            If dteUntil.IsValidDate() Then
                If DateTime.Compare(dteUntil.Value, UserSettings.GetToday()) <= 0 Then
                    valAvailability.ErrorMessage = Cybevex.Manage.Resources.Strings.AvailabilityEndDateMustBeFuture
                    args.IsValid = False
                    Return
                End If

                If dteFrom.IsValidDate() AndAlso DateTime.Compare(dteFrom.Value, dteUntil.Value) > 0 Then
                    valAvailability.ErrorMessage = Cybevex.Manage.Resources.Strings.StartDateMustBeBeforeEndDate
                    args.IsValid = False
                    Return
                End If
            ElseIf Not dteFrom.IsValidDate() Then
                valAvailability.ErrorMessage = Cybevex.Manage.Resources.Strings.InvalidAvailabilityDates
                args.IsValid = False
                Return
            End If
        End If
        args.IsValid = True
    End Sub

    ''' <summary>
    ''' Each change of the checkbox posts back, so the date rows are shown or hidden to match.
    ''' </summary>
    Protected Sub chkAvailability_CheckedChanged(sender As Object, e As EventArgs) Handles chkAvailability.CheckedChanged
        DisplayAvailabilityDates()
    End Sub

    Private Sub DisplayAvailabilityDates()
        If chkAvailability.Checked Then
            trFrom.Visible = True
            trUntil.Visible = True
        Else
            trFrom.Visible = False
            trUntil.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Turning troubleshooting on checks both show options by default, so no data is hidden until
    ''' the user unchecks one.
    ''' </summary>
    Protected Sub chkTroubleshooting_CheckedChanged(sender As Object, e As EventArgs) Handles chkTroubleshooting.CheckedChanged
        DisplayTroubleshootingOptions()
        If chkTroubleshooting.Checked Then
            chkShowVariables.Checked = True
            chkShowDatasourceData.Checked = True
        End If
    End Sub

    Private Sub DisplayTroubleshootingOptions()
        If chkTroubleshooting.Checked Then
            trTroubleshootingModeOptions.Visible = True
        Else
            trTroubleshootingModeOptions.Visible = False
        End If
    End Sub
End Class
