' Serves a Web API GET that lists the fields of one data object by reading its live schema from
' the datasource of its data service. It resolves the caller's business unit, the data object, its
' data service (with the unit's tenant key) and any stored schema fields, then asks the provider's
' datasource for the schema table. Each column becomes a SchemaField. When the datasource reports
' child-table fields, marker-encoded column names are split into field name, parent table and
' display name. Stored schema fields, if any, limit which columns are returned.
Imports System.Threading.Tasks
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Extension.Datasource
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports Cybevex.QAWizard

<DesignPermissions>
Public Class DataFieldsController
    Inherits ApiController

    Public Async Function [Get](dataObjectGuid As Guid) As Task(Of List(Of SchemaField))
        Dim result = New List(Of SchemaField)

        ' The business unit sets the tenant key, chooses the datasource instance and goes into the
        ' properties passed to the schema read.
        Dim userBusinessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid)

        Dim dataObject = DataObjectController.GetDataObject(dataObjectGuid)
        Dim dataService = DataServiceController.GetDataService(
            dataObject.DataServiceGuid,
            BusinessUnitController.GetTenantKey(userBusinessUnitGuid))

        ' Stored fields only filter the columns below; when none are stored, every schema column
        ' is returned.
        Dim paramSchema = SchemaFieldController.GetSchemaFields(dataObjectGuid)

        Dim auth = Common.Web.DataHelper.CreateAuthObject(dataService)
        Dim datasource = ExtensionService.ExtensionService.GetDatasource(dataService.ProviderName, userBusinessUnitGuid)
        Dim dtData As System.Data.DataTable
        Try
            dtData = Await datasource.GetSchemaAsync(
            dataService.ConnectionString,
            New Query() With {
                .DataObjectQuery = dataObject.Name,
                .ObjectType = dataObject.ObjectType},
            Nothing,
            auth,
            New DatasourceProperties(userBusinessUnitGuid,
                                     System.Web.HttpContext.Current.User.UserGuid,
                                     Guid.Empty,
                                     DataServiceController.GetDataServiceSchema(dataService, True)))
        Catch
            ' Any failure reading the schema is passed on to the caller, so it is not taken
            ' for an object with no fields.
            Throw
        End Try

        ' Without child-table support, column names are used as they are, even if they contain the
        ' markers.
        Dim hasChildTables = datasource.HasChildTableFields()
        For Each col As System.Data.DataColumn In dtData.Columns
            Dim fieldName = col.ColumnName
            Dim hierarchyParentName As String = Nothing
            Dim displayName As String = Nothing
            If hasChildTables Then
                ' For example "StartChildTable.Orders.EndChildTableQty" yields field "Qty" with
                ' parent "Orders".
                If col.ColumnName.StartsWith("StartChildTable.", StringComparison.Ordinal) Then
                    Dim tableEndStart = col.ColumnName.IndexOf(".EndChildTable", StringComparison.Ordinal)
                    fieldName = col.ColumnName.Substring(tableEndStart + ".EndChildTable".Length)
                    hierarchyParentName = col.ColumnName.Substring("StartChildTable.".Length, tableEndStart - "StartChildTable.".Length)
                ElseIf col.ColumnName.StartsWith("ChildTableNameAndGuid.", StringComparison.Ordinal) Then
                    Dim tableEndStart = col.ColumnName.IndexOf(".EndChildTable", StringComparison.Ordinal)
                    displayName = col.ColumnName.Substring("ChildTableNameAndGuid.".Length, tableEndStart - "ChildTableNameAndGuid.".Length)
                    fieldName = col.ColumnName.Substring(tableEndStart + ".EndChildTable".Length)
                ElseIf col.ColumnName.StartsWith("ChildTableNameGuidAndParent.", StringComparison.Ordinal) Then
                    Dim nameEndStart = col.ColumnName.IndexOf("StartChildTable.", StringComparison.Ordinal)
                    Dim tableEndStart = col.ColumnName.IndexOf(".EndChildTable", StringComparison.Ordinal)
                    displayName = col.ColumnName.Substring("ChildTableNameGuidAndParent.".Length, nameEndStart - "ChildTableNameGuidAndParent.".Length)
                    fieldName = col.ColumnName.Substring(nameEndStart + "StartChildTable.".Length, tableEndStart - "ChildTableNameGuidAndParent.".Length - displayName.Length - "StartChildTable.".Length)
                    hierarchyParentName = col.ColumnName.Substring(tableEndStart + ".EndChildTable".Length)
                End If
            End If
            ' The match uses the decoded name, so stored fields must hold the child field name,
            ' not the encoded column name.
            If paramSchema.Count = 0 OrElse paramSchema.Any(Function(df) df.Name = fieldName) Then
                ' A column typed as DataTable holds nested rows, so the field is flagged as
                ' repeated.
                Dim field = New SchemaField() With {.Name = fieldName, .IsRepeated = col.DataType Is GetType(System.Data.DataTable), .HierarchyParentName = hierarchyParentName}
                ' Only the two name-carrying markers set a display name; other fields keep the
                ' SchemaField default.
                If displayName IsNot Nothing Then
                    field.DisplayName = displayName
                End If
                result.Add(field)
            End If
        Next

        Return result
    End Function

End Class
