' Renders wizard layout nodes into Razor partial views, and builds the HTML ids, validation
' messages and column headers those partials use. RenderNode checks the node's class, and for
' questions also its QuestionTypeID and display settings, to choose a partial and wrap the node in
' a matching view model. The IdFor overloads build an id from a fragment prefix, a kind letter and
' the item's ID or GUID. They then add one suffix per repeat level, taken from the node's own
' repeat parents or from a caller's stack of row indexes. DisplayValidation keeps a per-request
' ViewData flag so only one error claims focus after a validation reload.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Mvc.Html
Imports Cybevex.QAWizard

Public Module ControlHtmlHelper

    <Extension()>
    Public Sub RenderNode(ByVal helper As HtmlHelper, wizardNode As ILayoutNode)
        ' Questions are dispatched on QuestionTypeID, not on runtime class, so each cast below
        ' assumes the type id matches the question's subclass; a mismatch throws
        ' InvalidCastException. A node of none of the classes tested in this chain renders
        ' nothing.
        If TypeOf wizardNode Is Question Then
            Dim wizardQuestion As Question = CType(wizardNode, Question)
            Select Case wizardQuestion.QuestionModel.QuestionTypeID
                Case Design.QuestionType.QuestionTypeEnum.AddressPrompt
                    helper.RenderPartial("~/Views/Wizard/Address.cshtml", New AddressViewModel(CType(wizardNode, AddressQuestion)))
                ' These question types reach a Case with no statements, so RenderNode emits
                ' nothing for them.
                Case Design.QuestionType.QuestionTypeEnum.DataField, Design.QuestionType.QuestionTypeEnum.Image, Design.QuestionType.QuestionTypeEnum.SignOff,
                     Design.QuestionType.QuestionTypeEnum.DataTable, Design.QuestionType.QuestionTypeEnum.ExternalDocument, Design.QuestionType.QuestionTypeEnum.DataList,
                     Design.QuestionType.QuestionTypeEnum.ConstantValue, Design.QuestionType.QuestionTypeEnum.AutoLogic, Design.QuestionType.QuestionTypeEnum.Chart,
                     Design.QuestionType.QuestionTypeEnum.Barcode
                Case Design.QuestionType.QuestionTypeEnum.Datasource
                    ' A troubleshooting-only question renders only as a plain data field, and
                    ' only when the session has troubleshooting on. Other questions
                    ' pick a partial by DisplayType, and display types not listed render
                    ' nothing.
                    If Not wizardQuestion.OnlyVisibleForTroubleshooting Then
                        If wizardQuestion.QuestionModel.DisplayType = Model.QuestionDisplayType.Search Then
                            helper.RenderPartial("~/Views/Wizard/DataField.cshtml", New DataFieldViewModel(CType(wizardNode, DatasourceQuestion)))
                        ElseIf wizardQuestion.QuestionModel.DisplayType = Model.QuestionDisplayType.Dropdown OrElse wizardQuestion.QuestionModel.DisplayType = Model.QuestionDisplayType.List Then
                            helper.RenderPartial("~/Views/Wizard/DataList.cshtml", New DataListViewModel(CType(wizardNode, DatasourceQuestion)))
                        ElseIf wizardQuestion.QuestionModel.DisplayType = Model.QuestionDisplayType.DataGrid Then
                            helper.RenderPartial("~/Views/Wizard/DataGrid.cshtml", New DataGridViewModel(CType(wizardNode, DatasourceQuestion)))
                        ElseIf wizardQuestion.QuestionModel.DisplayType = Model.QuestionDisplayType.Popup Then
                            helper.RenderPartial("~/Views/Wizard/DataPopup.cshtml", New DataPopupViewModel(CType(wizardNode, DatasourceQuestion)))
                        ElseIf wizardQuestion.QuestionModel.DisplayType = Model.QuestionDisplayType.AutoComplete Then
                            helper.RenderPartial("~/Views/Wizard/DataAutoComplete.cshtml", New DataAutoCompleteViewModel(CType(wizardNode, DatasourceQuestion)))
                        End If
                    ElseIf wizardQuestion.WizardFragment.WizardSession.Troubleshooting.HasTroubleshooting Then
                        helper.RenderPartial("~/Views/Wizard/DataField.cshtml", New DataFieldViewModel(CType(wizardNode, DatasourceQuestion)))
                    End If
                Case Design.QuestionType.QuestionTypeEnum.GroupLogic
                    ' Unlike the Datasource branch, group logic always renders. Display types
                    ' other than the three matched fall back to the plain GroupLogic partial, and
                    ' both toggle-button types share one partial.
                    Select Case wizardQuestion.QuestionModel.DisplayType
                        Case Model.QuestionDisplayType.Dropdown
                            helper.RenderPartial("~/Views/Wizard/GroupLogicDropDown.cshtml", New ViewModel.Core.QuestionViewModel(Of GroupLogicQuestion)(CType(wizardNode, GroupLogicQuestion)))
                        Case Model.QuestionDisplayType.LikertScale
                            helper.RenderPartial("~/Views/Wizard/GroupLogicLikert.cshtml", New ViewModel.Core.QuestionViewModel(Of GroupLogicQuestion)(CType(wizardNode, GroupLogicQuestion)))
                        Case Model.QuestionDisplayType.MultiChoiceToggleButton, Model.QuestionDisplayType.MultiSelectToggleButton
                            helper.RenderPartial("~/Views/Wizard/GroupLogicToggleButton.cshtml", New ViewModel.Core.QuestionViewModel(Of GroupLogicQuestion)(CType(wizardNode, GroupLogicQuestion)))
                        Case Else
                            helper.RenderPartial("~/Views/Wizard/GroupLogic.cshtml", New ViewModel.Core.QuestionViewModel(Of GroupLogicQuestion)(CType(wizardNode, GroupLogicQuestion)))
                    End Select
                Case Design.QuestionType.QuestionTypeEnum.SimpleLogic
                    helper.RenderPartial("~/Views/Wizard/SimpleLogic.cshtml", New ViewModel.Core.QuestionViewModel(Of SimpleLogicQuestion)(CType(wizardNode, SimpleLogicQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.UserPrompt
                    ' Prompts validated as dates get their own partial and view model; every other
                    ' ValidationType uses the general prompt view.
                    If CType(wizardNode, UserPromptQuestion).UserPromptQuestionModel.ValidationType = Model.ValidationType.DateType Then
                        helper.RenderPartial("~/Views/Wizard/UserPromptDate.cshtml", New UserPromptDateViewModel(CType(wizardNode, UserPromptQuestion)))
                    Else
                        helper.RenderPartial("~/Views/Wizard/UserPrompt.cshtml", New UserPromptViewModel(CType(wizardNode, UserPromptQuestion)))
                    End If
                Case Design.QuestionType.QuestionTypeEnum.Label
                    helper.RenderPartial("~/Views/Wizard/Label.cshtml", New ViewModel.Core.QuestionViewModel(Of LabelQuestion)(CType(wizardNode, LabelQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.ContentLibrary
                    helper.RenderPartial("~/Views/Wizard/ContentLibrary.cshtml", New ContentLibraryViewModel(CType(wizardNode, ContentLibraryQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.RichText
                    helper.RenderPartial("~/Views/Wizard/RichText.cshtml", New RichTextViewModel(CType(wizardNode, RichTextQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Ink
                    helper.RenderPartial("~/Views/Wizard/Ink.cshtml", New InkViewModel(CType(wizardNode, InkQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Validator
                    helper.RenderPartial("~/Views/Wizard/Validation.cshtml", New ValidationViewModel(CType(wizardNode, ValidationQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Custom
                    helper.RenderPartial("~/Views/Wizard/Custom.cshtml", New ViewModel.Core.CustomQuestionViewModel(CType(wizardNode, CustomQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Geolocation
                    helper.RenderPartial("~/Views/Wizard/Geolocation.cshtml", New ViewModel.Core.GeolocationQuestionViewModel(CType(wizardNode, GeolocationQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Numeric
                    helper.RenderPartial("~/Views/Wizard/Numeric.cshtml", New ViewModel.Core.NumericQuestionViewModel(CType(wizardNode, NumericQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Button
                    helper.RenderPartial("~/Views/Wizard/Button.cshtml", New ViewModel.Core.ButtonQuestionViewModel(CType(wizardNode, ButtonQuestion)))
                Case Design.QuestionType.QuestionTypeEnum.Variable
                    helper.RenderPartial("~/Views/Wizard/Variable.cshtml", New ViewModel.Core.QuestionViewModel(Of VariableQuestion)(CType(wizardNode, VariableQuestion)))
            End Select
        ElseIf TypeOf wizardNode Is Section Then
            Dim sectionNode As Section = CType(wizardNode, Section)
            ' Repeated sections get a view model. A plain section, like a tab page or sub-fragment
            ' node, passes the node itself as the partial's model.
            If sectionNode.SectionModel.IsRepeated Then
                helper.RenderPartial("~/Views/Wizard/SectionRepeating.cshtml", New SectionRepeatingViewModel(CType(wizardNode, Section)))
            Else
                helper.RenderPartial("~/Views/Wizard/Section.cshtml", wizardNode)
            End If
        ElseIf TypeOf wizardNode Is TabGroup Then
            ' Only the Accordion display type changes the partial; any other TabGroupDisplayType
            ' uses the standard tab view with the same view model.
            If CType(wizardNode, TabGroup).TabGroupModel.DisplayType = Model.TabGroupDisplayType.Accordion Then
                helper.RenderPartial("~/Views/Wizard/AccordionTabGroup.cshtml", New TabGroupViewModel With {.Tab = CType(wizardNode, TabGroup)})
            Else
                helper.RenderPartial("~/Views/Wizard/TabGroup.cshtml", New TabGroupViewModel With {.Tab = CType(wizardNode, TabGroup)})
            End If
        ElseIf TypeOf wizardNode Is TabPage Then
            helper.RenderPartial("~/Views/Wizard/TabPage.cshtml", wizardNode)
        ElseIf TypeOf wizardNode Is SubFragmentNode Then
            helper.RenderPartial("~/Views/Wizard/SubFragmentNode.cshtml", wizardNode)
        End If
    End Sub

    ''' <summary>
    ''' These HtmlHelper overloads pass no stack, so the repeat suffix comes from walking the node's
    ''' own LayoutRepeatParent chain.
    ''' </summary>
    <Extension()>
    Public Function IdFor(ByVal helper As HtmlHelper, currentQuestion As QAWizard.Question) As String
        Return IdFor(currentQuestion, Nothing)
    End Function

    <Extension()>
    Public Function IdFor(ByVal helper As HtmlHelper, ByVal currentAnswer As Answer) As String
        Return IdFor(currentAnswer, Nothing)
    End Function

    <Extension()>
    Public Function IdFor(ByVal helper As HtmlHelper, currentTab As QAWizard.TabGroup) As String
        Return IdFor(currentTab, Nothing)
    End Function

    <Extension()>
    Public Function IdFor(ByVal helper As HtmlHelper, currentSection As QAWizard.Section) As String
        Return IdFor(currentSection, Nothing)
    End Function

    ''' <summary>
    ''' Builds a question's DOM id from "Q" and its ID. When the question lives in a fragment other
    ''' than the session itself, it is prefixed with "F", the fragment instance id with hyphens
    ''' turned to underscores, and "_". A "_n" part is added for each repeat level. For example, ID
    ''' 12 in the session, in row 2 of a repeat nested in row 0 of another, gives "Q12_2_0". Callers
    ''' passing a repeatStack must push outer indexes first. A Stack enumerates newest first, which
    ''' matches the innermost-first walk over LayoutRepeatParent.
    ''' </summary>
    <Extension()>
    Public Function IdFor(currentQuestion As QAWizard.Question, repeatStack As Stack(Of Integer)) As String
        Dim result As String

        ' This is a reference comparison. The session object serves as the root fragment, so only
        ' questions from nested fragments get the "F" prefix.
        If currentQuestion.WizardFragment IsNot currentQuestion.WizardFragment.WizardSession Then
            result = "F" & currentQuestion.WizardFragment.InstanceId.ToString.Replace("-", "_") & "_Q" & currentQuestion.ID.ToString()
        Else
            result = "Q" & currentQuestion.ID.ToString()
        End If
        ' A repeatStack is read only when the node sits inside a repeat; an empty stack then adds
        ' no suffix.
        If currentQuestion.LayoutRepeatParent IsNot Nothing Then
            If repeatStack Is Nothing Then
                result &= AppendRepeat(currentQuestion.LayoutRepeatParent)
            Else
                result &= AppendRepeat(repeatStack)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Answer ids extend the question id. For example, question "Q12_2" with answer 5 gives
    ''' "Q12_2-A5".
    ''' </summary>
    <Extension()>
    Public Function IdFor(ByVal currentAnswer As Answer, repeatStack As Stack(Of Integer)) As String
        Return IdFor(currentAnswer.Question, repeatStack) & "-A" & currentAnswer.ID.ToString()
    End Function

    ''' <summary>
    ''' Tab groups and sections share the "L" letter and are told apart only by their GUIDs. Those
    ''' GUIDs keep their hyphens, unlike the fragment instance id in the prefix.
    ''' </summary>
    <Extension()>
    Public Function IdFor(currentTab As QAWizard.TabGroup, repeatStack As Stack(Of Integer)) As String
        Dim result As String
        If currentTab.WizardFragment IsNot currentTab.WizardFragment.WizardSession Then
            result = "F" & currentTab.WizardFragment.InstanceId.ToString.Replace("-", "_") & "_L" & currentTab.TabGroupModel.TabGroupGuid.ToString()
        Else
            result = "L" & currentTab.TabGroupModel.TabGroupGuid.ToString()
        End If
        If currentTab.LayoutRepeatParent IsNot Nothing Then
            If repeatStack Is Nothing Then
                result &= AppendRepeat(currentTab.LayoutRepeatParent)
            Else
                result &= AppendRepeat(repeatStack)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Uses the same scheme as the tab group id, with the section's SectionGuid.
    ''' </summary>
    <Extension()>
    Public Function IdFor(currentSection As QAWizard.Section, repeatStack As Stack(Of Integer)) As String
        Dim result As String
        If currentSection.WizardFragment IsNot currentSection.WizardFragment.WizardSession Then
            result = "F" & currentSection.WizardFragment.InstanceId.ToString.Replace("-", "_") & "_L" & currentSection.SectionGuid.ToString()
        Else
            result = "L" & currentSection.SectionGuid.ToString()
        End If
        If currentSection.LayoutRepeatParent IsNot Nothing Then
            If repeatStack Is Nothing Then
                result &= AppendRepeat(currentSection.LayoutRepeatParent)
            Else
                result &= AppendRepeat(repeatStack)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Adds "_" and this row's position in its RepeatRows, then recurses through ParentState until
    ''' a collection has none. The innermost index therefore comes first: a row at index 2 whose
    ''' parent row is at index 0 yields "_2_0".
    ''' </summary>
    Private Function AppendRepeat(ByVal repeat As RepeatRow) As String
        Dim result As String
        result = "_" & repeat.RepeatRows.IndexOf(repeat)
        If repeat.RepeatRows.ParentState IsNot Nothing Then
            result &= AppendRepeat(repeat.RepeatRows.ParentState)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Joins each index in the stack's enumeration order, newest push first; an empty stack gives
    ''' an empty string.
    ''' </summary>
    Private Function AppendRepeat(ByVal repeatStack As Stack(Of Integer)) As String
        Dim result As String
        If repeatStack.Count = 0 Then
            result = String.Empty
        Else
            result = String.Empty
            For Each repeatIndex As Integer In repeatStack
                result &= "_" & repeatIndex.ToString
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the raw attempted value for a key, or Nothing when the provider holds no value for
    ''' it, so callers need not check the ValueProviderResult.
    ''' </summary>
    <Extension()>
    Public Function GetString(ByVal provider As System.Web.Mvc.IValueProvider, ByVal key As String) As String
        Dim val As Web.Mvc.ValueProviderResult = provider.GetValue(key)

        If val Is Nothing Then
            Return Nothing
        End If

        Return val.AttemptedValue
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty message, which Razor renders as nothing. Otherwise the
    ''' message is HTML-encoded into a "wrn" span. The span gets the id "error_" plus focusId when
    ''' one is supplied.
    ''' </summary>
    <Extension()>
    Public Function DisplayValidation(ByVal help As HtmlHelper, ByVal value As String, Optional ByVal focusId As String = Nothing) As MvcHtmlString
        If Not String.IsNullOrEmpty(value) Then
            Dim idAttribute As String = ""
            If Not String.IsNullOrEmpty(focusId) Then
                idAttribute = "id=""error_" & HttpUtility.HtmlAttributeEncode(focusId) & """"
            End If
            Dim errorSpan As String = String.Format("<span {1} class=""wrn""> {0}</span>", HttpUtility.HtmlEncode(value), idAttribute)
            If Not String.IsNullOrEmpty(focusId) Then
                ' The focus script is written once per request. Both ViewData keys must be
                ' present, with ValidationReload true and ValidationFocusSet false. The flag is
                ' then set, so later messages in the same view leave the first-rendered error as
                ' the focused control.
                If help.ViewContext.Controller.ViewData.ContainsKey("ValidationReload") AndAlso CType(help.ViewContext.Controller.ViewData("ValidationReload"), Boolean) AndAlso help.ViewContext.Controller.ViewData.ContainsKey("ValidationFocusSet") AndAlso CType(help.ViewContext.Controller.ViewData("ValidationFocusSet"), Boolean) = False Then
                    help.ViewContext.Controller.ViewData("ValidationFocusSet") = True
                    errorSpan &= "<script type=""text/javascript"">wiz.lastFocusedControlId='" & HttpUtility.JavaScriptStringEncode(focusId) & "';</script>"
                End If
            End If
            Return New MvcHtmlString(errorSpan)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Renders one header cell of a column layout as a div. A column with width 0 and no title
    ''' still yields an empty table-cell div, so the header row keeps its cells aligned. With
    ''' inlineHeader set, it yields an empty string instead. A positive width becomes a style: 120
    ''' with WidthType Pixel gives "width: 120px", and 25 with any other WidthType gives "width:
    ''' 25%". Zero or negative widths add no style.
    ''' </summary>
    <Extension()>
    Public Function RenderColumnHeader(ByVal helper As HtmlHelper, ByVal col As ColumnHeading, path As String, ByVal logGuid As Guid, ByVal inlineHeader As Boolean) As MvcHtmlString
        Dim column As QAWizard.Design.Column = col.ColumnModel
        If column.Width = 0 AndAlso String.IsNullOrEmpty(column.Title) Then
            If inlineHeader Then
                Return New MvcHtmlString("")
            Else
                Return New MvcHtmlString("<div class=""l-cell l-cell-header lccell"" style=""display:table-cell""></div>")
            End If
        End If

        Dim result As String
        result = "<div class=""l-cell lccell" & If(inlineHeader, " l-cell-header-inline""", " l-cell-header""")
        If column.Width > 0 Then
            result &= " style=""width: " & column.Width.ToString() & If(column.WidthType = QAWizard.Design.WidthType.Pixel, "px", "%") & """>"
        Else
            result &= ">"
        End If

        If Not String.IsNullOrEmpty(column.Title) Then
            ' The title goes through HtmlParsing.Sanitize rather than plain encoding. The help
            ' link is added only when HelpText is non-empty, and its data-path, data-objectid and
            ' data-log attributes carry the path, the column GUID and the log GUID.
            Dim title As String = "<h3 class=""lch"">" & HtmlParsing.Sanitize(column.Title)
            If column.HelpText <> "" Then
                Dim urlhelper As New System.Web.Mvc.UrlHelper(helper.ViewContext.RequestContext)
                title &= " <a href=""#void"" data-path=""" & path & """ data-objectid=""" & col.ColumnModel.ColumnGuid.ToString & """ data-log=""" & logGuid.ToString & """ class=""helpIcon help-object"" title=""" & Resources.Strings.ClickForHelp & """><span class=""sr-only"">" & Resources.Strings.Help & "</span></a>"
            End If
            title &= "</h3>"
            result &= title
        End If
        result &= "</div>"

        Return New MvcHtmlString(result)
    End Function

    ''' <summary>
    ''' Table-cell form of RenderColumnHeader for repeating layouts. It follows the same width and
    ''' title rules, but an empty column always yields an empty td, and the style is written as
    ''' "width:120px" with no space.
    ''' </summary>
    <Extension()>
    Public Function RenderColumnHeaderRepeat(ByVal helper As HtmlHelper, ByVal col As ColumnHeading, path As String, ByVal logGuid As Guid) As MvcHtmlString
        Dim column As QAWizard.Design.Column = col.ColumnModel
        If column.Width = 0 AndAlso String.IsNullOrEmpty(column.Title) Then
            Return New MvcHtmlString("<td class=""lccell""></td>")
        End If

        Dim result As String
        result = "<td class=""lccell"""
        If column.Width > 0 Then
            result &= " style=""width:" & column.Width.ToString() & If(column.WidthType = QAWizard.Design.WidthType.Pixel, "px", "%") & """>"
        Else
            result &= ">"
        End If
        If Not String.IsNullOrEmpty(column.Title) Then
            Dim title As String = "<h3 class=""lch"">" & HtmlParsing.Sanitize(column.Title)
            If column.HelpText <> "" Then
                Dim urlhelper As New System.Web.Mvc.UrlHelper(helper.ViewContext.RequestContext)
                title &= " <a href=""#void"" data-path=""" & path & """ data-objectid=""" & col.ColumnModel.ColumnGuid.ToString & """ data-log=""" & logGuid.ToString & """ class=""helpIcon help-object"" title=""" & Resources.Strings.ClickForHelp & """><span class=""sr-only"">" & Resources.Strings.Help & "</span></a>"
            End If
            title &= "</h3>"
            result &= title
        End If
        result &= "</td>"

        Return New MvcHtmlString(result)
    End Function
End Module
