' Searches content items in the caller's business unit using filters bound from the query string,
' and returns only approved items.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ContentItemsController
    Inherits ApiController

    Public Function [Get](<FromUri> searchOptions As ContentItemSearchOptions) As ContentItemCollection
        Dim userGuid As Guid = HttpContext.Current.User.UserGuid

        ' The business unit and user come from the authenticated caller, not from the search
        ' options, and ApprovalState.Approved is fixed here, so a client cannot ask for items in
        ' any other state.
        Return ContentItemController.GetContentItems(BusinessUnitController.GetBusinessUnitForUser(userGuid),
                                                    searchOptions.ContentTypeID,
                                                    searchOptions.Name,
                                                    searchOptions.Description,
                                                    searchOptions.CategoryId,
                                                    searchOptions.FullText,
                                                    ApprovalState.Approved,
                                                    searchOptions.FolderGuid,
                                                    userGuid,
                                                    searchOptions.NoFolder)
    End Function
End Class
