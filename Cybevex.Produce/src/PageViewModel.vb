' Page view model that passes the wizard session, page number and finish text to the shared base,
' along with guest and temporary-user flags. It adds flags and text for save messages,
' reassignment, task completion, scrolling and the page list.
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports System.Web.Mvc
Imports Cybevex.ViewModel.Core

Public Class PageViewModel
    Inherits ViewModel.Core.PageViewModel

    Public Sub New(wizard As WizardSession,
                   pageNumber As Integer,
                   defaultFinishText As String)
        ' Both user flags are read from UserSettings once, when the model is built.
        MyBase.New(wizard, pageNumber, defaultFinishText, Talrarix.MvcControllers.UserSettings.IsGuest, Talrarix.MvcControllers.UserSettings.IsTemporaryUser)
    End Sub

    Public Property ShowProviderSave As Boolean
    Public Property ShowSavedMessage As Boolean
    Public Property ShowTempUserSavedMessage As Boolean
    Public Property ShowTaskCompletedMessage As Boolean
    Public Property HasReassigned As Boolean
    Public Property ScrollToTop As Boolean
    Public Property HasValidationChanged As Boolean
    Public Property PageListJson As String
    Public Property StateProviderCustomUI As String


End Class
