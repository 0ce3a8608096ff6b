Imports System.Web.Mvc
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model

<Authorize>
Public Class AnswerFileController
    Inherits System.Web.Mvc.Controller

    <RestrictGuest>
    <DuplicateLoginCheck>
    Function Index() As ActionResult
        Dim model As New AnswerFileEditViewModel
        ' Lists the current user's answer files, newest run first by RunDateUtc.
        model.AnswerFiles = DataBinding.BindAnswerFileList(UserSettings.UserGuid, "RunDateUtc DESC")
        Return View(model)
    End Function

    <HttpPost>
    <RestrictGuest>
    <DuplicateLoginCheck>
    Function Index(deleteId As Guid()) As ActionResult
        ' A failed delete returns to the list without the saved flag, so the page can tell success
        ' from failure.
        If Not DoDelete(deleteId) Then
            Return RedirectToAction("Index")
        End If

        Return RedirectToAction("Index", New With {.saved = 1})
    End Function

    <HttpPost>
    <RestrictGuest>
    <DuplicateLoginCheck>
    <ValidateAntiForgeryToken>
    Function Delete(deleteId As Guid(), Optional projectGroupId As Guid? = Nothing) As ActionResult
        If Not DoDelete(deleteId) Then
            ' With no group id, or Guid.Empty, the caller goes Home. Otherwise it goes back to the
            ' wizard for that group, and there the saved flag is not added even on success.
            If (IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty) Then
                Return RedirectToAction("Index", "Home")
            Else
                Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
            End If
        Else
            If (IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty) Then
                Return RedirectToAction("Index", "Home", New With {.saved = 1})
            Else
                Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
            End If
        End If

    End Function

    ''' <summary>
    ''' Deletes only ids found in the current user's answer file list, in array order, and stops at
    ''' the first id not found; ids before it stay deleted. Example: for {A, B, C} where B is not in
    ''' the list, A is deleted, the loop exits at B, C is untouched and False is returned. A null or
    ''' empty array also returns False.
    ''' </summary>
    Private Function DoDelete(deleteId As Guid()) As Boolean
        Dim result = False
        If Not (deleteId Is Nothing) Then
            ' The list is read once before any delete, so a repeated id still matches and is
            ' passed to Delete again.
            Dim answerFiles = DataBinding.BindAnswerFileList(UserSettings.UserGuid, "RunDateUtc DESC")
            For Each id In deleteId
                result = False
                For Each answerFile In answerFiles
                    If answerFile.AnswerFileGuid = id Then
                        result = True
                        Exit For
                    End If
                Next
                If result = False Then
                    Exit For
                End If
                Cybevex.Controller.AnswerFileController.Delete(id)
            Next
        End If
        Return result
    End Function

End Class
