Imports System.Web.Mvc
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model

<Authorize>
Public Class DocumentController
    Inherits System.Web.Mvc.Controller

    <RestrictGuest>
    <DuplicateLoginCheck>
    Function Index() As ActionResult
        Return View(DataBinding.BindDocumentList(UserSettings.UserGuid, ""))
    End Function

    <HttpPost>
    <RestrictGuest>
    <DuplicateLoginCheck>
    <ValidateAntiForgeryToken>
    Function Index(deleteId As Guid()) As ActionResult
        ' Redirects with saved=1 whatever DoDelete did, since it reports no outcome.
        DoDelete(deleteId)

        Return RedirectToAction("Index", New With {.saved = 1})
    End Function

    <RestrictGuest>
    <DuplicateLoginCheck>
    <ValidateAntiForgeryToken>
    Function Delete(deleteId As Guid(), Optional projectGroupId As Guid? = Nothing) As ActionResult
        DoDelete(deleteId)

        ' No group id, or Guid.Empty, goes to Home with the saved flag; otherwise the caller goes
        ' back to the wizard for that group.
        If (IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty) Then
            Return RedirectToAction("Index", "Home", New With {.saved = 1})
        Else
            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

    End Function

    ''' <summary>
    ''' Unlike the answer file version, ids are not matched against a list first. Each one is
    ''' handed, with the current user's Guid, to the back-end delete in array order. A null array
    ''' does nothing.
    ''' </summary>
    Private Sub DoDelete(deleteId As Guid())
        If Not (deleteId Is Nothing) Then
            For Each id In deleteId
                Cybevex.Controller.DocumentController.Delete(UserSettings.UserGuid, id)
            Next
        End If

    End Sub
End Class
