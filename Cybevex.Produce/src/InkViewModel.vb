' Ink question view model that prepares the colour picker and the background image. The current
' ink colour becomes hex text, and the picker list is built from the shared colour table with
' localized names sorted by name. A background taken from a question reference is decoded from
' base64, resized if asked, and re-encoded; any failure blanks it.
Imports Cybevex.ViewModel.Core
Imports System.Web.Mvc
Imports SelectListItem = System.Web.Mvc.SelectListItem
Imports Cybevex.Model
Imports System.Linq
Imports Cybevex.QAWizard

Public Class InkViewModel
    Inherits InkQuestionViewModel

    Public Property Colours As List(Of SelectListItem)
    Public Property InkHex As String
    Public Sub New(ByVal questionModel As InkQuestion)
        MyBase.New(questionModel)

        InkHex = Common.Functions.ArgbToHex(questionModel.InkQuestionModel.InkColour)

        ' Each Text comes from the string resources by colour key. An item is Selected when its
        ' ARGB value equals the question's ink colour.
        Colours = (From item In Common.Functions.ColourList()
                           Select New SelectListItem With {.Text = Resources.Strings.ResourceManager.GetString(item.Key),
                               .Value = Common.Functions.ArgbToHex(item.Value),
                               .Selected = questionModel.InkQuestionModel.InkColour = item.Value}).OrderBy(Function(x) x.Text).ToList()

        Dim background As String = questionModel.BackgroundImage
        If DirectCast(DirectCast(questionModel, Question).QuestionModel, QAWizard.Design.InkQuestion).BackgroundSource = Model.BackgroundSource.QuestionReference Then
            Try
                Dim Bytes As Byte() = Convert.FromBase64String(background)
                Using imageStream As New IO.MemoryStream(Bytes)

                    If Not String.IsNullOrEmpty(background) AndAlso questionModel.InkQuestionModel.ResizeBackgroundImage Then
                        Bytes = WizardSupportController.PrepareImage(imageStream, True, questionModel.InkQuestionModel.ImageSettings, False)
                        background = Convert.ToBase64String(Bytes)
                    Else
                        ' Loading the image without resizing checks that the bytes form a readable
                        ' image; a failure goes to the Catch and clears the background.
                        Using image = System.Drawing.Image.FromStream(imageStream)

                        End Using
                    End If
                End Using
            Catch ex As Exception
                ' Bad base64, a failed resize or an unreadable image all end here, leaving an
                ' empty background instead of an exception.
                background = String.Empty
            End Try

            questionModel.Background = background
        ElseIf String.IsNullOrEmpty(questionModel.Background) Then
            questionModel.Background = background
        End If
    End Sub

End Class
