Imports System.Data
Imports System.Threading.Tasks
Imports System.Web.Http
Imports Cybevex.Extension.Datasource
Imports Cybevex.Model.Extensions
Imports Newtonsoft.Json

''' <summary>
''' TokenAuthorize applies to every action. Each try block turns any exception into a bare 500
''' response with no body, so callers never see the underlying error.
''' </summary>
<TokenAuthorize()>
Public Class DataQueryController
    Inherits ApiController

    <HttpGet()>
    Public Function GetCacheDataList(projectGuid As Guid) As System.Collections.Generic.List(Of Talrarix.Model.Apis.DataObjectDetailed)
        Try
            Return Controller.DataObjectController.GetCachedDataSourceDependencies(projectGuid)
        Catch
            Throw New HttpResponseException(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.InternalServerError))
        End Try
    End Function

    <HttpGet()>
    Public Function GetCachedDataObject(dataObjectGuid As Guid) As Talrarix.Model.Apis.DataObjectDetailed
        Try
            Return Controller.DataObjectController.GetCachedDataObjectDetailed(dataObjectGuid)
        Catch ex As Exception
            Throw New HttpResponseException(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.InternalServerError))
        End Try
    End Function

    ''' <summary>
    ''' Turns a row-major DataTable into a column-major list. Each output column carries every row's
    ''' value in row order, so a table with 2 columns and 3 rows yields 2 DataColumn objects holding
    ''' 3 values each. The method calls itself to handle nested tables.
    ''' </summary>
    Private Function NestDataTable(data As DataTable) As Collections.Generic.List(Of Talrarix.Model.Apis.DataColumn)
        Dim columns As New Collections.Generic.List(Of Talrarix.Model.Apis.DataColumn)

        For Each column As DataColumn In data.Columns
            Dim newColumn As New Talrarix.Model.Apis.DataColumn

            Dim values As New System.Collections.Generic.List(Of Object)
            For Each row As DataRow In data.Rows
                ' The test is made on each cell rather than on the column's DataType. This nests a
                ' DataTable even when it sits in a column typed Object.
                If TypeOf (row(column.ColumnName)) Is DataTable Then
                    Dim [sub] As New Talrarix.Model.Apis.DataResult
                    [sub].Columns = NestDataTable(row(column.ColumnName))
                    ' The nested result keeps the inner table's name, so clients can tell the
                    ' sub-results apart.
                    [sub].TableName = DirectCast(row(column.ColumnName), DataTable).TableName
                    values.Add([sub])
                Else
                    values.Add(row(column.ColumnName))
                End If
            Next

            newColumn.ColumnName = column.ColumnName

            ' Columns typed DataTable are reported as DataResult, matching the converted values
            ' placed in them above.
            If column.DataType = GetType(DataTable) Then
                newColumn.DataType = GetType(Talrarix.Model.Apis.DataResult)
            Else
                newColumn.DataType = column.DataType
            End If

            newColumn.Values = values

            columns.Add(newColumn)
        Next
        Return columns
    End Function

    <HttpGet()>
    Public Function GetSupportedFileTypes(dataSourceGuid As Guid) As String
        Try
            Dim providerName = Controller.DataServiceController.GetDataServiceProviderName(dataSourceGuid)

            ' The extension whose key equals the service's provider name decides the answer. An
            ' extension that is not IQueryProvidedData gives an empty string, and when no key
            ' matches, control falls through to the empty string at the end.
            For Each dataSourceExtension In ExtensionService.ExtensionService.GetDatasources
                If dataSourceExtension.Key = providerName Then
                    Dim exDs = TryCast(dataSourceExtension.Value, IQueryProvidedData)
                    If exDs Is Nothing Then Return ""
                    Return exDs.SupportedFileTypes()
                End If
            Next

        Catch
            Throw New HttpResponseException(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.InternalServerError))
        End Try

        Return ""
    End Function

    Private Function GetTenantKey(businessUnitGuid As Guid) As Byte()
        Return Controller.BusinessUnitController.GetTenantKey(businessUnitGuid)
    End Function

    <HttpGet()>
    <HttpPost()>
    Public Async Function GetData() As Task(Of Talrarix.Model.Apis.DataResult)
        ' GET and POST both take the DataRequest from the JSON request body rather than from the
        ' query string.
        Dim request As Talrarix.Model.Apis.DataRequest = JsonConvert.DeserializeObject(Of Talrarix.Model.Apis.DataRequest)(Me.Request.Content.ReadAsStringAsync().Result)

        Dim dataObject = Controller.DataObjectController.GetDataObject(request.DataObjectGuid)
        Dim user = Controller.UserController.GetUser(System.Web.HttpContext.Current.User.UserGuid)
        ' Access is checked for the user's business unit before the data service is loaded. This
        ' 403 is thrown outside the try block, so it reaches the client as Forbidden and is not
        ' turned into a 500.
        If Not Controller.DataObjectController.UserHasAccess(dataObject.DataObjectGuid, user.UserGuid, user.BusinessUnitGuid) Then
            Throw New HttpResponseException(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.Forbidden))
        End If
        ' The tenant key of the user's business unit is passed along so the data service is opened
        ' for that tenant.
        Dim dataService = Controller.DataServiceController.GetDataService(dataObject.DataServiceGuid, GetTenantKey(user.BusinessUnitGuid))

        Dim data As DataTable = Nothing
        Try
            ' The custom-data path is taken only when CustomData is non-empty and the provider's
            ' extension implements IQueryProvidedData. In every other case the standard
            ' GetDataAsync path runs. The datasource is looked up once for the type test and again
            ' for the call.
            If Not String.IsNullOrEmpty(request.CustomData) AndAlso TypeOf (ExtensionService.ExtensionService.GetDatasource(dataService.ProviderName, user.BusinessUnitGuid)) Is IQueryProvidedData Then
                Dim exDs = CType(ExtensionService.ExtensionService.GetDatasource(dataService.ProviderName, user.BusinessUnitGuid), IQueryProvidedData)

                ' A missing TaskListStateGuid is passed as Guid.Empty. The query carries the data
                ' object's name, its type and its selected schema fields.
                data = Await exDs.QueryDataAsync(
                dataService.ConnectionString,
                request.CustomData,
                New Query() With {
                    .DataObjectQuery = dataObject.Name,
                    .ObjectType = dataObject.ObjectType,
                    .SelectedSchemaFields = Controller.SchemaFieldController.GetSchemaFields(dataObject.DataObjectGuid)
                }, request.Criteria,
                New QAWizard.DatasourceProperties(
                user.BusinessUnitGuid, user.UserGuid, request.TaskListStateGuid.GetValueOrDefault(Guid.Empty), Controller.DataServiceController.GetDataServiceSchema(dataService, False)))
            Else
                ' An auth object is built only for the standard path, because QueryDataAsync takes
                ' the custom data instead.
                Dim authObject = Common.Web.DataHelper.CreateAuthObject(dataService)
                data = Await ExtensionService.ExtensionService.GetDatasource(dataService.ProviderName, user.BusinessUnitGuid).GetDataAsync(dataService.ConnectionString,
                New Query() With {
                    .DataObjectQuery = dataObject.Name,
                    .ObjectType = dataObject.ObjectType,
                    .SelectedSchemaFields = Controller.SchemaFieldController.GetSchemaFields(dataObject.DataObjectGuid)
                }, request.Criteria, authObject,
                New QAWizard.DatasourceProperties(
                user.BusinessUnitGuid, user.UserGuid, request.TaskListStateGuid.GetValueOrDefault(Guid.Empty), Controller.DataServiceController.GetDataServiceSchema(dataService, False)))
            End If

            ' The returned table is reshaped into columns, and the outer table's name is kept on
            ' the result.
            Dim columns As Collections.Generic.List(Of Talrarix.Model.Apis.DataColumn) = NestDataTable(data)

            Return New Talrarix.Model.Apis.DataResult With {
                        .Columns = columns, .TableName = data.TableName}
        Catch ex As Exception
            Throw New HttpResponseException(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.InternalServerError))
        End Try
    End Function
End Class
