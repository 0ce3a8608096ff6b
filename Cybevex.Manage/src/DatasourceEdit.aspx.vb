' Edits one data service record. On first load it lists the licensed connector types and, when an
' ID is given, fills the form from the stored service; every load then calls UpdateProperties to
' show only the sections the selected connector supports. Uploaded schema and default-data files
' are kept in session as SessionFile objects between postbacks, and removal requests are kept in
' hidden fields; SaveProperties reads both when Save or Test Connection runs. Save writes the form
' onto a new or loaded service and reloads the page with Saved=1. Test Connection stores a
' temporary copy, tests it through the connector and deletes it.
Imports Cybevex.Common
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Extension.Datasource
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.Manage.Resources
Imports Talrarix.MvcControllers

Public Class DatasourceEdit
    Inherits BasePage

    ''' <summary>
    ''' Placeholder put into the password box when the stored service has a password, so the real
    ''' value is not written into the page. SaveProperties keeps the stored password whenever the
    ''' box still holds exactly this text.
    ''' </summary>
    Const DUMMY_PASSWORD = "xxxxxxxxxx"
    ''' <summary>
    ''' Session keys for the schema and default-data files. A file input posts its file only in the
    ''' request that uploads it, so the file is held here until a save or test uses it. Both keys
    ''' are cleared on first load and whenever the page is left.
    ''' </summary>
    Private Const SESSIONFILSCHEMA = "FILSCHEMA"
    Private Const SESSIONFILDATA = "FILDATA"

    ''' <summary>
    ''' ConfirmAccess runs before anything reads the query string or binds data.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Datasources)

        ' An empty ID means a new record, which gets the NewDataSource title; any ID means
        ' editing.
        If Request.QueryString("ID") = "" Then
            DirectCast(Master, ManageMaster).SetPageContext(PageContexts.DataSourceEdit, Strings.NewDataSource)
        Else
            DirectCast(Master, ManageMaster).SetPageContext(PageContexts.DataSourceEdit, "")
        End If

        msg.Visible = False
        valName.ErrorMessage = String.Format(Strings.RequiredField, Strings.Name)

        Me.Page.SetFocus(txtName)

        ' Each credential option runs the client function checkFields when clicked.
        optConnectWithProvided.Attributes.Add("onclick", "checkFields()")
        optNoCredentials.Attributes.Add("onclick", "checkFields()")
        optWindowsAuthentication.Attributes.Add("onclick", "checkFields()")

        txtUserName.Attributes.Add("autocomplete", "off")
        txtPassword.Attributes.Add("autocomplete", "off")

        ' First load only: session files left over from an earlier visit are dropped, so a stale
        ' upload cannot be saved against this record.
        If Not Page.IsPostBack Then
            Session.Remove(SESSIONFILDATA)
            Session.Remove(SESSIONFILSCHEMA)

            lblExportConnectionAttributesHelp.Text = ViewModel.Core.Resources.Strings.ExportConnectionAttributesHelp
            lblExportDefaultDataHelp.Text = ViewModel.Core.Resources.Strings.ExportDefaultDataHelp

            ' Saved=1 comes from the redirect in btnSave_Click, so the confirmation shows on the
            ' page that reloads after a save.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Strings.MsgSaved, False)
            End If

            ' A new record has no objects, nothing to delete and no GUID to show, so these
            ' controls are hidden.
            If Request.QueryString("ID") = "" Then
                divObjects.Visible = False
                btnObjects.Visible = False
                btnDelete.Visible = False
                rowId.Visible = False
            Else
                ' The ID is HTML-encoded because it comes straight from the query string.
                lblDataServiceGuid.Text = Server.HtmlEncode(Request.QueryString("ID"))
            End If

            ' Must run before BindDataSource, which selects the stored provider only if the list
            ' contains it. IsTalrarixDatasource also reads that selection.
            BindConnectionType()

            If Request.QueryString("ID") <> "" Then
                'edit - populate fields
                BindDataSource()
            Else
                ' New records start with the no-credentials option selected.
                optNoCredentials.Checked = True
            End If
        End If

        ' Runs on every load, after binding, so section visibility matches the current selection
        ' and a file posted in this request is moved into session before any click handler reads
        ' it.
        UpdateProperties()
        ' A password box posts back empty, so each postback puts back what it held.
        If Page.IsPostBack Then SetPassword(txtPassword.Text)
    End Sub

    ''' <summary>
    ''' Shows or hides each section based on what the selected connector reports, and moves freshly
    ''' uploaded files into session. Page_Load calls it, and lstConnectionType_SelectedIndexChanged
    ''' calls it again.
    ''' </summary>
    Private Sub UpdateProperties()
        Dim dataSourceExtension As DatasourceConnector
        ' When GetDatasource returns Nothing for the selected key and business unit, the final
        ' Else branch runs.
        dataSourceExtension = ExtensionService.ExtensionService.GetDatasource(lstConnectionType.SelectedValue, UserSettings.BusinessUnit)

        If dataSourceExtension IsNot Nothing Then
            If dataSourceExtension.AllowConnectionAttributes = False Then
                dseConnectionAttributes.Visible = False
                dseExportConnectionAttributes.Visible = False
            Else
                dseConnectionAttributes.Visible = True
                dseExportConnectionAttributes.Visible = True
            End If

            ' The test button is hidden for the type that IsTalrarixDatasource matches;
            ' btnTestConnection_Click reports success for that type without testing anything.
            If IsTalrarixDatasource() Then
                btnTestConnection.Visible = False
            Else
                btnTestConnection.Visible = True
            End If

            Dim authModes As List(Of AuthenticationMode) = dataSourceExtension.SupportedAuthenticationModes()

            ' Credentials are hidden when the connector lists no modes or only None. For example,
            ' {None} hides both sections, while {None, Windows} shows both with only the
            ' no-credentials and Windows options.
            If authModes Is Nothing OrElse authModes.Count = 0 OrElse (authModes.Count = 1 AndAlso authModes(0) = AuthenticationMode.None) Then
                dseCredentials.Visible = False
                dseCredentialsOptions.Visible = False
            Else
                dseCredentials.Visible = True
                dseCredentialsOptions.Visible = True
                ' Each option is shown only when the connector lists its mode.
                optNoCredentials.Visible = authModes.Contains(AuthenticationMode.None)

                If authModes.Contains(AuthenticationMode.UsernameAndPassword) Then
                    optConnectWithProvided.Visible = True
                    tblUsernameAndPassword.Visible = True
                Else
                    optConnectWithProvided.Visible = False
                    tblUsernameAndPassword.Visible = False
                End If

                optWindowsAuthentication.Visible = authModes.Contains(AuthenticationMode.Windows)
                optAccessToken.Visible = authModes.Contains(AuthenticationMode.AccessToken)
            End If

            Dim dataService As DataService = Nothing
            ' The stored service is loaded only to decide whether download and remove links apply
            ' to a schema or default data that is already stored.
            If Request.QueryString("ID") IsNot Nothing Then
                dataService = DataServiceController.GetDataService(New Guid(Request.QueryString("ID")), UserSettings.TenantKey)
            End If

            If dataSourceExtension.AllowSchema() Then
                dseSchema.Visible = True

                ' Priority is a file posted in this request, then a file kept in session from an
                ' earlier postback, then the stored schema unless hdnRemoveSchema marks it for
                ' removal. For example, if a user uploads a schema and then changes the connection
                ' type, the uploaded name still shows, because the second postback finds the file
                ' in session.
                If filSchema.HasFile Then
                    Dim sessionFile As New SessionFile
                    sessionFile.Bytes = filSchema.FileBytes
                    sessionFile.Name = filSchema.FileName
                    Session(SESSIONFILSCHEMA) = sessionFile

                    ' File names come from the client, so they are HTML-encoded before display.
                    lblSchemaFileName.Text = Server.HtmlEncode(filSchema.FileName)
                ElseIf Session(SESSIONFILSCHEMA) IsNot Nothing Then
                    lblSchemaFileName.Text = Server.HtmlEncode(DirectCast(Session(SESSIONFILSCHEMA), SessionFile).Name)
                ElseIf dataService IsNot Nothing _
                        AndAlso dataService.HasSchema _
                        AndAlso Not Boolean.Parse(hdnRemoveSchema.Value) Then
                    hypSchemaDownload.Visible = True
                    ' Both download links use GetSchema.ashx with the service GUID; the
                    ' default-data link adds isDataRequest=true.
                    hypSchemaDownload.NavigateUrl = "GetSchema.ashx?Guid=" & dataService.DataServiceGuid.ToString()
                    lnkSchemaRemove.Visible = True
                Else
                    hypSchemaDownload.Visible = False
                    lnkSchemaRemove.Visible = False
                End If
            Else
                dseSchema.Visible = False
            End If

            ' Same three-way priority as the schema block, using filDefaultData, SESSIONFILDATA
            ' and hdnRemoveDefaultData.
            If dataSourceExtension.AllowDefaultData() Then
                dseDefaultData.Visible = True
                dseExportDefaultData.Visible = True
                If filDefaultData.HasFile Then
                    Dim sessionFile As New SessionFile
                    sessionFile.Bytes = filDefaultData.FileBytes
                    sessionFile.Name = filDefaultData.FileName
                    Session(SESSIONFILDATA) = sessionFile

                    lblDefaultDataFileName.Text = Server.HtmlEncode(filDefaultData.FileName)
                Else
                    If Session(SESSIONFILDATA) IsNot Nothing Then
                        lblDefaultDataFileName.Text = Server.HtmlEncode(DirectCast(Session(SESSIONFILDATA), SessionFile).Name)
                    Else
                        If dataService IsNot Nothing _
                           AndAlso dataService.HasDefaultData _
                           AndAlso Not Boolean.Parse(hdnRemoveDefaultData.Value) Then
                            hypDefaultDataDownload.NavigateUrl = "GetSchema.ashx?Guid=" & dataService.DataServiceGuid.ToString() & "&isDataRequest=true"
                            hypDefaultDataDownload.Visible = True
                            lnkDefaultDataRemove.Visible = True
                        Else
                            hypDefaultDataDownload.Visible = False
                            lnkDefaultDataRemove.Visible = False
                        End If
                    End If
                End If
            Else
                dseDefaultData.Visible = False
                dseExportDefaultData.Visible = False
            End If
        Else
            'Can't find the connector - show everything in case they want to select another connection
            dseConnectionAttributes.Visible = True
            dseExportConnectionAttributes.Visible = True
            dseSchema.Visible = False
            dseDefaultData.Visible = False
            dseExportDefaultData.Visible = False
            dseCredentials.Visible = False
            dseCredentialsOptions.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Lists only connectors licensed for the current business unit, with the connector key as the
    ''' value and its translated resource as the text. A stored provider that is not licensed is
    ''' missing from the list, so BindDataSource leaves the list's default selection in place.
    ''' </summary>
    Private Sub BindConnectionType()
        Dim connectionTitles As New Dictionary(Of String, String)()
        Dim connectors As Dictionary(Of String, DatasourceConnector) = ExtensionService.ExtensionService.GetDatasources()
        For Each connector As KeyValuePair(Of String, DatasourceConnector) In connectors
            If connector.Value.IsLicensed(UserSettings.BusinessUnit) Then
                ' The keys come from a dictionary, so Add never meets a duplicate key here.
                connectionTitles.Add(connector.Key, ApplicationSettings.TranslateResource(connector.Key))
            End If
        Next

        lstConnectionType.DataSource = connectionTitles
        lstConnectionType.DataValueField = "Key"
        lstConnectionType.DataTextField = "Value"
        lstConnectionType.DataBind()
    End Sub

    ''' <summary>
    ''' Fills the form from the stored service named by the query-string ID.
    ''' </summary>
    Private Sub BindDataSource()
        Dim dataService As DataService = DataServiceController.GetDataService(New Guid(Request.QueryString("ID")), UserSettings.TenantKey)

        ' A service that belongs to another business unit is refused through AccessDenied.
        If dataService.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            DirectCast(Master, ManageMaster).AccessDenied()
        End If

        txtName.Text = dataService.Name

        If lstConnectionType.Items.FindByValue(dataService.ProviderName) IsNot Nothing Then
            lstConnectionType.SelectedValue = dataService.ProviderName
        End If

        ' IsTalrarixDatasource reads the selection set just above, so these two steps must stay in
        ' this order.
        If IsTalrarixDatasource() = False Then
            'Talrarix datasource name is the same for all - so no need to populate the box
            txtConnectionAttributes.Text = dataService.ConnectionString
        End If

        chkExportConnectionAttributes.Checked = dataService.AllowConnectionExport
        chkExportDefaultData.Checked = dataService.ExportDefaultData
        txtUserName.Text = dataService.Username
        ' Only the placeholder reaches the browser; SetPassword registers a script that writes it
        ' into the box on the client.
        If Not String.IsNullOrEmpty(dataService.Password) Then
            SetPassword(DUMMY_PASSWORD)
        End If

        'Need to re-enable this as it is bound when a button is clicked
        txtUserName.Enabled = False
        txtPassword.Enabled = False

        ' Only the Provided method enables the username and password boxes. A value outside these
        ' four cases leaves every option unchecked and both boxes disabled.
        Select Case dataService.CredentialMethod
            Case CredentialMethodType.None
                optNoCredentials.Checked = True
            Case CredentialMethodType.Provided
                optConnectWithProvided.Checked = True

                txtUserName.Enabled = True
                txtPassword.Enabled = True
            Case CredentialMethodType.Windows
                optWindowsAuthentication.Checked = True
            Case CredentialMethodType.AccessToken
                optAccessToken.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' A new record gets a fresh GUID and the current business unit. An existing record is reloaded
    ''' and refused if it belongs to another business unit. When SaveDataSource returns False, the
    ''' name is already taken and the duplicate message is shown instead.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim dataSource As New Model.DataService

        ' IsValid includes the required-name validator set up in Page_Load.
        If Page.IsValid Then
            If Request.QueryString("ID") = "" Then
                dataSource.DataServiceGuid = Guid.NewGuid()
                dataSource.BusinessUnitGuid = UserSettings.BusinessUnit
            Else
                dataSource = DataServiceController.GetDataService(New Guid(Request.QueryString("ID")), UserSettings.TenantKey)

                If Not IsInBusinessUnit(dataSource) Then
                    DirectCast(Master, ManageMaster).AccessDenied()
                    Return
                End If
            End If

            If SaveDataSource(dataSource) Then
                Session.Remove(SESSIONFILDATA)
                Session.Remove(SESSIONFILSCHEMA)
                ' The page reloads by GET with the saved GUID URL-encoded as ID, so a new record
                ' reopens in edit mode and a browser refresh does not post the form again.
                Response.Redirect("DatasourceEdit.aspx?Saved=1&ID=" & System.Web.HttpUtility.UrlEncode(dataSource.DataServiceGuid.ToString()))
            Else
                DisplayMessage(String.Format(Strings.MsgDuplicate, Strings.DataSource, txtName.Text), True)
            End If
        End If
    End Sub

    Private Function IsInBusinessUnit(dataService As DataService) As Boolean
        Return dataService.BusinessUnitGuid = UserSettings.BusinessUnit
    End Function

    ''' <summary>
    ''' Stores a new service with a fresh GUID built from the current form. It then copies from the
    ''' source what the form does not carry: the stored password when the form left it empty, and
    ''' the stored schema and default data when no upload is pending and no removal was asked for.
    ''' Returns the copy as read back from storage; btnTestConnection_Click deletes it afterwards.
    ''' </summary>
    Private Function SaveTemporaryDataSource(sourceService As DataService) As DataService
        Dim result As New DataService

        result.DataServiceGuid = Guid.NewGuid()
        result.BusinessUnitGuid = UserSettings.BusinessUnit

        ' SaveProperties stores the record, so the updates below change a record that already
        ' exists.
        SaveProperties(result)
        If sourceService IsNot Nothing Then
            ' When the box still holds DUMMY_PASSWORD, SaveProperties assigns no password, so it
            ' is empty here and the stored one is copied. A box the user cleared also leads here.
            If String.IsNullOrEmpty(result.Password) AndAlso Not String.IsNullOrEmpty(sourceService.Password) Then
                result.Password = sourceService.Password
                ' Stored again because SaveProperties already wrote the record without this
                ' password.
                DataServiceController.Update(result, UserSettings.TenantKey)
            End If

            ' A pending upload was already written by SaveProperties, so the stored schema is
            ' copied only when there is no upload and no removal.
            If sourceService.HasSchema AndAlso GetSchemaUpload() Is Nothing AndAlso Not Boolean.Parse(hdnRemoveSchema.Value) Then
                DataServiceController.UpdateDataServiceSchema(result.DataServiceGuid, DataServiceController.GetDataServiceSchema(sourceService, True))
            End If

            If sourceService.HasDefaultData AndAlso GetDefaultDataUpload() Is Nothing AndAlso Not Boolean.Parse(hdnRemoveDefaultData.Value) Then
                DataServiceController.UpdateDataServiceDefaultData(result.DataServiceGuid, UserSettings.TenantKey, DataServiceController.GetDataServiceDefaultData(sourceService, UserSettings.TenantKey, True))
            End If
        End If

        ' Read back so the caller gets the stored state, including any connection string that
        ' CsvDefaultDataFieldsExtract rewrote.
        Return DataServiceController.GetDataService(result.DataServiceGuid, UserSettings.TenantKey)
    End Function

    ''' <summary>
    ''' Returns False without writing anything when ConfirmUniqueName rejects the trimmed name for
    ''' this GUID and business unit. Otherwise it saves the service and writes an audit event.
    ''' </summary>
    Private Function SaveDataSource(dataSource As DataService) As Boolean
        If DataServiceController.ConfirmUniqueName(txtName.Text.Trim(), dataSource.DataServiceGuid, UserSettings.BusinessUnit) Then
            Dim oldDataSourceName = dataSource.Name

            SaveProperties(dataSource)

            ' The suffix is added only when an existing name changed. For example, renaming
            ' "Sales" to "Orders" adds " | Old Data Source Name: Sales"; a new record (empty old
            ' name) or an unchanged name adds nothing.
            oldDataSourceName = If(String.IsNullOrEmpty(oldDataSourceName) OrElse String.Equals(oldDataSourceName, dataSource.Name), "", " | Old Data Source Name: " & oldDataSourceName)

            ' The event is "Create Data Source" when there is no ID in the query string, and "Edit
            ' Data Source" otherwise.
            AuditLogger.LogEvent(If(Request.QueryString("ID") = "", "Create Data Source", "Edit Data Source"), "Data Source Guid: " & dataSource.DataServiceGuid.ToString() & " | Data Source Name: " & dataSource.Name & oldDataSourceName)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies the form onto dataSource and stores it, then applies schema and default-data changes
    ''' and, for CSV, field extraction. The save path and the temporary-copy path both use it.
    ''' </summary>
    Private Sub SaveProperties(dataSource As DataService)
        Dim dataSourceExtension As DatasourceConnector = ExtensionService.ExtensionService.GetDatasource(lstConnectionType.SelectedValue, UserSettings.BusinessUnit)

        dataSource.Name = txtName.Text.Trim()
        If IsTalrarixDatasource() Then
            'Don't save Talrarix's connection string
            dataSource.ConnectionString = ""
        Else
            dataSource.ConnectionString = txtConnectionAttributes.Text.Trim()
        End If
        dataSource.ProviderName = lstConnectionType.SelectedValue
        dataSource.AllowConnectionExport = chkExportConnectionAttributes.Checked
        ' Default-data export is forced off when the connector does not allow default data,
        ' whatever the checkbox says.
        dataSource.ExportDefaultData = If(dataSourceExtension.AllowDefaultData(), chkExportDefaultData.Checked, False)
        dataSource.CredentialMethod = GetCredentialMethodType()

        ' Username and password are kept only for the Provided method; any other method clears
        ' both.
        If dataSource.CredentialMethod = CredentialMethodType.Provided Then
            dataSource.Username = txtUserName.Text

            ' The placeholder means the password was not changed, so the stored value stays on the
            ' object.
            If txtPassword.Text <> DUMMY_PASSWORD Then
                dataSource.Password = txtPassword.Text
            End If
        Else
            dataSource.Username = String.Empty
            dataSource.Password = String.Empty
        End If
        dataSource.UpdatedUTC = DateTime.UtcNow

        ' Stored before the schema and default-data calls below, which address the record by GUID.
        DataServiceController.Update(dataSource, UserSettings.TenantKey)

        'Handle updating Schema and Default Data
        If dataSourceExtension.AllowSchema Then
            If Boolean.Parse(hdnRemoveSchema.Value) Then
                DataServiceController.DeleteDataServiceSchema(dataSource.DataServiceGuid)
                dataSource.HasSchema = False

            Else
                Dim schema As String = GetSchemaUpload()

                If schema IsNot Nothing Then
                    DataServiceController.UpdateDataServiceSchema(dataSource.DataServiceGuid, schema)
                    dataSource.HasSchema = True
                End If
            End If
        Else
            DataServiceController.DeleteDataServiceSchema(dataSource.DataServiceGuid)
            dataSource.HasSchema = False
        End If
        If dataSourceExtension.AllowDefaultData Then
            If Boolean.Parse(hdnRemoveDefaultData.Value) Then
                DataServiceController.DeleteDataServiceDefaultData(dataSource.DataServiceGuid)
                dataSource.HasDefaultData = False
            Else
                Dim defaultData As String = GetDefaultDataUpload()

                If defaultData IsNot Nothing Then
                    DataServiceController.UpdateDataServiceDefaultData(dataSource.DataServiceGuid, UserSettings.TenantKey, defaultData)
                    dataSource.HasDefaultData = True
                End If
            End If
        Else
            DataServiceController.DeleteDataServiceDefaultData(dataSource.DataServiceGuid)
            dataSource.HasDefaultData = False
        End If

        'find the field names, if the connection string is not populated (like in migrated datasources that are based on csv)
        'or if there is no header flag specified and csv
        If IsCsvDatasource() Then
            CsvDefaultDataFieldsExtract(dataSource, dataSourceExtension)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the connection string is empty, or when it has no "fields" key and its hdr is
    ''' "1" or "yes" in any case. For example, "hdr=Yes" qualifies, while "hdr=0" and
    ''' "fields=a;hdr=1" do not. The field list comes from GetFieldsCsv and is written back with the
    ''' record.
    ''' </summary>
    Private Sub CsvDefaultDataFieldsExtract(dataSource As DataService, dataSourceExtension As DatasourceConnector)
        Dim connBuilder As New System.Data.Common.DbConnectionStringBuilder

        Try

            If Not String.IsNullOrEmpty(dataSource.ConnectionString) Then
                ' An empty string is not assigned, so the builder stays empty and the first test
                ' below passes.
                connBuilder.ConnectionString = dataSource.ConnectionString
            End If

            If String.IsNullOrEmpty(connBuilder.ConnectionString) _
                            OrElse (Not connBuilder.ContainsKey("fields") AndAlso connBuilder.ContainsKey("hdr") _
                            AndAlso (connBuilder("hdr").ToString() = "1" OrElse connBuilder("hdr").ToString().Equals("yes", StringComparison.OrdinalIgnoreCase))) Then

                'either there is no connection string or there is one with a hdr
                'the fields will get extracted based on the file that is uploaded 
                'or on the schema previously saved
                Dim defaultData As String = GetDefaultDataUpload()
                ' Falls back to the stored default data. SaveProperties updated HasDefaultData
                ' just before, so removing the data in this same save means there is no fallback.
                If defaultData Is Nothing AndAlso dataSource.HasDefaultData Then
                    defaultData = DataServiceController.GetDataServiceDefaultData(dataSource, UserSettings.TenantKey, True)
                End If

                If defaultData IsNot Nothing Then
                    Dim csvDatasource As Cybevex.Extension.DatasourceBuiltin.CsvDatasource = DirectCast(dataSourceExtension, Cybevex.Extension.DatasourceBuiltin.CsvDatasource)
                    ' hdr is forced to 1 alongside the extracted fields, and the rebuilt string
                    ' replaces the stored one.
                    connBuilder("hdr") = 1
                    connBuilder("fields") = csvDatasource.GetFieldsCsv(dataSource.ConnectionString, defaultData)
                    dataSource.ConnectionString = connBuilder.ToString
                    DataServiceController.Update(dataSource, UserSettings.TenantKey)
                End If
            End If

        Catch ex As Exception
            'nvm - the default file should have a header and it should be a vailid csv
        End Try

    End Sub

    ''' <summary>
    ''' Checks the current request's file first, then the session copy. Nothing means no upload is
    ''' pending, which callers treat as keeping what is stored.
    ''' </summary>
    Private Function GetSchemaUpload() As String
        If filSchema.HasFile Then
            Return GetString(filSchema.FileBytes)
        ElseIf Session(SESSIONFILSCHEMA) IsNot Nothing Then
            Return GetString(DirectCast(Session(SESSIONFILSCHEMA), SessionFile).Bytes)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetDefaultDataUpload() As String
        If filDefaultData.HasFile Then
            Return GetString(filDefaultData.FileBytes)
        ElseIf Session(SESSIONFILDATA) IsNot Nothing Then
            Return GetString(DirectCast(Session(SESSIONFILDATA), SessionFile).Bytes)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' StreamReader reads the bytes as UTF-8 unless a byte-order mark names another encoding.
    ''' </summary>
    Private Function GetString(fileBytes As Byte()) As String
        Using stream As New IO.MemoryStream(fileBytes)
            Using reader As New IO.StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Session files are dropped before leaving, so they cannot attach to a later visit.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Session.Remove(SESSIONFILDATA)
        Session.Remove(SESSIONFILSCHEMA)
        Response.Redirect("Datasources.aspx")
    End Sub

    ''' <summary>
    ''' Display a message to the user
    ''' </summary>
    ''' <param name="message">Message to be displayed</param>
    ''' <param name="warning">True indicates that the message should be displayed as a warning</param>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True

        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If

        ' InnerText HTML-encodes the message, which can contain the name the user typed.
        msg.InnerText = message
    End Sub

    ''' <summary>
    ''' Checks the business unit before deleting. The audit entry uses the name in the text box
    ''' rather than the stored name.
    ''' </summary>
    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Session.Remove(SESSIONFILDATA)
        Session.Remove(SESSIONFILSCHEMA)

        Dim dataService As DataService = DataServiceController.GetDataService(New Guid(Request.QueryString("ID")), UserSettings.TenantKey)
        If Not IsInBusinessUnit(dataService) Then
            DirectCast(Master, ManageMaster).AccessDenied()
            Return
        End If

        DataServiceController.Delete(New Guid(Request.QueryString("ID")))

        AuditLogger.LogEvent("Delete Data Source", "Data Source Guid: " & Request.QueryString("ID") & " | Data Source Name: " & txtName.Text.Trim())

        Response.Redirect("Datasources.aspx")
    End Sub

    Protected Sub btnObjects_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnObjects.Click
        Session.Remove(SESSIONFILDATA)
        Session.Remove(SESSIONFILSCHEMA)

        ' QueryString lookups ignore case, so "id" reads the same value as "ID".
        Response.Redirect("DataObjects.aspx?DatasourceID=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("id")))
    End Sub

    ''' <summary>
    ''' Compares the selected key with the fixed type name, ignoring case; IsCsvDatasource works the
    ''' same way.
    ''' </summary>
    Protected Function IsTalrarixDatasource() As Boolean
        Return String.Equals(lstConnectionType.SelectedValue, "Talrarix", StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Function IsCsvDatasource() As Boolean
        Return String.Equals(lstConnectionType.SelectedValue, "CSV", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The Talrarix type counts as successful without a call. Any other type is tested through a
    ''' temporary copy, which the Finally block deletes even when the test throws. The exception
    ''' text is appended to the error message.
    ''' </summary>
    Protected Sub btnTestConnection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTestConnection.Click
        Dim tempDataService As DataService = Nothing

        Try
            Dim connectionSuccessful As Boolean

            If IsTalrarixDatasource Then
                connectionSuccessful = True
            Else
                ' For an existing record, the business unit is checked first, so another unit's
                ' stored password, schema and default data never reach the temporary copy.
                If Request.QueryString("ID") <> "" Then
                    Dim sourceService As DataService = DataServiceController.GetDataService(New Guid(Request.QueryString("ID")), UserSettings.TenantKey)
                    If Not IsInBusinessUnit(sourceService) Then
                        DirectCast(Master, ManageMaster).AccessDenied()
                        Return
                    End If
                    tempDataService = SaveTemporaryDataSource(sourceService)
                Else
                    tempDataService = SaveTemporaryDataSource(Nothing)
                End If

                ' RunSync blocks until the asynchronous test finishes. The schema is read from the
                ' temporary copy, so it reflects any pending upload or removal.
                connectionSuccessful = AsyncHelper.RunSync(
                          Function()
                              Return ExtensionService.ExtensionService.GetDatasource(lstConnectionType.SelectedValue, UserSettings.BusinessUnit).TestConnectionAsync(tempDataService.ConnectionString, DataHelper.CreateAuthObject(tempDataService), New DatasourceProperties(UserSettings.BusinessUnit, UserSettings.UserGuid, Guid.Empty, DataServiceController.GetDataServiceSchema(tempDataService, True)))
                          End Function)
            End If

            If connectionSuccessful Then
                DisplayMessage(Strings.ConnectionSuccessful, False)
            Else
                DisplayMessage(Strings.ConnectionErrMessage, True)
            End If
        Catch ex As Exception
            DisplayMessage(Strings.ConnectionErrMessage & ": " & ex.Message, True)
        Finally
            'Remove any temporary datasource files
            If tempDataService IsNot Nothing Then
                DataServiceController.Delete(tempDataService.DataServiceGuid)
            End If
        End Try

        'reset the state of of the password
        txtUserName.Enabled = optConnectWithProvided.Checked
        txtPassword.Enabled = optConnectWithProvided.Checked
        SetPassword(txtPassword.Text)
    End Sub

    ''' <summary>
    ''' The first checked option wins, in the order listed here; with none checked, the method is
    ''' None.
    ''' </summary>
    Private Function GetCredentialMethodType() As CredentialMethodType
        Select Case True
            Case optConnectWithProvided.Checked
                Return CredentialMethodType.Provided
            Case optWindowsAuthentication.Checked
                Return CredentialMethodType.Windows
            Case optAccessToken.Checked
                Return CredentialMethodType.AccessToken
            Case Else
                Return CredentialMethodType.None
        End Select
    End Function

    ''' <summary>
    ''' A password box does not render its value, so a startup script sets it on the client.
    ''' JavaScriptEncode returns a quoted, escaped literal, so the format string adds no quotes.
    ''' Nothing is registered while the box is hidden.
    ''' </summary>
    Private Sub SetPassword(pwd As String)
        'Ensure that this is not being called for the password of the talrarix databse
        If txtPassword.Visible Then
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "PWD", String.Format("document.getElementById('{0}').value={1};", txtPassword.ClientID, Microsoft.Security.Application.Encoder.JavaScriptEncode(pwd)), True)
        End If
    End Sub

    ''' <summary>
    ''' Re-evaluates which sections show for the newly chosen connector.
    ''' </summary>
    Protected Sub lstConnectionType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstConnectionType.SelectedIndexChanged
        UpdateProperties()
    End Sub

    ''' <summary>
    ''' Drops any pending upload and marks removal in hdnRemoveSchema, which later postbacks and
    ''' SaveProperties read; nothing stored changes until Save. Test Connection also honors the mark
    ''' when it builds its copy.
    ''' </summary>
    Protected Sub lnkSchemaRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSchemaRemove.Click
        Session.Remove(SESSIONFILSCHEMA)
        hdnRemoveSchema.Value = "true"
        lblSchemaFileName.Text = String.Empty
        hypSchemaDownload.Visible = False
        lnkSchemaRemove.Visible = False
    End Sub

    ''' <summary>
    ''' Same as lnkSchemaRemove_Click, for default data and hdnRemoveDefaultData.
    ''' </summary>
    Protected Sub lnkDefaultDataRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkDefaultDataRemove.Click
        Session.Remove(SESSIONFILDATA)
        hdnRemoveDefaultData.Value = "true"
        lblDefaultDataFileName.Text = String.Empty
        hypDefaultDataDownload.Visible = False
        lnkDefaultDataRemove.Visible = False
    End Sub

    ''' <summary>
    ''' Serializable so it can be held in session modes that serialize their contents.
    ''' </summary>
    <Serializable()>
    Private Class SessionFile
        Public Bytes As Byte()
        Public Name As String
    End Class
End Class
