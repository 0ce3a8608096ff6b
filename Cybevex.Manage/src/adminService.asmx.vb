Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Talrarix.Common
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Manage.Resources
Imports Talrarix.Model
Imports Cybevex.Library

''' <summary>
''' Holds the SOAP header that the runtime fills from incoming requests for methods carrying the
''' matching SoapHeader attribute; ValidateSession reads its SessionId, so it is only populated for
''' methods that declare that attribute.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://services.cybevex.com/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class AdminService
    Inherits System.Web.Services.WebService

    Private m_SessionHeader As SessionHeader
    Public Property SessionHeader() As SessionHeader
        Get
            Return m_SessionHeader
        End Get
        Set(ByVal value As SessionHeader)
            m_SessionHeader = value
        End Set
    End Property

#Region " Web Services "

#Region " Support routines "

    ''' <summary>
    ''' Resolves the caller's session from the header's SessionId and treats a session whose
    ''' UserGuid is empty as unknown. Every method that needs the caller's identity or business unit
    ''' calls this first, and it expects the header to be present.
    ''' </summary>
    Private Function ValidateSession() As UserSession
        Dim sd As Cybevex.Model.UserSession = UserSessionController.GetUserSession(m_SessionHeader.SessionId)

        If sd.UserGuid = Guid.Empty Then
            Throw New ArgumentException("Invalid session id")
        End If

        Return sd
    End Function

#End Region

#Region " List "

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetContentItemList(searchOptions As ContentItemSearchOptions) As ContentItemCollection
        Dim usr As Cybevex.Model.UserSession = ValidateSession()

        ' Results are scoped to the business unit taken from the session, not from searchOptions,
        ' and the approval state is fixed to Approved, so a client cannot widen either through the
        ' search options.
        Return ContentItemController.GetContentItems(usr.BusinessUnitGuid,
                                                 searchOptions.ContentTypeID,
                                                 searchOptions.Name,
                                                 searchOptions.Description,
                                                 searchOptions.CategoryId,
                                                 searchOptions.FullText,
                                                 ApprovalState.Approved,
                                                 searchOptions.FolderGuid,
                                                 searchOptions.UserId,
                                                 searchOptions.NoFolder)
    End Function

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetContentItem(contentItemGuid As Guid) As ContentItem
        Dim usr As Cybevex.Model.UserSession = ValidateSession()

        Dim item As ContentItem = ContentItemController.GetContentItem(contentItemGuid)
        ' A missing item comes back as Nothing rather than raising; only an item that exists but
        ' belongs to another business unit is rejected.
        If item IsNot Nothing AndAlso item.BusinessUnitGuid <> usr.BusinessUnitGuid Then
            Throw New ArgumentException("Unauthorized session id")
        End If
        Return item
    End Function

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetContentItemListByDefinition(contentDefinitionGuid As Guid) As List(Of ContentItem)
        Return New List(Of ContentItem)
    End Function

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetCategoryList() As CategoryCollection
        Dim usr As Cybevex.Model.UserSession = ValidateSession()

        ' Categories come only from the session's business unit.
        Return CategoryController.GetCategories(usr.BusinessUnitGuid)
    End Function

#End Region

#Region " Binary Retrieval  "

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetContentItemData(contentItemGuid As Guid, contentTypeId As Integer) As Object
        Dim usr As Cybevex.Model.UserSession = ValidateSession()
        Dim content = Cybevex.Controller.ContentItemController.GetContentItem(contentItemGuid, True)
        ' The business-unit check runs before anything is read from the library provider.
        If content.BusinessUnitGuid <> usr.BusinessUnitGuid Then
            Throw New ArgumentException("Unauthorized session id")
        End If

        ' The branch follows the stored item's ContentTypeId: unformatted text is fetched with
        ' GetText, and every other type with GetData using the item's ReferenceId.
        ' DateTime.MaxValue is passed where GetContentItemVersionData passes a version string.
        If content.ContentTypeId = ContentType.UnformattedText Then
            Return LibraryService.GetText(content.ProviderName, contentItemGuid.ToString(), DateTime.MaxValue)
        Else
            Return LibraryService.GetData(content.ProviderName, contentItemGuid.ToString(), content.ReferenceId, DateTime.MaxValue)
        End If
    End Function

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetContentItemVersionData(contentItemGuid As Guid, version As String) As Object
        Dim usr As Cybevex.Model.UserSession = ValidateSession()
        Dim content = Cybevex.Controller.ContentItemController.GetContentItem(contentItemGuid, True)
        If content.BusinessUnitGuid <> usr.BusinessUnitGuid Then
            Throw New ArgumentException("Unauthorized session id")
        End If

        ' This is the same dispatch as GetContentItemData, but it passes the caller's version
        ' string instead of a time.
        If content.ContentTypeId = ContentType.UnformattedText Then
            Return LibraryService.GetText(content.ProviderName, contentItemGuid.ToString(), version)
        Else
            Return LibraryService.GetData(content.ProviderName, contentItemGuid.ToString(), content.ReferenceId, version)
        End If
    End Function

    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function GetContentDefinitionList(searchName As String, searchDescription As String) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' An import upload is a three-call sequence sharing state through the ASP.NET session:
    ''' StartImportProject allocates, ImportProjectChunk fills, and CompleteImportProject consumes.
    ''' That is why all three enable the session.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Sub StartImportProject(length As Long)
        Dim usr As Cybevex.Model.UserSession = ValidateSession()
        ' Only users holding the Console permission may start an import.
        If Talrarix.MvcControllers.UserSettings.HasAccess(usr.UserGuid, Permissions.Console) = False Then
            Throw New ArgumentException("Unauthorized session id")
        End If

        ' Initialize session temp file storage
        Dim session(length - 1) As Byte
        ' The zeroed buffer is sized from the declared upper bound length - 1, so length 1000
        ' gives indices 0 to 999. Storing it under "Import" replaces any earlier unfinished upload
        ' in the same session.
        HttpContext.Current.Session.Item("Import") = session
    End Sub

    <WebMethod(EnableSession:=True)>
    Public Sub ImportProjectChunk(offset As Long, chunk As Byte())
        ' Copy chunk to session storage
        Dim session As Byte() = HttpContext.Current.Session.Item("Import")
        ' A MemoryStream built over an existing array writes straight into that array and cannot
        ' grow, so the bytes land in the session buffer. A chunk reaching past the length given to
        ' StartImportProject throws instead of resizing.
        Dim sw As New MemoryStream(session)
        ' Each chunk carries its own offset, so chunks may arrive in any order. For example,
        ' offset 500 with a 200-byte chunk fills bytes 500 to 699.
        sw.Position = offset
        sw.Write(chunk, 0, chunk.Length)
        ' Closing releases only the stream; the array stays in the session.
        sw.Close()
    End Sub

    <WebMethod(EnableSession:=True)>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function CompleteImportProject(settings As Cybevex.Model.ImportSettings) As Cybevex.Model.ImportResults
        Dim usr As Cybevex.Model.UserSession = ValidateSession()
        ' The buffer, user name and client IP are all captured before the session entry is
        ' removed, because the import and its audit callback run afterwards.
        Dim sourceFile As Byte() = HttpContext.Current.Session.Item("Import")
        Dim userName As String = Cybevex.Controller.UserController.GetUser(usr.UserGuid).Username
        Dim ip As String = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")

        ' Cleanup
        HttpContext.Current.Session.Remove("Import")

        ' The business unit, user and tenant key in the client's settings are overwritten from the
        ' session, so the import always targets the caller's own unit.
        settings.BusinessUnit = usr.BusinessUnitGuid
        settings.UserGuid = usr.UserGuid
        settings.TenantKey = BusinessUnitController.GetTenantKey(usr.BusinessUnitGuid)

        ' The helper receives the raw bytes and a callback. The callback forwards each AuditLog
        ' message and its extra details to the audit logger, tagged with the caller's IP and user
        ' name.
        Return ProjectImportHelper.Import(settings, sourceFile, Sub(auditLog As AuditLog) Talrarix.MvcControllers.AuditLogger.LogAdhocEvent(ip, settings.UserGuid, userName, auditLog.Message, auditLog.ExtraDetails), Resources.Strings.ImportedVersion)
    End Function

#End Region
#End Region
End Class
