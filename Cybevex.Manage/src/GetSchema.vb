' An HTTP handler that downloads either a data service's schema or its default data as an
' attachment. It loads the data service named by the Guid query value and checks the user's access
' and business unit. It then reads the isDataRequest flag, picks a file name and content type from
' the provider name, and writes the chosen text to the response. Session is read-only, and the
' handler keeps no fields.
Imports System.Web
Imports System.Web.SessionState

Imports Cybevex.Common.Functions
Imports Cybevex.Model
Imports Cybevex.Controller
Imports Talrarix.MvcControllers

Public Class GetSchema
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        'Assert permission to view
        Dim datasource = DataServiceController.GetDataService(New Guid(context.Request.QueryString("Guid")), UserSettings.TenantKey)
        If Not UserSettings.HasAccess(Permissions.Datasources) OrElse datasource.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            AuditLogger.LogAccessDeniedEvent()
            context.Response.Redirect("~/AccessDenied.aspx")
        End If

        Dim getData As Boolean = False
        If context.Request.QueryString("isDataRequest") IsNot Nothing Then
            ' A missing or unparsable value leaves getData False, so the schema is returned.
            Boolean.TryParse(context.Request.QueryString("isDataRequest").ToString(), getData)
        End If

        Dim info = GetFileInfo(datasource, getData)

        context.Response.Clear()
        context.Response.ClearContent()
        context.Response.ClearHeaders()
        ' Item1 is the file name and Item2 the content type.
        context.Response.AddHeader("Content-Disposition", "attachment; filename=" & info.Item1)
        context.Response.ContentType = info.Item2
        context.Response.Write(If(getData, DataServiceController.GetDataServiceDefaultData(datasource, UserSettings.TenantKey, True), DataServiceController.GetDataServiceSchema(datasource, True)))
    End Sub

    Private Function GetFileInfo(dataSource As DataService, isDataRequest As Boolean) As Tuple(Of String, String)
        Dim extension As String = If(isDataRequest, ".data", ".schema")
        Dim contentType As String = "text/plain"

        ' Matching ignores case because of ToLower. For example, an "XML" provider with
        ' isDataRequest True gives ".xml" and text/xml, while any provider not listed keeps
        ' text/plain with ".data" or ".schema".
        Select Case dataSource.ProviderName.ToLower
            Case "xml"
                contentType = "text/xml"
                If isDataRequest Then
                    extension = ".xml"
                Else
                    extension = ".xsd"
                End If
            Case "csv"
                contentType = "text/csv"
                extension = ".csv"
            Case "webservice"
                contentType = "text/xml"
                extension = ".wsdl"
            Case "json", "rest"
                contentType = "application/json"
                extension = ".json"
        End Select

        Dim caption = If(isDataRequest, Resources.Strings.DefaultData, Resources.Strings.Schema)
        ' The name and caption go through MakeValidFileName before the extension is appended.
        Return New Tuple(Of String, String)(MakeValidFileName(dataSource.Name & " " & caption) & extension, contentType)
    End Function

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property


End Class
