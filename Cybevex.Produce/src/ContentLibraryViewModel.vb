' Drives a content library question's search. The constructor reads the search term from the
' posted form. Only when the posted action targets this exact question instance does it query
' content items under the question's type and folder restrictions and map them to
' ContentItemViewModel entries. GetSearchResults runs the same query using the stored business
' unit and term.
Imports System.Web
Imports Talrarix.MvcControllers
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core

Public Class ContentLibraryViewModel
    Inherits ContentLibraryQuestionViewModel

    Public Sub New(questionModel As ContentLibraryQuestion)
        MyBase.New(questionModel)

        BusinessUnit = UserSettings.BusinessUnit
        ' The term is read on every construction, whether or not a search was requested.
        SearchTerm = HttpContext.Current.Request.Form(ControlHtmlHelper.IdFor(questionModel, Nothing) + "_txtSearch")
        ' Matching the instance id, question GUID and RepeatPath keeps a search button in one
        ' repeated question from triggering searches in the others.
        If HttpContext.Current.Request.Form("custAction") = "search" + questionModel.WizardFragment.InstanceId.ToString() + questionModel.QuestionGuid.ToString() + RepeatPath Then
            Dim items = Controller.ContentItemController.GetContentItemsSearch(
                UserSettings.BusinessUnit, SearchTerm,
                CType(questionModel.QuestionModel, QAWizard.Design.ContentLibraryQuestion).ContentTypeRestriction,
                CType(questionModel.QuestionModel, QAWizard.Design.ContentLibraryQuestion).ContentFolderRestriction)
            ShowResults = True
            SearchResults = items.Select(Function(item) New ContentItemViewModel() With {.Id = item.ContentItemGuid, .Name = item.Name, .Description = item.Description, .TypeId = item.ContentTypeId}).ToList()
            HasSearchResults = SearchResults.Count > 0
        Else
            ' Callers can rely on a non-null list even when no search ran.
            SearchResults = New List(Of ContentItemViewModel)
        End If
    End Sub

    Public Property BusinessUnit As Guid
    Public Property SearchResults As List(Of ContentItemViewModel)

    ''' <summary>
    ''' The library items matching SearchTerm within the question's type and folder restrictions.
    ''' </summary>
    Protected Overrides Function GetSearchResults() As List(Of ContentItemViewModel)
        Dim libraryQuestion = CType(Question.QuestionModel, QAWizard.Design.ContentLibraryQuestion)
        Return Controller.ContentItemController.GetContentItemsSearch(BusinessUnit, SearchTerm, libraryQuestion.ContentTypeRestriction, libraryQuestion.ContentFolderRestriction).
            Select(Function(item) New ContentItemViewModel() With {.Id = item.ContentItemGuid, .Name = item.Name, .Description = item.Description, .TypeId = item.ContentTypeId}).ToList()
    End Function

    ''' <summary>
    ''' Content library questions here show no inline image data.
    ''' </summary>
    Public Overrides ReadOnly Property ImageDataUri As String
        Get
            ' Reading this property always throws NotSupportedException.
            Throw New NotSupportedException()
        End Get
    End Property
End Class
