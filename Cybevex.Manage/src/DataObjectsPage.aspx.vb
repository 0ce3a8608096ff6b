Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Extension.Datasource
Imports Cybevex.Model
Imports System.Web

Partial Public Class DataObjectsPage
    Inherits BasePage

#Region "Private Members"
    ''' <summary>
    ''' Filled only on the first, non-postback load; a postback creates a new page instance, so the
    ''' field is not carried over.
    ''' </summary>
    Private m_ObjectTypes As ObjectType()
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Access is checked before the grid or the data source is touched.
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Datasources)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.DataObjects, "")
        ' Header texts are set on every load, including postbacks, so the localized labels apply
        ' on each round trip.
        grdDataobjects.Columns(0).HeaderText = Resources.Strings.DisplayName
        grdDataobjects.Columns(1).HeaderText = Resources.Strings.ObjectType
        If Not Page.IsPostBack Then
            ' The DatasourceId query value is parsed as a GUID to find the provider, whose object
            ' types give the names that GetObjectType looks up.
            Dim providerName As String = DataServiceController.GetDataServiceProviderName(New Guid(Request.QueryString("DatasourceId")))
            m_ObjectTypes = ExtensionService.ExtensionService.GetDatasource(providerName, UserSettings.BusinessUnit).ObjectTypes()
            ' m_ObjectTypes is assigned first so that GetObjectType has a list to search during
            ' this request.
            BindDataObjects()
        End If
    End Sub

#Region "Methods"

    Private Sub BindDataObjects()
        Dim dataObjects As DataObjectCollection = DataObjectController.GetDataObjects(New Guid(Request.QueryString("DatasourceId")))

        grdDataobjects.DataSource = dataObjects
        grdDataobjects.DataBind()
    End Sub

#End Region

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.Click
        ' The incoming DatasourceId is URL-encoded again so it goes into the target query string
        ' unchanged.
        Response.Redirect("DataObjectEdit.aspx?DatasourceId=" & HttpUtility.UrlEncode(Request.QueryString("DatasourceId")))
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("DatasourceEdit.aspx?Id=" & HttpUtility.UrlEncode(Request.QueryString("DatasourceId")))
    End Sub

    ''' <summary>
    ''' Linear search for the first type whose Id matches; for a GUID not in the list it returns an
    ''' empty string, not Nothing.
    ''' </summary>
    Public Function GetObjectType(objectType As Guid) As String
        For Each t In m_ObjectTypes
            If t.Id = objectType Then
                Return ApplicationSettings.TranslateResource(t.Name)
            End If
        Next

        Return ""
    End Function
End Class
