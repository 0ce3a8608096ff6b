' Builds an HTML fragment describing one wizard action's outcome and appends it to a StringBuilder
' the caller owns. Failed actions list their matching failure messages, and successful ones list
' each output name and value, with every piece of text HTML-encoded.
Imports System.Text
Imports System.Web.Mvc
Imports Microsoft.Security.Application
Imports Cybevex.Model
Imports Cybevex.Produce.Resources
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports Encoder = Microsoft.Security.Application.Encoder

Partial Public Class WizardController
    Inherits System.Web.Mvc.Controller

    Private Sub AppendActionResult(runAction As QAWizard.Action, actionResults As StringBuilder, wizardMessages As List(Of Message))

        ' An action that has no result adds nothing to the buffer.
        If runAction.Result Is Nothing Then
            Return
        End If

        ' Result types other than Fail and Success add nothing.
        Select Case runAction.Result.Result
            Case ActionResultType.Fail
                'Error failing action
                actionResults.AppendLine("<p>" & Encoder.HtmlEncode(String.Format(Strings.ActionFailed, runAction.ActionModel.Name)))
                For Each m As Message In wizardMessages
                    ' Only failure messages whose action name equals this action's name are
                    ' included, so messages about other actions are skipped.
                    If TypeOf m Is ActionFailedMessage AndAlso CType(m, ActionFailedMessage).ActionName = runAction.ActionModel.Name Then
                        actionResults.AppendLine("<br>" & Encoder.HtmlEncode(m.Description))
                    End If
                Next
                actionResults.AppendLine("</p>")

            Case ActionResultType.Success
                'Success
                actionResults.AppendLine("<p>" & Encoder.HtmlEncode(String.Format(Strings.ActionSucceeded, runAction.ActionModel.Name)))

                For Each output In runAction.Result.Outputs
                    ' Each output goes on its own line break as "name = value", with the value
                    ' converted to text before encoding.
                    actionResults.AppendLine("<br>" & Encoder.HtmlEncode(output.Name) & " = " & Encoder.HtmlEncode(output.Value.ToString()))
                Next

                actionResults.AppendLine("</p>")

        End Select
    End Sub


End Class
