' Data list question view model that copies the inherited Data items into MVC SelectListItem
' objects for a drop-down and exposes m_DataError as HTML, with "[NEW_LINE]" turned into "<br>".
Imports Cybevex.QAWizard
Imports System.Web.Mvc
Imports SelectListItem = System.Web.Mvc.SelectListItem
Imports Cybevex.ViewModel.Core
Imports System.Linq

Public Class DataListViewModel
    Inherits DataListQuestionViewModel

    Public Property SelectData As List(Of SelectListItem)

    Public Sub New(ByVal questionModel As DatasourceQuestion)
        MyBase.New(questionModel)

        ' Runs after MyBase.New, so it sees Data as the base constructor left it. Later changes to
        ' Data do not reach SelectData.
        SelectData = (From fv In Me.Data
                      Select New SelectListItem With {.Text = fv.Text, .Value = fv.Value, .Selected = fv.Selected}).ToList
    End Sub

    Public ReadOnly Property ErrorMessage() As String
        Get
            If Not String.IsNullOrEmpty(m_DataError) Then
                Return m_DataError.Replace("[NEW_LINE]", "<br>")
            Else
                Return ""
            End If
        End Get
    End Property
End Class
