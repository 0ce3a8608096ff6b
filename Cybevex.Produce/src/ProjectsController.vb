' Exposes project data to token-authenticated callers: definitions, group skins, version lookup by
' publish date, and dependency lists. The definition action fetches XML scoped by the tenant key
' of the caller's business unit, runs it through the package upgrader, and returns the result as
' raw bytes. The other actions pass their arguments straight to ProjectController or
' SkinController.
Imports Cybevex.Controller
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Talrarix.Model.Apis
Imports Cybevex.Data.Service
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Upgrade.Packaging
Imports Cybevex.Model
Imports System.Xml.Linq
Imports System.Text

<TokenAuthorize>
Public Class ProjectsController
    Inherits ApiController

    Private db As New CybevexCatalog

    <HttpGet()>
    Public Function Definition(id As Guid, version As String) As HttpResponseMessage
        Dim result As String = Nothing

        ' A missing or empty version selects the project's current definition, and any other value
        ' requests that specific version.
        If Not String.IsNullOrEmpty(version) Then
            result = ProjectController.GetProjectVersionDefinition(id, version, GetTenantKey())
        Else
            result = ProjectController.GetProjectDefinition(id, GetTenantKey())
        End If

        ' An unknown project or version returns 404 instead of an empty body.
        If result Is Nothing Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.NotFound))
        Else
            Dim xtf = XDocument.Parse(result)
            ' The same XDocument is serialized after this call, so the bytes sent reflect whatever
            ' UpgradeXtf changed in it.
            UpgradePackage.UpgradeXtf(xtf, True)
            Dim response = System.Text.Encoding.UTF8.GetBytes(xtf.ToString)
            Dim stream = New HttpResponseMessage(HttpStatusCode.OK)
            stream.Content = New ByteArrayContent(response)
            ' The upgraded XML is sent as UTF-8 bytes labelled octet-stream, not as an XML media
            ' type.
            stream.Content.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")

            Return stream
        End If
    End Function

    <HttpGet()>
    Public Function Skin(ByVal id As Guid) As Talrarix.Model.Apis.SkinContainer
        Dim css As SkinContainer = New SkinContainer()
        css.Skin = SkinController.GetProjectGroupSkin(id, True)
        Return css
    End Function

    ''' <summary>
    ''' This older overload looks up by a single id. The overload below needs both group and project
    ''' ids.
    ''' </summary>
    <HttpGet()>
    <Obsolete("Use - GetProjectVersionByDate(groupGuid, projectGuid, publishedBy)")>
    Public Function VersionPublishedOnDate(ByVal id As Guid, ByVal publishedBy As DateTime) As String
        Return ProjectController.GetVersionByPublishedBy(id, publishedBy)
    End Function

    <HttpGet()>
    Public Function VersionPublishedOnDate(ByVal groupGuid As Guid, ByVal projectGuid As Guid, ByVal publishedBy As DateTime) As String
        Return ProjectController.GetVersionByPublishedBy(groupGuid, projectGuid, publishedBy)
    End Function

    <HttpGet()>
    Public Function GetDependencies(ByVal projectGuid As Guid, ByVal version As String) As List(Of Talrarix.Model.Apis.ProjectReference)
        Return ProjectController.GetDependencies(projectGuid, version)
    End Function

    ''' <summary>
    ''' Both definition lookups use this key, derived from the business unit that the current user
    ''' belongs to.
    ''' </summary>
    Private Function GetTenantKey() As Byte()
        Return BusinessUnitController.GetTenantKey(BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid()))
    End Function
End Class
