' Shows reports from local RDLC definitions in a ReportViewer, or hands the request to
' ResultsCSV.aspx for a CSV export. The first load defaults the range to the last month. It offers
' the Response and CSV reports only when data encryption is off. When opened with a ProjectID, it
' checks the user can edit that project's folder and preselects it. GenerateReport runs on first
' load and on each valid View click. It rebuilds the viewer, loads and translates the chosen
' definition, adds the shown dates and project as one-row parameter sources, and queries data for
' the range converted to UTC. Changing the report choice resets the viewer and shows only the
' controls that report needs.
Imports System.Web
Imports System.Xml
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms

Imports Cybevex.Controller
Imports Talrarix.MvcControllers

Public Class Reports
    Inherits BasePage

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents btnView As Global.System.Web.UI.WebControls.Button
    Protected WithEvents litReport As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboReport As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents dteFrom As Global.Cybevex.Manage.ctlDate
    Protected WithEvents dteTo As Global.Cybevex.Manage.ctlDate
    Protected WithEvents valCompareDates As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents litProject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboProject As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents litIncludeText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkIncludeText As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ReportViewer1 As Global.Microsoft.Reporting.WebForms.ReportViewer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Model.Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.Reports, "")

        If Not IsPostBack Then
            Dim today As DateTime = UserSettings.GetToday()
            dteTo.Value = today
            ' AddMonths clamps the day, so from the 31st the range starts on the last day of a
            ' shorter previous month.
            dteFrom.Value = today.AddMonths(-1)


            ReportViewer1.ShowZoomControl = False
            ReportViewer1.ExportContentDisposition = Microsoft.Reporting.WebForms.ContentDisposition.AlwaysInline

            ' With encryption on, no report is listed and the list is disabled, so GenerateReport
            ' finds no matching report and adds no data.
            If Not GlobalOptionsController.GetEncryptData(False) Then
                cboReport.Items.Add(New ListItem(Resources.Strings.Report_Response))
                cboReport.Items.Add(New ListItem(Resources.Strings.Report_ResultsCSV))
            Else
                cboReport.Enabled = False
            End If

            ' ProjectID must be GUID text; New Guid throws on any other format.
            If Request.QueryString("ProjectID") <> "" Then

                If Not ContentFolderController.UserCanEdit(ProjectController.GetProject(New Guid(Request.QueryString("ProjectID"))).FolderGuid, UserSettings.UserGuid) Then
                    CType(Master, ManageMaster).AccessDenied()
                End If

                ' This is for coming directly in from design area
                FillProjectDropdown()
                Dim project As Model.Project = ProjectController.GetProject(New Guid(Request.QueryString("ProjectID")))

                ' cboProject values are ProjectId strings, so this matches an item added by
                ' FillProjectDropdown just above.
                cboReport.SelectedValue = Resources.Strings.Report_Response
                cboProject.SelectedValue = project.ProjectId.ToString()

                litProject.Visible = True
                cboProject.Visible = True
                litIncludeText.Visible = True
                chkIncludeText.Visible = True
            End If

            GenerateReport()
        End If
    End Sub

    Private Sub GenerateReport()
        ' Captured before the Response path raises them, so the Unload handler can put them back.
        Dim oldSessionTimeOut As Integer = Session.Timeout
        Dim oldScriptTimeout As Integer = Server.ScriptTimeout

        ' Restores the limits captured above once the page has rendered, even if a fetch throws.
        AddHandler Me.Unload, Sub(s As Object, ev As EventArgs)
                                  Session.Timeout = oldSessionTimeOut
                                  Server.ScriptTimeout = oldScriptTimeout
                              End Sub

        Dim startDate As DateTime
        Dim finishDate As DateTime

        ' Reset drops whatever an earlier render left, so the data sources added below start from
        ' an empty set.
        ReportViewer1.Reset()

        ReportViewer1.ProcessingMode = ProcessingMode.Local
        ReportViewer1.LocalReport.DisplayName = cboReport.Text

        ' Only Usage and Response have definitions; CSV leaves the path unset because it returns
        ' before any render.
        Select Case cboReport.Text
            Case Resources.Strings.Report_Usage
                ReportViewer1.LocalReport.ReportPath = "Reports/Usage.rdlc"
                LocalizeReport(ReportViewer1.LocalReport)
            Case Resources.Strings.Report_Response
                ReportViewer1.LocalReport.ReportPath = "Reports/Responses.rdlc"
                LocalizeReport(ReportViewer1.LocalReport)
        End Select


        startDate = dteFrom.Value
        finishDate = dteTo.Value

        ' An empty or too-early From date queries from the start of 1900 and adds no start-date
        ' parameter, so the report shows none.
        If startDate < General.MinimumDate() Then
            startDate = DateTime.Parse("1900-1-1", CultureInfo.InvariantCulture)
        Else
            AddParameter("Parameters_StartDate", Resources.Strings.StartDate, startDate.ToShortDateString)
        End If


        ' An empty or too-early To date queries up to today and likewise adds no finish-date
        ' parameter.
        If (finishDate < General.MinimumDate()) Then
            finishDate = UserSettings.GetToday()
        Else
            AddParameter("Parameters_FinishDate", Resources.Strings.FinishDate, finishDate.ToShortDateString)
        End If

        Dim DS As ReportDataSource
        ' CSV returns before Refresh; no timeout is changed on this path.
        If (cboReport.Text = Resources.Strings.Report_ResultsCSV) Then
            GenerateCSV(startDate, finishDate)
            Return
        ElseIf (cboReport.Text = Resources.Strings.Report_Usage) Then
            ReportViewer1.ShowToolBar = False
            ReportViewer1.LocalReport.DisplayName = Resources.Strings.Report_Usage
            ' Both range ends are converted from the user's local time to UTC before querying;
            ' Usage takes three data sources, the last one added by the shared check below.
            DS = New ReportDataSource("rptdataUsage_MostRunTemplatesTable", ReportController.GetUsageDataMostRunTemplates(UserSettings.ToUniversalTime(startDate), UserSettings.ToUniversalTime(finishDate), UserSettings.BusinessUnit))
            ReportViewer1.LocalReport.DataSources.Add(DS)

            DS = New ReportDataSource("rptdataTimeTaken_TimeTakenTable", ReportController.GetUsageDataTimeTaken(UserSettings.ToUniversalTime(startDate), UserSettings.ToUniversalTime(finishDate), UserSettings.BusinessUnit))
            ReportViewer1.LocalReport.DataSources.Add(DS)

            DS = New ReportDataSource("rptdataTopUsers_TopUsersTable", ReportController.GetUsageDataTopUsers(UserSettings.ToUniversalTime(startDate), UserSettings.ToUniversalTime(finishDate), UserSettings.BusinessUnit))
        ElseIf (cboReport.Text = Resources.Strings.Report_Response) Then
            ' With no project selected, no data source is added and the report refreshes without
            ' data.
            If (cboProject.SelectedItem IsNot Nothing) Then
                'Make it so the report doesn't time-out but will update progress
                Server.ScriptTimeout = 3600
                ' Session.Timeout is in minutes and ScriptTimeout in seconds; both are restored by
                ' the Unload handler.
                Session.Timeout = 120

                ReportViewer1.ShowToolBar = True
                ReportViewer1.LocalReport.DisplayName = Resources.Strings.Report_Response
                AddParameter("Parameters_Project", Resources.Strings.Project, cboProject.SelectedItem.Text)

                ' CInt needs the selected value to be numeric text.
                DS = New ReportDataSource("rptdataResponses_ResponsesTable", ReportController.GetResponses(UserSettings.ToUniversalTime(startDate), UserSettings.ToUniversalTime(finishDate), CInt(cboProject.SelectedValue), chkIncludeText.Checked))
            Else
                DS = Nothing
            End If
        Else
            DS = Nothing
        End If

        If DS IsNot Nothing Then
            ReportViewer1.LocalReport.DataSources.Add(DS)
        End If

        ReportViewer1.LocalReport.Refresh()
    End Sub

    Protected Sub btnView_Click(sender As Object, e As EventArgs) Handles btnView.Click
        ' IsValid includes valCompareDates, so bad dates hide the viewer instead of rendering.
        If IsValid Then
            ReportViewer1.Visible = True
            GenerateReport()
        Else
            ReportViewer1.Visible = False
        End If

    End Sub

    Protected Sub cboReport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboReport.SelectedIndexChanged
        ' Both change events call ChangeReport, so one change can run it twice; that repeat is
        ' harmless because the project list is filled only once.
        ChangeReport()
    End Sub

    Protected Sub cboReport_TextChanged(sender As Object, e As EventArgs) Handles cboReport.TextChanged
        ChangeReport()
    End Sub

    ''' <summary>
    ''' Response shows the project and include-text controls, CSV only the project; any other choice
    ''' leaves them all hidden.
    ''' </summary>
    Private Sub ChangeReport()
        SetDefaultState()

        Select Case cboReport.Text
            Case Resources.Strings.Report_Response
                FillProjectDropdown()
                litProject.Visible = True
                cboProject.Visible = True
                litIncludeText.Visible = True
                chkIncludeText.Visible = True

            Case Resources.Strings.Report_ResultsCSV
                FillProjectDropdown()
                litProject.Visible = True
                cboProject.Visible = True

        End Select

    End Sub

    Private Sub SetDefaultState()
        litProject.Visible = False
        cboProject.Visible = False
        litIncludeText.Visible = False
        chkIncludeText.Visible = False
        ' Clears the last rendered report so it doesn't stay on screen under a different
        ' selection.
        ReportViewer1.Reset()
    End Sub

    Private Sub FillProjectDropdown()

        ' Filling only an empty list keeps the existing items and selection on repeat calls;
        ' layout projects are left out.
        If cboProject.Items.Count = 0 Then
            For Each Project As Model.Project In ProjectController.GetProjects(UserSettings.UserGuid)
                If Project.ProjectTypeId <> Model.ProjectType.Layout Then
                    cboProject.Items.Add(New ListItem(Project.Name, Project.ProjectId.ToString()))
                End If
            Next
        End If

    End Sub

    Private Sub GenerateCSV(ByVal startDate As DateTime, ByVal finishDate As DateTime)
        ' Dates use the invariant culture so ResultsCSV.aspx gets the same text whatever the
        ' user's culture; passing True keeps this request's form and query collections for the
        ' executed page.
        Server.Execute("ResultsCSV.aspx?StartDate=" & startDate.ToString(CultureInfo.InvariantCulture) & "&FinishDate=" & finishDate.ToString(CultureInfo.InvariantCulture) & "&project=" & cboProject.SelectedValue, True)

    End Sub

    ''' <summary>
    ''' Each parameter becomes its own data source named parameterDataSource, holding one Parameter
    ''' row; for example, StartDate gives one row with the caption and the short date text.
    ''' </summary>
    Private Sub AddParameter(ByVal parameterDataSource As String, ByVal parameterName As String, ByVal parameterValue As String)
        Dim parameterList As New List(Of Parameter)
        parameterList.Add(New Parameter(parameterName, parameterValue))

        Dim reportParameter As New ReportDataSource(parameterDataSource, parameterList)
        ReportViewer1.LocalReport.DataSources.Add(reportParameter)
    End Sub

    Private Sub LocalizeReport(ByVal report As LocalReport)
        Dim doc As New XmlDocument()

        Try
            ' Malformed XML leaves ReportPath as it was, so the viewer loads the file
            ' untranslated; errors other than XmlException propagate.
            doc.Load(Server.MapPath(ResolveUrl(report.ReportPath)))
        Catch xe As XmlException
            Return
        End Try

        Dim manager As New XmlNamespaceManager(doc.NameTable)
        ' The XPath below matches only elements in these namespaces, so a definition written to
        ' another schema has nothing translated.
        manager.AddNamespace("nm", "http://schemas.microsoft.com/sqlserver/reporting/2008/01/reportdefinition")
        manager.AddNamespace("rd", "http://schemas.microsoft.com/SQLServer/reporting/reportdesigner")

        For Each tag As String In New String() {"Value", "ToolTip", "Label"}
            ' Only elements carrying rd:LocID are touched; that attribute's value is the key
            ' looked up in the global "Strings" resources.
            For Each node As XmlNode In doc.DocumentElement.SelectNodes(String.Format("//nm:{0}[@rd:LocID]", tag), manager)
                Dim staticContent As String = node.InnerText
                ' Text starting with "=" is an expression and is kept so the report still
                ' evaluates it; for example, "=Fields!Name.Value" stays and "Total" is replaced.
                If String.IsNullOrEmpty(staticContent) OrElse Not staticContent.StartsWith("=") Then

                    Try
                        ' A non-string resource throws InvalidCastException and is skipped; an
                        ' empty or missing result keeps the original text.
                        Dim localized As String = DirectCast(HttpContext.GetGlobalResourceObject("Strings", node.Attributes("rd:LocID").Value), String)
                        If Not String.IsNullOrEmpty(localized) Then
                            node.InnerText = localized
                        End If

                    Catch e As InvalidCastException
                        ' Not a string resource
                    End Try
                End If
            Next
        Next

        ' Clearing the path makes the viewer use the translated definition loaded below rather
        ' than the file.
        report.ReportPath = String.Empty

        Using reportDefinition As New IO.StringReader(doc.DocumentElement.OuterXml)
            report.LoadReportDefinition(reportDefinition)
        End Using
    End Sub

    Protected Sub valCompareDates_ServerValidate(source As Object, args As ServerValidateEventArgs) Handles valCompareDates.ServerValidate
        ' Branch order matters: both dates filled and invalid gives the combined message, then
        ' each single invalid date gets its own message.
        If Not dteFrom.TextBoxValueIsEmpty AndAlso Not dteFrom.IsValidDate() AndAlso _
            Not dteTo.TextBoxValueIsEmpty AndAlso Not dteTo.IsValidDate Then

            args.IsValid = False
            valCompareDates.ErrorMessage = Resources.Strings.InvalidStartFinishDate
        ElseIf Not dteFrom.TextBoxValueIsEmpty AndAlso Not dteFrom.IsValidDate() Then
            'Start Date Invalid
            args.IsValid = False
            valCompareDates.ErrorMessage = Resources.Strings.InvalidStartDate
        ElseIf Not dteTo.TextBoxValueIsEmpty AndAlso Not dteTo.IsValidDate() Then
            'Finish Date Invalid
            args.IsValid = False
            valCompareDates.ErrorMessage = Resources.Strings.InvalidFinishDate
        ElseIf Not dteFrom.TextBoxValueIsEmpty And dteFrom.IsValidDate() And dteTo.TextBoxValueIsEmpty Then
            'Start date set but Finish Date not set
            'This is valid
            args.IsValid = True
        Else

            ' CompareTo returns -1 only when To is earlier, so equal dates pass; with an empty
            ' From, its value is still compared.
            args.IsValid = (dteTo.Value.CompareTo(dteFrom.Value) <> -1)

            If Not args.IsValid Then
                valCompareDates.ErrorMessage = Resources.Strings.StartDateMustBeBeforeOrEqualToEndDate
            End If
        End If
    End Sub
End Class
