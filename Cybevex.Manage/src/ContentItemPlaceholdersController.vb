' Returns placeholder lists for a batch of content items and indexes any item that has none stored
' yet. A stored list is used as it is. Otherwise the document bytes are fetched from the library
' service and parsed, and the list is saved with the item marked as indexed, so a later call reads
' the stored list. Results follow the order of the posted ids, with one entry per id, duplicates
' included.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ContentItemPlaceholdersController
    Inherits ApiController

    Public Function Post(<FromBody()> contentItems As List(Of Guid)) As List(Of ContentPlaceholderResult)
        Dim businessUnitId = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)

        Dim result As New List(Of ContentPlaceholderResult)
        ' Created only when the first unstored item is met, then reused for the rest of the batch.
        Dim inspector As DocumentInfo.Inspector = Nothing

        For Each ciGuid As Guid In contentItems
            Dim placeholders = ContentItemController.GetContentItemPlaceholders(ciGuid)

            ' Nothing, as opposed to an empty list, is what sends an item through reading and
            ' indexing.
            If placeholders Is Nothing Then
                Try
                    Dim ci = ContentItemController.GetContentItem(ciGuid, True)
                    placeholders = New List(Of PlaceholderReference)

                    If ci IsNot Nothing Then
                        Dim dataBytes As Byte() = Library.LibraryService.GetData(ci.ProviderName, ci.ContentItemGuid.ToString(), ci.ReferenceId, Date.MaxValue)

                        If inspector Is Nothing Then inspector = New DocumentInfo.Inspector()
                        placeholders = inspector.GetDocPlaceholderList(dataBytes)

                        ci.IsIndexed = True
                        ContentItemController.Update(ci)
                        ContentItemController.UpdatePlaceholders(ciGuid, placeholders)
                    End If

                Catch
                    Throw
                End Try
            End If

            ' A failure above is passed on to the caller, so placeholders here is the stored
            ' list, the read list, or the empty list of an item that was not found.
            result.Add(New ContentPlaceholderResult With {.ContentItemGuid = ciGuid, .Placeholders = placeholders})
        Next

        Return result
    End Function
End Class
