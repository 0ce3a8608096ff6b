' Wraps a tab group for a view, exposing its logging flag, repeat path and the index of the page
' to show. Reading SelectedTabIndex also writes that index back to the group's ActivePage.
Imports Cybevex.Model
Imports Cybevex.QAWizard
Public Class TabGroupViewModel
    Public Property Tab As TabGroup

    Public ReadOnly Property LogInteractions As Boolean
        Get
            Return Tab.WizardFragment.WizardSession.LogInteractions
        End Get
    End Property

    Public ReadOnly Property RepeatPath() As String
        Get
            If Tab.LayoutRepeatParent IsNot Nothing Then
                Return Tab.LayoutRepeatParent.RepeatPath()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Picks the first visible page at or after ActivePage. Failing that, it picks the last visible
    ''' page, and it returns -1 if no page is visible. For example, with pages 0 to 3, ActivePage 2,
    ''' pages 2 and 3 hidden and page 1 visible, the forward pass finds nothing and the backward
    ''' pass yields 1.
    ''' </summary>
    Public ReadOnly Property SelectedTabIndex() As Integer
        Get
            'if displaying as collapsed, don't ever update the active page. Otherwise edits can change the activepage!
            If Not Tab.TabGroupModel.DisplayType = TabGroupDisplayType.Accordion OrElse Not Tab.ActivePage = -1 Then
                Dim lowerPage As Integer = -1
                Dim higherPage As Integer = -1
                For Each p In Tab.TabPages
                    lowerPage += 1
                    If p.IsVisible AndAlso (lowerPage >= Tab.ActivePage Or lowerPage = Tab.TabPages.Count - 1) Then
                        higherPage = lowerPage
                        Exit For
                    End If
                Next

                lowerPage = Tab.TabPages.Count - 1

                While (lowerPage >= 0)
                    If Tab.TabPages(lowerPage).IsVisible AndAlso higherPage = -1 Then higherPage = lowerPage
                    lowerPage -= 1
                End While

                ' The chosen index is stored, so later reads start from the page actually shown.
                Tab.ActivePage = higherPage

                Return higherPage
            Else
                Return -1
            End If
        End Get
    End Property
End Class
