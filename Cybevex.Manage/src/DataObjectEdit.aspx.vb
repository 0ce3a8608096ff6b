' Edits one data object of a data service: its name, object type, merge and cache settings, and
' three field lists (filter fields, schema fields and display fields). Page_Init loads the data
' service named by DatasourceID on every request and, for an existing object, rebuilds the field
' list boxes from stored records. Page_Load checks access, sets up the validators and, on first
' load only, binds the object types and then the stored values. On submit the field selections
' arrive as JSON in the hidFilterFields, hidSchemaFields and hidDisplayFields form values.
' btnSave_Click writes the object first, then brings each stored field set in line with what was
' posted. List items carry localized labels, so FieldToTranslation and TranslationToField convert
' between those labels and the raw column names that are stored.
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Common.Extensions
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Extension
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports Newtonsoft.Json

Public Class DataObjectEdit
  Inherits BasePage

  ''' <summary>
  ''' Set at the start of every request, postbacks included, and every provider lookup below reads
  ''' its ProviderName, so it must be loaded before any other member of this class runs.
  ''' </summary>
  Private m_Datasource As Model.DataService
  ''' <summary>
  ''' Set only when the query string has an ID and stays Nothing for a new object; the methods that
  ''' read its Name and ObjectType are only called in that case.
  ''' </summary>
  Private m_DataObject As Model.DataObject

  Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
    ' A missing or malformed DatasourceID makes the Guid constructor throw, so the page cannot
    ' load without one.
    m_Datasource = DataServiceController.GetDataService(New Guid(Request.QueryString("DatasourceID")), UserSettings.TenantKey)
    If Request.QueryString("ID") <> "" Then
      m_DataObject = DataObjectController.GetDataObject(New Guid(Request.QueryString("ID")))
      ' Order matters: BindAvailableFilterFields removes labels already in lstFilterFields, and
      ' BindDisplayFields copies from lstSchemaFields, so both of those lists must be filled
      ' first.
      BindFilterFields()
      BindAvailableFilterFields()
      BindSchemaFields()
      BindDisplayFields()
    End If
  End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    ' The Datasources permission is checked before any other work on the page.
    DirectCast(Me.Master, ManageMaster).ConfirmAccess(Permissions.Datasources)
    DirectCast(Me.Master, ManageMaster).SetPageContext(PageContexts.DataObjectEdit, "")
    ' Hidden again on each request; DisplayMessage shows it when it is called later in the same
    ' request.
    msg.Visible = False

    valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)
    valDisplay.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.DisplayName)
    valDisplayFields.ErrorMessage = Resources.Strings.NoDisplayFields
    txtName.Attributes.Add("autocomplete", "off")

    ' The name is not required for Talrarix datasources or for new objects.
    valName.Enabled = Not IsTalrarixDatasource()
    If String.IsNullOrEmpty(Request.QueryString("ID")) Then
      valName.Enabled = False
    End If

    ' saveState() runs in the browser before each submit; btnSave_Click then reads the selections
    ' from the hidden form values listed above.
    ClientScript.RegisterOnSubmitStatement(Me.GetType(), "OnSubmitScript", "saveState();")
    If Not Page.IsPostBack Then
      ' Saved=1 is added by the redirect at the end of btnSave_Click, so the confirmation appears
      ' on the fresh page after a save.
      If Request.QueryString("Saved") = "1" Then
        DisplayMessage(Resources.Strings.MsgSaved, False)
      End If

      If Request.QueryString("ID") = "" Then
        btnDelete.Visible = False
        tblFilterFields.Visible = False
        tblSchemaFields.Visible = False
        tblDisplayFields.Visible = False
        trCache.Visible = False
        trRefreshRate.Visible = False
        trCacheWarning.Visible = False
        trCacheExpiry.Visible = False
        trCacheUseAnswerFile.Visible = False
      End If

      ' Must run before BindDataObject so that the stored type can be looked up in a filled list.
      ' Selecting the first type also applies that type's text mode, cache row and schema table
      ' visibility.
      BindObjectType()

      If Request.QueryString("ID") <> "" Then
        BindDataObject()
      End If
    End If
  End Sub

  Private Function IsTalrarixDatasource() As Boolean
    Return m_Datasource.ProviderName.EqualsIgnoreCase("Talrarix")
  End Function

  ''' <summary>
  ''' Fills the type list from the provider's ObjectTypes, showing translated names while keeping
  ''' each Id as the value.
  ''' </summary>
  Private Sub BindObjectType()
    lstObjectType.DataValueField = "Id"
    lstObjectType.DataTextField = "Name"
    Dim objectTypes = ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).ObjectTypes
    For iLoop As Integer = 0 To objectTypes.Length - 1
      ' The names are replaced in place on the returned array before binding.
      objectTypes(iLoop).Name = ApplicationSettings.TranslateResource(objectTypes(iLoop).Name)
    Next
    lstObjectType.DataSource = objectTypes
    lstObjectType.DataBind()

    ' With no types, nothing is selected and the handler is not called, so the cache and schema
    ' visibility keep whatever Page_Load set.
    If objectTypes.Count > 0 Then
      lstObjectType.SelectedIndex = 0
      lstObjectType_SelectedIndexChanged(Nothing, Nothing)
    End If
  End Sub

  Private Sub BindDataObject()
    ' Reads the object again from the controller rather than using m_DataObject.
    Dim objUpdate = DataObjectController.GetDataObject(New Guid(Request.QueryString("ID")))

    txtName.Text = objUpdate.Name

    ' For analytics result objects, btnSave_Click stores the project Guid as the Name, so the
    ' project's name is shown instead. If the project is not found, the raw Guid text stays in the
    ' box, and a Name that is not a Guid makes the constructor throw.
    If objUpdate.ObjectType = ConstantValues.TALRARIX_ANALYTICS_RESULTSGUID Then
      Dim project = ProjectController.GetProject(New Guid(objUpdate.Name))
      If Not project Is Nothing Then
        txtName.Text = project.Name
      End If
    End If

    txtDisplayObjectName.Text = objUpdate.DisplayName
    chkMergeSource.Checked = objUpdate.MergeSource

    ' The row is only made visible here, never hidden.
    If objUpdate.MergeSource Then
      trMergeSource.Visible = True
    End If

    ' If the provider no longer offers the stored type, the first type selected in BindObjectType
    ' stays selected.
    If Not lstObjectType.Items.FindByValue(objUpdate.ObjectType.ToString()) Is Nothing Then
      lstObjectType.SelectedValue = objUpdate.ObjectType.ToString()
      lstObjectType_SelectedIndexChanged(Nothing, Nothing)
    End If

    Dim groups = GroupController.GetGroups(UserSettings.BusinessUnit)
    ' The cache options depend on a system group whose name matches "Mobile App Users" exactly
    ' (ordinal, case-sensitive) and whose user count is above zero; otherwise this block leaves
    ' the cache rows as they are.
    Dim mobileAppUserGroup = groups.FirstOrDefault(Function(g) g.IsSystemGroup AndAlso g.Name.Equals("Mobile App Users", StringComparison.Ordinal))

    If Not mobileAppUserGroup Is Nothing AndAlso UserController.GetUsersCount(UserSettings.BusinessUnit, mobileAppUserGroup.GroupId, "", "", "", 1) > 0 Then
      ' trCache was shown or hidden by the selected type's CanCache in
      ' lstObjectType_SelectedIndexChanged.
      If trCache.Visible Then
        trCacheUseAnswerFile.Visible = True
        chkUseAnswerFileData.Checked = objUpdate.UseAnswerFileData

        chkAllowCache.Checked = objUpdate.AllowCache

        If objUpdate.AllowCache Then
          trRefreshRate.Visible = True
          trCacheWarning.Visible = True
          trCacheExpiry.Visible = True
          ' "dd\:hh\:mm" gives days:hours:minutes, so 1 day 2 hours 30 minutes shows as
          ' "01:02:30". On save, ":00" is appended and "01:02:30:00" parses back to the same span.
          txtRefreshRate.Text = objUpdate.RefreshRate.ToString("dd\:hh\:mm")
          txtCacheWarning.Text = objUpdate.CacheWarning.ToString("dd\:hh\:mm")

          ' An empty stored message shows the default text. btnSave_Click does not store that
          ' default text, so the stored value stays empty.
          If String.IsNullOrEmpty(objUpdate.CacheWarningMessage) Then
            txtCacheWarningMessage.Text = Resources.Strings.UsingExpiredData
          Else
            txtCacheWarningMessage.Text = objUpdate.CacheWarningMessage
          End If

          txtCacheExpiry.Text = objUpdate.CacheExpiry.ToString("dd\:hh\:mm")

        Else
          trRefreshRate.Visible = False
          trCacheWarning.Visible = False
          trCacheExpiry.Visible = False
        End If
      Else
        trRefreshRate.Visible = False
        trCacheWarning.Visible = False
        trCacheExpiry.Visible = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Lists the fields the provider reports as filterable, which come back as the columns of a
  ''' DataTable, and drops those already chosen as filter fields.
  ''' </summary>
  Private Sub BindAvailableFilterFields()
    Try
      Dim businessService = DataHelper.CreateAuthObject(m_Datasource)
      Dim dataObjects = AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).GetAvailableFilterFieldsAsync(m_Datasource.ConnectionString, New Extension.Datasource.Query() With {.DataObjectQuery = m_DataObject.Name, .ObjectType = m_DataObject.ObjectType}, businessService, New QAWizard.DatasourceProperties(UserSettings.BusinessUnit, UserSettings.UserGuid, Guid.Empty, DataServiceController.GetDataServiceSchema(m_Datasource, True))))

      Dim schema = ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).HasChildTableFields

      ' Sorted by the raw column name, not by the translated label.
      For Each column In dataObjects.Columns.OfType(Of DataColumn).OrderBy(Function(c) c.ColumnName)
        Dim fieldName = column.ColumnName
        Dim parentTable As String = ""

        If schema Then
          ' Child-table columns encode their parent table in the name.
          ' "StartChildTable.Orders.EndChildTableAmount" gives the field "Amount" and the parent
          ' table "Orders", which becomes the item value. If the end marker is missing, Substring
          ' throws and the Catch below shows the message.
          If column.ColumnName.StartsWith("StartChildTable.", StringComparison.Ordinal) Then
            Dim endIndex = column.ColumnName.IndexOf(".EndChildTable", StringComparison.Ordinal)
            fieldName = column.ColumnName.Substring(endIndex + ".EndChildTable".Length)
            parentTable = column.ColumnName.Substring("StartChildTable.".Length, endIndex - "StartChildTable.".Length)
          ElseIf column.ColumnName.StartsWith("ChildTableNameAndGuid.", StringComparison.Ordinal) Then
            ' These helper columns are never offered as filter fields.
            Continue For
          End If
        End If

        Dim dataField As ListItem

        dataField = New ListItem(FieldToTranslation(fieldName), parentTable)
        lstAvailableFilterFields.Items.Add(dataField)
      Next

      ' Remove all items that have already been selected
      For Each item As ListItem In lstFilterFields.Items
        Dim availableItem = lstAvailableFilterFields.Items.FindByText(item.Text)
        If Not availableItem Is Nothing Then
          lstAvailableFilterFields.Items.Remove(availableItem)
        End If
      Next

    Catch ex As Exception
      DisplayMessage(ex.Message, True)
    End Try
  End Sub

  ''' <summary>
  ''' Stored key fields become items with an empty value, and their flags go into attributes: data-d
  ''' for display, data-r for required, and data-n for a display name that differs from the field
  ''' name.
  ''' </summary>
  Private Sub BindFilterFields()
    ' HttpRequest query string keys are case-insensitive, so "id" reads the same value as "ID".
    Dim keyFields = KeyFieldController.GetKeyFields(New Guid(Request.QueryString("id")))

    For Each field As KeyField In keyFields
      Dim li As New ListItem(FieldToTranslation(field.Name), "")

      If field.IsDisplay Then
        li.Attributes.Add("data-d", "1")
      End If

      If field.IsRequiredInFilter Then
        li.Attributes.Add("data-r", "1")
      End If

      If field.DisplayName <> field.Name Then
        li.Attributes.Add("data-n", field.DisplayName)
      End If

      lstFilterFields.Items.Add(li)
    Next
  End Sub

  ''' <summary>
  ''' Builds the schema field lists from one of two sources, then splits them into selected and
  ''' available fields according to the stored schema fields.
  ''' </summary>
  Private Sub BindSchemaFields()
    Dim properties = New QAWizard.DatasourceProperties(UserSettings.BusinessUnit, UserSettings.UserGuid, Guid.Empty, DataServiceController.GetDataServiceSchema(m_Datasource, True))
    Try
      Dim availableFields As DataTable

      ' For providers with child-table fields, the filterable columns are used, minus both kinds
      ' of child-table marker column; only their names are copied into an empty DataTable.
      If ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).HasChildTableFields Then
        Dim businessService = DataHelper.CreateAuthObject(m_Datasource)
        Dim dataObjects = AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).GetAvailableFilterFieldsAsync(m_Datasource.ConnectionString, New Extension.Datasource.Query() With {.DataObjectQuery = m_DataObject.Name, .ObjectType = m_DataObject.ObjectType}, businessService, properties))

        availableFields = New DataTable

        For Each column As DataColumn In dataObjects.Columns
          Dim fieldName = column.ColumnName

          If column.ColumnName.StartsWith("StartChildTable.", StringComparison.Ordinal) Then
            Continue For
          ElseIf column.ColumnName.StartsWith("ChildTableNameAndGuid.", StringComparison.Ordinal) Then
            Continue For
          End If

          availableFields.Columns.Add(fieldName)
        Next
      Else
        Dim businessService = DataHelper.CreateAuthObject(m_Datasource)
        availableFields = AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).GetSchemaAsync(m_Datasource.ConnectionString, New Extension.Datasource.Query() With {.DataObjectQuery = m_DataObject.Name, .ObjectType = m_DataObject.ObjectType}, Nothing, businessService, properties))

      End If

      Dim schemaFields = SchemaFieldController.GetSchemaFields(New Guid(Request.QueryString("id")))

      ' Each excluded field is quoted and joined, so fields a and b give "'a', 'b'". One field
      ' uses the singular resource; any other count uses the plural, including an empty but
      ' non-null list.
      If Not IsNothing(properties.ExcludedFields) Then
        Dim excludedText = String.Empty

        For Each field In properties.ExcludedFields
          If Not String.IsNullOrEmpty(excludedText) Then
            excludedText = excludedText & ", "
          End If

          excludedText = excludedText & String.Format("'{0}'", field)
        Next

        If properties.ExcludedFields.Count = 1 Then
          excludedText = String.Format(Resources.Strings.ExcludedField, excludedText)
        Else
          excludedText = String.Format(Resources.Strings.ExcludedFields, excludedText)
        End If

        fieldWarning.Visible = True
        fieldWarning.InnerText = excludedText
      End If

      ' With nothing stored, every available column starts out selected.
      If schemaFields.Count = 0 Then
        For Each column In availableFields.Columns.OfType(Of DataColumn).OrderBy(Function(c) c.ColumnName)
          ' The value holds the raw column name only when the label differs from it. "_Completed"
          ' gets a translated label with the value "_Completed", while "Amount" gets the value "".
          Dim dataField = New ListItem(FieldToTranslation(column.ColumnName), If(FieldToTranslation(column.ColumnName) = column.ColumnName, "", column.ColumnName))
          lstSchemaFields.Items.Add(dataField)
        Next
      Else
        For Each column In availableFields.Columns.OfType(Of DataColumn).OrderBy(Function(c) c.ColumnName)
          Dim dataField = New ListItem(FieldToTranslation(column.ColumnName), If(FieldToTranslation(column.ColumnName) = column.ColumnName, "", column.ColumnName))
          lstAvailableSchemaFields.Items.Add(dataField)
        Next

        ' Stored fields are added in their stored order. A stored field that the source no longer
        ' offers is not shown.
        For Each schemaField As SchemaField In schemaFields
          Dim fieldTranslation = FieldToTranslation(schemaField.Name)
          Dim availableItem = lstAvailableSchemaFields.Items.FindByText(fieldTranslation)
          If Not availableItem Is Nothing Then
            Dim dataField = New ListItem(fieldTranslation, If(fieldTranslation = schemaField.Name, "", schemaField.Name))
            lstSchemaFields.Items.Add(dataField)
            lstAvailableSchemaFields.Items.Remove(availableItem)
          End If
        Next
      End If

    Catch ex As Exception
      DisplayMessage(ex.Message, True)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the display field lists from the selected schema fields, so display fields are limited
  ''' to those and BindSchemaFields must run first.
  ''' </summary>
  Private Sub BindDisplayFields()
    Try
      Dim displayFields = DisplayFieldController.GetDisplayFields(New Guid(Request.QueryString("id")))
      ' With nothing stored, every selected schema field becomes a display field.
      If displayFields.Count = 0 Then
        For Each item As ListItem In lstSchemaFields.Items
          Dim li As New ListItem(item.Text, item.Value)
          lstDisplayFields.Items.Add(li)
        Next
      Else
        For Each item As ListItem In lstSchemaFields.Items
          Dim li As New ListItem(item.Text, item.Value)
          lstAvailableDisplayFields.Items.Add(li)
        Next
        For Each displayField As DisplayField In displayFields
          Dim fieldTranslation = FieldToTranslation(displayField.Name)
          Dim availableItem = lstAvailableDisplayFields.Items.FindByText(fieldTranslation)
          If Not availableItem Is Nothing Then
            Dim li As New ListItem(fieldTranslation, If(fieldTranslation = displayField.Name, "", displayField.Name))

            ' data-n is set only for a custom display name, mirroring the filter field items.
            If fieldTranslation <> displayField.DisplayName Then
              li.Attributes.Add("data-n", displayField.DisplayName)
            End If

            lstDisplayFields.Items.Add(li)
            lstAvailableDisplayFields.Items.Remove(availableItem)
          End If
        Next
      End If

    Catch ex As Exception
      DisplayMessage(ex.Message, True)
    End Try
  End Sub

  ''' <summary>
  ''' Matches the JSON objects posted in the hidden fields; Json.NET matches member names without
  ''' regard to case. The name field holds the shown label; isdisplay and req count as on only when
  ''' they equal "1".
  ''' </summary>
  Private Class SelectedField
    Public name As String
    Public display As String
    Public isdisplay As String
    Public req As String
    Public hierarchyParentName As String
  End Class

  Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
    ' This covers the required-field validators and the ValidateTimeSpan checks.
    If Me.Page.IsValid Then
      Dim objUpdate As New Model.DataObject
      Dim oldName As String

      ' A new object gets a fresh Guid and is tied to the data service in the query string.
      If Request.QueryString("ID") = "" Then
        objUpdate.DataObjectGuid = Guid.NewGuid
        objUpdate.DataServiceGuid = New Guid(Request.QueryString("DatasourceID"))
      Else
        objUpdate = DataObjectController.GetDataObject(New Guid(Request.QueryString("ID")))
      End If

      ' The display name must be unique within the data service; the "DatasourceId" key reads the
      ' same value as "DatasourceID".
      If DataObjectController.ConfirmUniqueName(txtDisplayObjectName.Text, objUpdate.DataObjectGuid, New Guid(Request.QueryString("DatasourceId"))) Then

        ' Kept before the name is overwritten, for the audit entry.
        oldName = objUpdate.Name

        objUpdate.Name = txtName.Text.Trim()
        objUpdate.ObjectType = New Guid(lstObjectType.SelectedValue)

        ' For Talrarix sources, the typed name is replaced: analytics results store the matching
        ' project's Guid, and other types store the type Id.
        If IsTalrarixDatasource() Then
          If objUpdate.ObjectType = ConstantValues.TALRARIX_ANALYTICS_RESULTSGUID Then
            'look for project name
            Dim project = ProjectController.GetProjectByName(objUpdate.Name, UserSettings.BusinessUnit, True)
            If Not project Is Nothing Then
              objUpdate.Name = ProjectController.GetProjectByName(objUpdate.Name, UserSettings.BusinessUnit, False).ProjectGuid.ToString()
            Else
              DisplayMessage(Resources.Strings.ProjectNotFound, True)
              ' Returns before anything is written, so an unknown project saves nothing.
              Return
            End If
          Else
            ' For other Talrarix object types, the selected type id is stored as the name.
            objUpdate.Name = lstObjectType.SelectedValue
          End If
        End If

        objUpdate.DisplayName = txtDisplayObjectName.Text

        objUpdate.MergeSource = chkMergeSource.Checked

        objUpdate.AllowCache = chkAllowCache.Checked
        Dim ts As TimeSpan
        ' TryParse sets ts to TimeSpan.Zero when it fails, so a blank or invalid box stores a zero
        ' span. The same variable is reused for each of the three boxes.
        TimeSpan.TryParse(txtRefreshRate.Text & ":00", ts)
        objUpdate.RefreshRate = ts

        TimeSpan.TryParse(txtCacheWarning.Text & ":00", ts)
        objUpdate.CacheWarning = ts

        ' The default text is never stored as a custom message.
        If Not txtCacheWarningMessage.Text.Equals(Resources.Strings.UsingExpiredData) Then
          objUpdate.CacheWarningMessage = txtCacheWarningMessage.Text
        End If

        TimeSpan.TryParse(txtCacheExpiry.Text & ":00", ts)
        objUpdate.CacheExpiry = ts
        objUpdate.UseAnswerFileData = chkUseAnswerFileData.Checked

        ' The object is written before its field records, which all reference
        ' objUpdate.DataObjectGuid.
        DataObjectController.Update(objUpdate)

        Dim filterFields = JsonConvert.DeserializeObject(Of List(Of SelectedField))((Request.Form.Item("hidFilterFields")))
        Dim displayFields = JsonConvert.DeserializeObject(Of List(Of SelectedField))((Request.Form.Item("hidDisplayFields")))
        Dim schemaFields = JsonConvert.DeserializeObject(Of List(Of SelectedField))((Request.Form.Item("hidSchemaFields")))
        Dim keyFields = KeyFieldController.GetKeyFields(objUpdate.DataObjectGuid)

        For Each keyField In keyFields
          ' Stored key fields with no posted entry are deleted; each posted label is converted
          ' back to a raw name before the comparison.
          If filterFields.FirstOrDefault(Function(k) TranslationToField(k.name) = keyField.Name) Is Nothing Then
            KeyFieldController.Delete(keyField.DataObjectGuid, keyField.Name)
          End If
        Next

        ' An existing record is reused when there is one. HierarchyParentName is only set when a
        ' key field is created, and an empty display name falls back to the field name.
        For Each filterField In filterFields
          Dim fieldName As String = TranslationToField(filterField.name)
          Dim key = keyFields.FirstOrDefault(Function([field]) [field].Name = fieldName)

          If key Is Nothing Then
            key = New KeyField
            key.DataObjectGuid = objUpdate.DataObjectGuid
            key.Name = fieldName
            key.HierarchyParentName = filterField.hierarchyParentName
          End If

          key.IsDisplay = (filterField.isdisplay = "1")
          key.IsRequiredInFilter = (filterField.req = "1")
          key.DisplayName = filterField.display

          If String.IsNullOrEmpty(key.DisplayName) Then
            key.DisplayName = key.Name
          End If

          KeyFieldController.Update(key)
        Next

        ' Schema fields are only synced when the table is visible, which follows the selected
        ' type's SelectableSchemaFields.
        If tblSchemaFields.Visible Then
          Dim schema = SchemaFieldController.GetSchemaFields(objUpdate.DataObjectGuid)

          For Each schemaField In schema
            If schemaFields.FirstOrDefault(Function(k) k.name = schemaField.Name) Is Nothing Then
              SchemaFieldController.Delete(schemaField.DataObjectGuid, schemaField.Name)
            End If
          Next

          For Each selectedSchemaField In schemaFields
            Dim fieldName As String = TranslationToField(selectedSchemaField.name)
            Dim schemaField = schema.FirstOrDefault(Function([field]) [field].Name = fieldName)

            If schemaField Is Nothing Then
              schemaField = New SchemaField
              schemaField.DataObjectGuid = objUpdate.DataObjectGuid
              schemaField.Name = fieldName
            End If

            SchemaFieldController.Update(schemaField)
          Next
        End If

        ' Display fields are synced the same way, by deleting records that were not posted and
        ' then updating or creating the rest.
        Dim displayFieldDbRecords = DisplayFieldController.GetDisplayFields(objUpdate.DataObjectGuid)

        For Each displayField In displayFieldDbRecords
          If displayFields.FirstOrDefault(Function(k) k.name = displayField.Name) Is Nothing Then
            DisplayFieldController.Delete(displayField.DataObjectGuid, displayField.Name)
          End If
        Next

        For Each selectedDisplayField In displayFields
          Dim fieldName As String = TranslationToField(selectedDisplayField.name)

          Dim displayField = displayFieldDbRecords.FirstOrDefault(Function([field]) [field].Name = fieldName)
          If displayField Is Nothing Then
            displayField = New DisplayField
            displayField.DataObjectGuid = objUpdate.DataObjectGuid
            displayField.Name = fieldName
          End If

          displayField.DisplayName = selectedDisplayField.display
          If String.IsNullOrEmpty(displayField.DisplayName) Then
            displayField.DisplayName = displayField.Name
          End If

          DisplayFieldController.Update(displayField)
        Next

        ' The suffix is added only when there was an old name that differs from the new one.
        ' Renaming "Orders" to "Sales" gives " | Old Data Object Name: Orders".
        oldName = If(String.IsNullOrEmpty(oldName) OrElse String.Equals(oldName, objUpdate.Name), "", " | Old Data Object Name: " & oldName)
        AuditLogger.LogEvent(If(Request.QueryString("ID") = "", "Create Data Object", "Edit Data Object"), "Data Object Guid: " & objUpdate.DataObjectGuid.ToString() & " | Data Object Name: " & objUpdate.Name & oldName & " | Data Source Guid: " & objUpdate.DataServiceGuid.ToString())
        ' Response.Redirect with its default end-response stops processing here, and the fresh
        ' request shows the saved message.
        Response.Redirect("DataObjectEdit.aspx?Saved=1&DatasourceId=" & HttpUtility.UrlEncode(Request.QueryString("DatasourceID")) & "&id=" & HttpUtility.UrlEncode(objUpdate.DataObjectGuid.ToString))
      Else
        DisplayMessage(String.Format(Resources.Strings.MsgDuplicate, Resources.Strings.DisplayName, txtDisplayObjectName.Text), True)
      End If
    End If
  End Sub

  Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
    Response.Redirect("DataObjects.aspx?DatasourceId=" & HttpUtility.UrlEncode(Request.QueryString("DatasourceID")))
  End Sub

  ''' <summary>
  ''' Shows the shared message element, styled as a warning or as a normal message. InnerText
  ''' HTML-encodes the text.
  ''' </summary>
  Private Sub DisplayMessage(message As String, warning As Boolean)
    msg.Visible = True

    If warning Then
      msg.Attributes("class") = "warningmsg"
    Else
      msg.Attributes("class") = "msg"
    End If

    msg.InnerText = message
  End Sub

  Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
    DataObjectController.Delete(New Guid(Request.QueryString("ID")))
    ' The entry uses the name shown in the text box, which for analytics result objects is the
    ' project name rather than the stored Guid.
    AuditLogger.LogEvent("Delete Data Object", "Data Object Guid: " & Request.QueryString("ID") & " | Data Object Name: " & txtName.Text.Trim())
    Response.Redirect("DataObjects.aspx?DatasourceId=" & HttpUtility.UrlEncode(Request.QueryString("DatasourceID")))
  End Sub

  ''' <summary>
  ''' Also called directly, with Nothing arguments, from BindObjectType and BindDataObject. It
  ''' applies the settings of the type whose Id matches the selected value, and changes nothing if
  ''' no type matches.
  ''' </summary>
  Protected Sub lstObjectType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstObjectType.SelectedIndexChanged
    Dim objectTypes = ExtensionService.ExtensionService.GetDatasource(m_Datasource.ProviderName, UserSettings.BusinessUnit).ObjectTypes
    For Each objectType As Extension.Datasource.ObjectType In objectTypes
      If objectType.Id.ToString() = lstObjectType.SelectedValue Then
        If objectType.Multiline Then
          txtName.TextMode = TextBoxMode.MultiLine
        Else
          txtName.TextMode = TextBoxMode.SingleLine
        End If

        trCache.Visible = objectType.CanCache
        tblSchemaFields.Visible = objectType.SelectableSchemaFields

        Return
      End If
    Next
  End Sub

  ''' <summary>
  ''' Uses the same ":00" suffix as btnSave_Click, so only the full dd:hh:mm form is read as days.
  ''' "1:30" becomes "1:30:00", which is 1 hour 30 minutes.
  ''' </summary>
  Protected Sub ValidateTimeSpan(source As Object, args As ServerValidateEventArgs)
    Dim ts As TimeSpan
    args.IsValid = TimeSpan.TryParse(args.Value.ToString & ":00", ts)
  End Sub

  ''' <summary>
  ''' Maps fixed result column names to localized labels; any other name only has "Unique Field"
  ''' replaced. TranslationToField must stay its exact inverse.
  ''' </summary>
  Private Function FieldToTranslation(displayFieldName As String) As String
    Select Case displayFieldName
      Case "ReturnValue"
        Return Resources.Strings.ReturnValue
      Case "_Completed"
        Return Resources.Strings.ResultsCompleted
      Case "_Completion_Time_UTC"
        Return Resources.Strings.ResultsCompletionTime
      Case "_CurrentState"
        Return Resources.Strings.ResultsCurrentState
      Case "_Username"
        Return Resources.Strings.ResultsUsername
      Case "_WorkflowInProgress"
        Return Resources.Strings.ResultsWorkflowInProgress
      Case "_RunID"
        Return Resources.Strings.ResultsRunId
      Case Else
        Return displayFieldName.Replace("Unique Field", Resources.Strings.UniqueField)
    End Select
  End Function

  ''' <summary>
  ''' The cases compare against resource values at run time. Any label that matches none of them
  ''' only has the translated "Unique Field" text turned back into the literal.
  ''' </summary>
  Private Function TranslationToField(translation As String) As String
    Select Case translation
      Case Resources.Strings.ReturnValue
        Return "ReturnValue"
      Case Resources.Strings.ResultsCompleted
        Return "_Completed"
      Case Resources.Strings.ResultsCompletionTime
        Return "_Completion_Time_UTC"
      Case Resources.Strings.ResultsCurrentState
        Return "_CurrentState"
      Case Resources.Strings.ResultsUsername
        Return "_Username"
      Case Resources.Strings.ResultsWorkflowInProgress
        Return "_WorkflowInProgress"
      Case Resources.Strings.ResultsRunId
        Return "_RunID"
      Case Else
        Return translation.Replace(Resources.Strings.UniqueField, "Unique Field")
    End Select
  End Function
End Class
