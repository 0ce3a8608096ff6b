' Extends the rich text question view model with a server spell-check flag, the project's styles,
' colour conversion, and a script that adds a field-insertion menu button to the editor. The
' constructor reads the current HTTP request's browser details, so it must run inside a request.
Imports System.Web
Imports Cybevex.Model
Imports Microsoft.Security.Application
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core

Public Class RichTextViewModel
    Inherits RichTextQuestionViewModel

    Public Property ServerSpellCheck As Boolean
    Public Property Styles() As StyleDetail()

    Public Sub New(questionModel As RichTextQuestion)
        MyBase.New(questionModel)
        If (CType(questionModel.QuestionModel, QAWizard.Design.RichTextQuestion).ShowSpellCheck) Then
            Dim c As HttpBrowserCapabilities = HttpContext.Current.Request.Browser
            ' Only IE with a major version below 10 sets the flag. Every other browser, and any
            ' question with spell-check off, leaves it False.
            If (c.Browser = "IE" AndAlso c.MajorVersion < 10) Then
                'IE effectively has a spell-check in v10+ - Don't do a server call
                ServerSpellCheck = True
            End If
        End If

        ' Styles are loaded for the project that owns the question's wizard fragment.
        Styles = Controller.ProjectController.GetStyles(questionModel.WizardFragment.ProjectGuid)
    End Sub

    ''' <summary>
    ''' Takes a packed ARGB integer and returns #RRGGBB, dropping alpha. For example, 0xFF336699
    ''' gives R=0x33, G=0x66, B=0x99, so the result is #336699.
    ''' </summary>
    Public Function ConvertColour(value As Integer) As String
        Dim eventColor As Drawing.Color = Drawing.Color.FromArgb(value)
        Return String.Format("#{0:X2}{1:X2}{2:X2}", eventColor.R, eventColor.G, eventColor.B)
    End Function

    ''' <summary>
    ''' Builds a menubutton script whose menu holds one entry per protected field. Each entry's
    ''' onclick inserts that field's evaluated reference into the editor. Both the name and the
    ''' value pass through JavaScriptEncode, which also supplies the surrounding quotes that the
    ''' script text relies on.
    ''' </summary>
    Public Overrides Function ProtectedFieldsButton() As String
        If Question.RichTextQuestionModel.ShowProtectedFields Then
            Dim buttonScript As String = <![CDATA[editor.addButton('protectedFields', 
                    {
                        type: 'menubutton',
                        text: 'Fields',
                        icon: false,
                        menu: []]>.Value

            For Each protectedField In Question.WizardFragment.WizardModel.ProtectedFields
                buttonScript &=
                    <![CDATA[{
                            text: ]]>.Value & _
                            Encoder.JavaScriptEncode(protectedField.Name) & <![CDATA[,
                            onclick: function() 
                            {
                                editor.insertContent(]]>.Value & _
                                    Encoder.JavaScriptEncode(AnswerExpressionBuilder.EvaluateValidReferences(protectedField.Reference, Question.WizardFragment, Question.LayoutRepeatParent, "", True)) & _
                                <![CDATA[);
                            }
                        },]]>.Value
            Next
            ' Each entry ends with a comma, so the last comma is stripped before the array closes.
            ' With no fields, nothing is removed and the menu stays empty.
            If Question.WizardFragment.WizardModel.ProtectedFields.Count > 0 Then
                buttonScript = buttonScript.Remove(buttonScript.Length - 1)
            End If
            buttonScript &= <![CDATA[]
                });]]>.Value
            Return buttonScript
        End If

        ' An empty string means no button script is emitted when protected fields are hidden.
        Return ""
    End Function
End Class
