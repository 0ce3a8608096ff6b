Imports System.Web.Http
Imports System.Linq
Imports System.Net.Http
Imports Cybevex.Controller
Imports Cybevex.Model.Extensions

''' <summary>
''' Every action here runs only after TokenAuthorize accepts the Authorization-Token header; it
''' answers 400 for a missing or non-Guid token and 403 for a session without a user or with a
''' disabled user.
''' </summary>
<TokenAuthorize()>
Public Class ContentItemsController
    Inherits ApiController

    ''' <summary>
    ''' Returns only the Approved items of the calling user's business unit, projected onto the API
    ''' ContentItem shape, with ContentTypeId filling ContentType.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of Talrarix.Model.Apis.ContentItem)
        Dim user = UserController.GetUser(System.Web.HttpContext.Current.User.UserGuid())
        Dim contentItems = ContentItemController.GetContentItems(user.BusinessUnitGuid, Model.ApprovalState.Approved)
        Return contentItems.[Select](Function(item) New Talrarix.Model.Apis.ContentItem() With {
        .ContentItemGuid = item.ContentItemGuid,
        .Name = item.Name,
        .Description = item.Description,
        .FolderGuid = item.FolderGuid,
        .ContentType = item.ContentTypeId,
        .Extension = item.Extension
        }).AsQueryable()
    End Function

    <HttpGet>
    <Obsolete("Use GetContentItemBinary")>
    Public Function GetContentItemImage(contentItemGuid As Guid, businessUnitGuid As System.Guid, publishedBy As DateTime) As Byte()
        ' The businessUnitGuid argument is overwritten with the caller's own business unit, so the
        ' value the client sends is ignored.
        businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid())
        Return ContentItemController.GetContentItemBinary(contentItemGuid, businessUnitGuid, publishedBy)
    End Function

    <HttpGet>
    Public Function GetContentItemBinary(contentItemGuid As Guid, publishedBy As DateTime) As Byte()
        ' The business unit is taken from the signed-in user, not from the request, as in the
        ' other item actions.
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid())
        Return ContentItemController.GetContentItemBinary(contentItemGuid, businessUnitGuid, publishedBy)
    End Function

    <HttpGet>
    Public Function GetContentItemText(contentItemGuid As Guid, publishedBy As DateTime) As String
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid())
        Return ContentItemController.GetContentItemText(contentItemGuid, businessUnitGuid, publishedBy)
    End Function

    <HttpGet()>
    Public Function GetDependentContentItems(projectGuid As Guid, version As String) As Collections.Generic.List(Of Talrarix.Model.Apis.ContentItem)
        ' Unlike the other actions, no business unit of the caller is passed here; only the
        ' project guid and version select the items.
        Return ContentItemController.GetDependentContentItems(projectGuid, version)
    End Function
End Class
