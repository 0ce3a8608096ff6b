' Rebuilds a wizard session from a posted ASP.NET MVC form as a custom model binder, and returns
' that same session object as the model. BindModel finds the session by a hidden id, then sets the
' current page and repeat from hidden fields. At one position past the last page it records the
' closing choices: answer-file options, or the next workflow step. Otherwise GetEditableItems
' first maps which nodes of the current page row may be bound, including per-row maps for repeated
' sections. The BindNode overloads then walk the same tree, keeping a stack of repeat indices so
' each question's field id matches the one ControlHtmlHelper.IdFor gives. When ValidateWizard is
' set, validation failures go into ModelState under those same ids.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Threading
Imports System.Web.Mvc
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Library
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Talrarix.MvcControllers

''' <summary>
''' Model binder whose only state is the ValidateWizard switch; everything else lives in the
''' WizardSession it mutates and returns.
''' </summary>
Public Class WizardBinder
    Implements IModelBinder

    ''' <summary>
    ''' When True, most question overloads call Validate(True) after binding and add
    ''' LastValidationMessage to ModelState. The simple logic, datasource, content library and
    ''' button overloads never check it, and the group logic overload checks it only when its change
    ''' flag allows binding.
    ''' </summary>
    Public Property ValidateWizard As Boolean = False

    ''' <summary>
    ''' Returns the WizardSession found for the posted id, or Nothing when none matches, in which
    ''' case no form values are read. Only bindingContext is null-checked; controllerContext is used
    ''' directly for the session lookup.
    ''' </summary>
    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel
        If bindingContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(bindingContext))
        End If

        Dim absolutePagePosition As Integer
        Dim page As Page
        Dim wizard As WizardSession
        Dim editableItems As New Dictionary(Of ILayoutNode, Object)

        ' The posted hidLogGuid value selects which wizard session stored in the HTTP session gets
        ' bound.
        wizard = General.GetWizardSession(controllerContext.HttpContext.Session, ControlHtmlHelper.GetString(bindingContext.ValueProvider, "hidLogGuid"))

        If wizard Is Nothing Then Return Nothing

        ' A posted hidCurrentPage overrides the session's page index. hidCurrentRepeat must then
        ' also be posted as an integer, because Integer.Parse throws on a missing or non-numeric
        ' value.
        Dim strCurPage As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "hidCurrentPage")
        If Not String.IsNullOrEmpty(strCurPage) Then
            absolutePagePosition = Integer.Parse(strCurPage)
            wizard.CurrentPageIndex = absolutePagePosition
            wizard.CurrentPageRepeatIndex = Integer.Parse(ControlHtmlHelper.GetString(bindingContext.ValueProvider, "hidCurrentRepeat"))
        Else
            ' With no page posted, the binder continues from the page index already held by the
            ' session, and the repeat index is left as it was.
            absolutePagePosition = wizard.CurrentPageIndex
        End If

        ' Valid positions run from 0 to Pages.Count. Example: with 3 pages, positions 0 to 2 bind
        ' page questions, and position 3 binds the final document step.
        If absolutePagePosition = wizard.Pages.Count Then
            ' Document generation
            If (Not wizard.Workflow.WorkflowModel.HasWorkflow OrElse wizard.Workflow.IsNextStateFinish()) Then
                ' With no workflow, or when the workflow's next state is the finish state, only
                ' the merge, document name and save-answers choices are read.
                BindAnswerFile(bindingContext, wizard)
            Else
                ' Otherwise the form carries the user's choice of next state, assignee and comment
                ' for the workflow transition.
                BindWorkflowStep(bindingContext, wizard)
            End If

        Else
            ' The position indexes Pages directly, and the current repeat index picks which row of
            ' that page is bound.
            page = wizard.Pages(absolutePagePosition)

            ' Get the top level items that are editable (i.e. Questions
            ' and Blocks that only contain questions or more blocks which
            ' only contains questions)
            GetEditableItems(bindingContext, page.Rows(wizard.CurrentPageRepeatIndex).Children.Where(Function(n) n.IsEditable), editableItems)

            ' The stack holds repeat indices from outermost to innermost, and IdFor reads it to
            ' build each field id. For a repeated page, the page's own repeat index sits at the
            ' bottom, under any indices pushed by repeated sections.
            Dim repeatStack As New Stack(Of Integer)
            ' If the current node is a repeated element, push the index
            ' onto the repeat stack before binding children
            If page.PageModel.IsRepeated Then
                repeatStack.Push(wizard.CurrentPageRepeatIndex)
            End If
            ' Every child of the row is visited, but only nodes put into editableItems above are
            ' bound, so non-editable nodes and inactive tab pages are skipped.
            For Each node As ILayoutNode In page.Rows(wizard.CurrentPageRepeatIndex).Children
                If editableItems.ContainsKey(node) Then
                    BindNode(bindingContext, node, editableItems, repeatStack, controllerContext)
                End If
            Next
            ' Document names are rebuilt only when the session already has a names dictionary. The
            ' rebuild runs after all questions on the page are bound, so it sees the new answers.
            If wizard.DocumentUserEnteredNames IsNot Nothing Then
                wizard.DocumentUserEnteredNames = wizard.DocumentDisplayNamesChangeable()
            End If
        End If

        Return wizard
    End Function

    ''' <summary>
    ''' Reads the final-step choices: whether to merge into one document, a user-entered name per
    ''' document, and whether to save an answer file.
    ''' </summary>
    Private Sub BindAnswerFile(bindingContext As System.Web.Mvc.ModelBindingContext, wizard As WizardSession)
        ' Only the exact string "True" turns merging on; a missing field or any other value turns
        ' it off.
        wizard.MergeToSingleDoc = (ControlHtmlHelper.GetString(bindingContext.ValueProvider, "MergeTo") = "True")

        Dim names = wizard.DocumentUserEnteredNames

        If names IsNot Nothing Then
            ' Keys are copied to an array first, because assigning through the indexer while
            ' enumerating Keys would invalidate the enumerator.
            For Each key In names.Keys.ToArray()
                ' Each document's form field is named by its key's string form. Whatever GetString
                ' returns is stored, even for a missing field.
                names(key) = ControlHtmlHelper.GetString(bindingContext.ValueProvider, key.ToString)
            Next

        End If
        wizard.DocumentUserEnteredNames = names

        ' Only the exact value "Yes" enables saving. Any other answer clears the flag and leaves
        ' SaveAnswerFileName as it was.
        If ControlHtmlHelper.GetString(bindingContext.ValueProvider, "rdoSaveAnswers") = "Yes" Then
            wizard.IsSavingAnswerFile = True
            wizard.SaveAnswerFileName = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "txtAnswerDescription")
        Else
            wizard.IsSavingAnswerFile = False
        End If
    End Sub

    ''' <summary>
    ''' Records the next workflow state, the comment, and the assigned user and group from the final
    ''' page's form. All three selections are reset on every post, so values absent from the form
    ''' become Nothing or Guid.Empty.
    ''' </summary>
    Private Sub BindWorkflowStep(bindingContext As System.Web.Mvc.ModelBindingContext, wizard As WizardSession)

        Dim nextStateId = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "nextStateId")
        Dim selectedUser = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "selectedUser")
        Dim selectedGroup = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "selectedGroup")
        Dim selectedGroupKeyfieldBased = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "questionReferenceGroup")
        Dim selectedUserKeyfieldBased = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "questionReferenceUser")
        Dim comments = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "comments")

        ' The comment is stored first so the transition settings below can still discard it.
        wizard.Workflow.Comment = comments

        ' An empty nextStateId clears the chosen state, and the comment and default comment stay
        ' as set.
        If String.IsNullOrEmpty(nextStateId) Then
            wizard.Workflow.NextSelectedState = Nothing
        Else
            ' nextStateId must be a Guid string that names one of the workflow's states, and a
            ' transition from the current state to it must exist. Both Find results are
            ' dereferenced without a check.
            wizard.Workflow.NextSelectedState = wizard.Workflow.States.Find(Function(s) s.Id = New Guid(nextStateId))
            Dim stateTransition = wizard.Workflow.CurrentState.Transitions.Find(Function(s)
                                                                                    Return s.StateId = wizard.Workflow.NextSelectedState.Id
                                                                                End Function)
            ' The transition's default comment is passed through
            ' AnswerExpressionBuilder.EvaluateValidReferences with this wizard before being
            ' stored.
            wizard.Workflow.DefaultComment = AnswerExpressionBuilder.EvaluateValidReferences(stateTransition.StateTransitionModel.DefaultComment, wizard, Nothing, False)

            ' When the chosen transition does not show a comment box, any posted comment is
            ' dropped.
            If Not stateTransition.StateTransitionModel.ShowComment Then wizard.Workflow.Comment = Nothing
        End If

        ' A directly selected user wins over the user referenced by a question. Example:
        ' selectedUser is empty and questionReferenceUser holds a Guid, so that Guid is used. If
        ' both are empty the result is Guid.Empty.
        Dim userToUse As String = String.Empty
        If Not String.IsNullOrEmpty(selectedUser) Then
            userToUse = selectedUser
        ElseIf Not String.IsNullOrEmpty(selectedUserKeyfieldBased) Then
            userToUse = selectedUserKeyfieldBased
        End If
        If String.IsNullOrEmpty(userToUse) Then
            wizard.Workflow.NextSelectedUser = Guid.Empty
        Else
            wizard.Workflow.NextSelectedUser = New Guid(userToUse)
        End If

        ' Groups follow the same rule as users: the direct choice first, then the
        ' question-referenced one, then Guid.Empty. Any non-empty value must parse as a Guid, or
        ' New Guid throws.
        Dim groupToUse As String = String.Empty
        If Not String.IsNullOrEmpty(selectedGroup) Then
            groupToUse = selectedGroup
        ElseIf Not String.IsNullOrEmpty(selectedGroupKeyfieldBased) Then
            groupToUse = selectedGroupKeyfieldBased
        End If
        If String.IsNullOrEmpty(groupToUse) Then
            wizard.Workflow.NextSelectedGroup = Guid.Empty
        Else
            wizard.Workflow.NextSelectedGroup = New Guid(groupToUse)
        End If

    End Sub

    ''' <summary>
    ''' Dispatches one node by runtime type. Only repeated sections carry a row map in
    ''' editableItems, so they must take the Section overload. Tab groups get their own overload.
    ''' Any other container, including a non-repeated section, recurses over its children with the
    ''' same map, and leaf questions go to the typed overloads.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As ILayoutNode, editableItems As Dictionary(Of ILayoutNode, Object), repeatStack As Stack(Of Integer), controllerContext As ControllerContext)
        ' Section logic
        If TypeOf item Is Section AndAlso DirectCast(item, Section).SectionModel.IsRepeated Then
            ' Bind a repeating section
            BindNode(bindingContext, DirectCast(item, Section), editableItems, repeatStack, controllerContext)
        ElseIf TypeOf item Is TabGroup Then
            BindNode(bindingContext, DirectCast(item, TabGroup), editableItems, repeatStack, controllerContext)
        ElseIf TypeOf item Is IContainer Then
            For Each node As ILayoutNode In DirectCast(item, IContainer).Children
                If editableItems.ContainsKey(node) Then
                    BindNode(bindingContext, node, editableItems, repeatStack, controllerContext)
                End If
            Next
        Else
            ' Select Case True runs the first Case whose TypeOf test is True, so the case order
            ' decides the overload for a type matching more than one test. A question type not
            ' listed is silently left unbound.
            Select Case True
                Case TypeOf item Is AddressQuestion
                    BindNode(bindingContext, DirectCast(item, AddressQuestion), repeatStack)
                Case TypeOf item Is DatasourceQuestion
                    BindNode(bindingContext, DirectCast(item, DatasourceQuestion), repeatStack)
                Case TypeOf item Is ContentLibraryQuestion
                    BindNode(bindingContext, DirectCast(item, ContentLibraryQuestion), repeatStack)
                Case TypeOf item Is GroupLogicQuestion
                    BindNode(bindingContext, DirectCast(item, GroupLogicQuestion), repeatStack)
                Case TypeOf item Is InkQuestion
                    BindNode(bindingContext, DirectCast(item, InkQuestion), repeatStack)
                Case TypeOf item Is RichTextQuestion
                    BindNode(bindingContext, DirectCast(item, RichTextQuestion), repeatStack)
                Case TypeOf item Is SimpleLogicQuestion
                    BindNode(bindingContext, DirectCast(item, SimpleLogicQuestion), repeatStack)
                Case TypeOf item Is UserPromptQuestion
                    BindNode(bindingContext, DirectCast(item, UserPromptQuestion), repeatStack)
                Case TypeOf item Is ValidationQuestion
                    BindNode(bindingContext, DirectCast(item, ValidationQuestion), repeatStack)
                Case TypeOf item Is CustomQuestion
                    ' Only custom questions need the controller context, because they scan the raw
                    ' Request.Form keys.
                    BindNode(bindingContext, DirectCast(item, CustomQuestion), repeatStack, controllerContext)
                Case TypeOf item Is GeolocationQuestion
                    BindNode(bindingContext, DirectCast(item, GeolocationQuestion), repeatStack)
                Case TypeOf item Is NumericQuestion
                    BindNode(bindingContext, DirectCast(item, NumericQuestion), repeatStack)
                Case TypeOf item Is ButtonQuestion
                    BindNode(bindingContext, DirectCast(item, ButtonQuestion), repeatStack)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' editableItems(item) here is the Dictionary(Of RepeatRow, PreviousRepeatStructure) stored by
    ''' GetEditableItems. The DirectCast would fail for the Nothing entries other nodes carry, which
    ''' is why only repeated sections are routed here.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As Section, editableItems As Dictionary(Of ILayoutNode, Object), repeatStack As Stack(Of Integer), controllerContext As ControllerContext)
        ' Construct a dictionary with the items that should be bound for each
        ' row
        Dim rowStack As Dictionary(Of RepeatRow, PreviousRepeatStructure) = DirectCast(editableItems(item), Dictionary(Of RepeatRow, PreviousRepeatStructure))

        ' Bind each row with their appropriate children
        For i As Integer = 0 To item.Rows.Count - 1
            ' Rows missing from the map built for this request are skipped entirely.
            If rowStack.ContainsKey(item.Rows(i)) Then
                Dim rowStructure As PreviousRepeatStructure = rowStack(item.Rows(i))

                ' The row's recorded index is pushed while its children bind and popped
                ' afterwards, so siblings and later nodes see the outer stack unchanged. Example:
                ' on page repeat 1, row 2 of this section binds with stack [2, 1] (top first), and
                ' the stack returns to [1].
                repeatStack.Push(rowStructure.Index)
                For Each node As ILayoutNode In item.Rows(i).Children
                    If rowStructure.Children.ContainsKey(node) Then
                        ' The row's own child map replaces editableItems, so nested containers and
                        ' sections look up their entries in that row's map.
                        BindNode(bindingContext, node, rowStructure.Children, repeatStack, controllerContext)
                    End If
                Next
                repeatStack.Pop()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inactive tab pages were never added to the map, so this loop binds only the active page's
    ''' children.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As TabGroup, editableItems As Dictionary(Of ILayoutNode, Object), repeatStack As Stack(Of Integer), controllerContext As ControllerContext)
        ' Bind the children that have been marked as editable

        For Each node As ILayoutNode In item.Children
            If editableItems.ContainsKey(node) Then
                BindNode(bindingContext, node, editableItems, repeatStack, controllerContext)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every address field is read from a form field named by the question id plus a fixed suffix
    ''' such as _FirstName or _StreetPostCode.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As AddressQuestion, repeatStack As Stack(Of Integer))
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)

        ' All fields of the selected address are overwritten from the form on every post; missing
        ' fields take whatever GetString returns.
        Dim addr As AddressBookItem = item.SelectedAddress
        addr.Prefix = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_Prefix")
        addr.FirstName = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_FirstName")
        addr.LastName = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_LastName")
        ' FullName joins Prefix, FirstName and LastName with single spaces, and only the outer
        ' spaces are trimmed. Example: "", "Ann", "Lee" gives "Ann Lee", while "Dr", "", "Lee"
        ' gives "Dr  Lee".
        addr.FullName = addr.Prefix & " " & addr.FirstName & " " & addr.LastName
        addr.FullName = addr.FullName.Trim()
        addr.Title = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_Title")
        addr.Organisation = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_Organisation")
        addr.PhoneNumber = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PhoneNumber")
        addr.FaxNumber = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_FaxNumber")
        addr.EmailAddress = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_EmailAddress")

        addr.StreetAddress.Address1 = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_StreetAddress1")
        addr.StreetAddress.Address2 = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_StreetAddress2")
        addr.StreetAddress.Suburb = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_StreetSuburb")
        addr.StreetAddress.State = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_StreetState")
        addr.StreetAddress.Postcode = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_StreetPostCode")
        addr.StreetAddress.Country = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_StreetCountry")

        addr.PostalAddress.Address1 = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PostalAddress1")
        addr.PostalAddress.Address2 = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PostalAddress2")
        addr.PostalAddress.Suburb = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PostalSuburb")
        addr.PostalAddress.State = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PostalState")
        addr.PostalAddress.Postcode = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PostalPostCode")
        addr.PostalAddress.Country = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_PostalCountry")
        addr = Nothing

        ' Saving to the address book needs both the new-address radio set to "True" and a
        ' non-empty save checkbox value.
        If ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_rdoAddressNew") = "True" Then
            item.AddToAddressBook = Not String.IsNullOrEmpty(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_chkAddressSave"))
        Else
            item.AddToAddressBook = False
        End If

        ' For an existing entry, the posted list index is stored plus one, so list index 0 is
        ' stored as 1, and 0 is kept for a new address. The list value must be numeric, or CInt
        ' throws.
        If ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_rdoAddressNew") <> "True" Then
            item.SelectedAddressBookItem = CInt(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_lstAddressBook")) + 1
        Else
            item.SelectedAddressBookItem = 0
        End If

        ' Check all custom fields and update.

        For Each field In CustomFieldController.GetCustomFields(CustomFieldLocation.AddressBook, UserSettings.BusinessUnit)
            Dim adrItem As AddressBookItem = item.SelectedAddress
            Dim customFieldId As Integer = 0
            Dim bMatched As Boolean = False
            Dim estr As String

            ' The posted hidden id picks which custom field entry to update. If it is absent,
            ' customFieldId stays 0.
            If Not String.IsNullOrEmpty(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_C" & field.Id.ToString() & "hidCustomFieldID")) Then
                customFieldId = CInt(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_C" & field.Id.ToString() & "hidCustomFieldID"))
            End If

            ' estr is read once and used for both text and date fields; other validation types
            ' read the ValueHid field instead.
            estr = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_C" & field.Id.ToString() & "Value")

            ' Every existing custom field entry whose CustomFieldId equals the posted id is
            ' updated, and bMatched records that at least one was found.
            For Each adrCustomField As AddressCustomField In adrItem.CustomFields
                If customFieldId = adrCustomField.CustomFieldId Then
                    If field.ValidationType = ValidationType.Text Then
                        adrCustomField.Value = estr
                    ElseIf field.ValidationType = ValidationType.DateType Then
                        ' An empty date clears the value. A date that fails to parse leaves the
                        ' previous value untouched.
                        If String.IsNullOrEmpty(estr) Then
                            adrCustomField.Value = String.Empty
                        Else
                            Dim tempDt As DateTime
                            If Common.DateHelper.TryParseDate(estr, tempDt, UserSettings.GetTimezone(), Thread.CurrentThread.CurrentCulture) Then
                                ' Parsed dates use the user's time zone and the thread culture,
                                ' and are always stored as invariant yyyy-MM-dd. Example: a parsed
                                ' date of 5 March 2024 is stored as "2024-03-05".
                                adrCustomField.Value = tempDt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                            End If
                        End If
                    Else
                        adrCustomField.Value = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_C" & field.Id.ToString() & "ValueHid")
                    End If
                    bMatched = True
                End If
            Next

            ' With no matching entry, a new one is appended using the same text, date and
            ' hidden-value rules as above.
            If bMatched = False Then
                Dim newCustomField As New AddressCustomField()
                ' The new entry's own id is the negative of the custom field id, so custom field 7
                ' gives -7. An unparsable date leaves its Value at the type's default.
                newCustomField.AddressCustomFieldId = -customFieldId
                newCustomField.CustomFieldId = customFieldId
                newCustomField.AddressId = adrItem.AddressId
                If field.ValidationType = ValidationType.Text Then
                    newCustomField.Value = estr
                ElseIf field.ValidationType = ValidationType.DateType Then
                    If String.IsNullOrEmpty(estr) Then
                        newCustomField.Value = String.Empty
                    Else
                        Dim tempDt As DateTime
                        If Common.DateHelper.TryParseDate(estr, tempDt, UserSettings.GetTimezone, Thread.CurrentThread.CurrentCulture) Then
                            newCustomField.Value = tempDt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                        End If
                    End If
                Else
                    newCustomField.Value = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_C" & field.Id.ToString() & "ValueHid")
                End If
                adrItem.CustomFields.Add(newCustomField)
            End If
        Next

        ' The change event is raised after every post, whether or not any field actually differs.
        item.RaiseValueChanged()

        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(ControlHtmlHelper.IdFor(item, repeatStack), item.LastValidationMessage)
        End If
    End Sub

    ''' <summary>
    ''' Binds a multi-answer choice from a comma-separated list of answer IDs.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As GroupLogicQuestion, repeatStack As Stack(Of Integer))
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)
        Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId)
        Dim ischanged As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_change")

        ' A missing _change field, or the value "1", applies the posted answers. Any other value
        ' keeps the previous selection and also skips validation.
        If ischanged Is Nothing OrElse ischanged = "1" Then
            item.IsValueSet = True

            ' An empty value deselects every answer.
            If String.IsNullOrEmpty(val) Then
                For Each ans In item.Answers
                    ans.Selected = False
                Next
            Else
                ' Parse the value into a list and re-populate model
                Dim items() As String = val.Split(","c)

                For Each ans In item.Answers
                    ' Matching is exact string equality against ans.ID.ToString. Example: "3,5"
                    ' selects the answers with IDs 3 and 5 and clears all others, but "3, 5" would
                    ' not match 5 because of the leading space.
                    ans.Selected = items.Contains(ans.ID.ToString)
                Next
            End If

            If ValidateWizard AndAlso Not item.Validate(True) Then
                bindingContext.ModelState.AddModelError(questionBindId, item.LastValidationMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' There is no change flag here: an empty or missing value sets False on every post.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As SimpleLogicQuestion, repeatStack As Stack(Of Integer))
        Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, ControlHtmlHelper.IdFor(item, repeatStack))

        If String.IsNullOrEmpty(val) Then
            item.Value = False
        Else
            ' CBool accepts "True", "False" and numeric strings, and throws InvalidCastException
            ' for other text.
            item.Value = CBool(val)
        End If

    End Sub

    ''' <summary>
    ''' Converts the posted text by the question's validation type. Unparsable input is stored as
    ''' the raw string, so validation later sees the bad text.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As UserPromptQuestion, repeatStack As Stack(Of Integer))
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)

        Dim sIsChanged As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_change")

        ' The same change-flag rule as group logic applies, but validation below runs on every
        ' post, even when the value was not rebound.
        If sIsChanged Is Nothing OrElse sIsChanged = "1" Then
            Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId)

            ' Numeric text is parsed in the current culture, then round-tripped through the
            ' invariant "0.###############" format. That drops trailing zeros and keeps at most 15
            ' decimals. Example: "12.500" is stored as 12.5.
            If item.UserPromptQuestionModel.ValidationType = ValidationType.Numeric AndAlso IsNumeric(val) Then
                Try
                    Dim exVal As Decimal = Decimal.Parse(val, NumberStyles.Any, CultureInfo.CurrentCulture)
                    item.Value = Decimal.Parse(exVal.ToString("0.###############", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Catch ex As Exception
                    item.Value = val
                End Try
            ElseIf item.UserPromptQuestionModel.ValidationType = ValidationType.Currency Then
                Dim exVal As Decimal
                ' Currency text is parsed with the question's currency culture. Math.Round uses
                ' banker's rounding, so with 2 decimal places 10.125 becomes 10.12 and 10.135
                ' becomes 10.14. The value is then normalised like the numeric case.
                If Decimal.TryParse(val, NumberStyles.Currency, item.CurrencyCulture, exVal) Then
                    exVal = Math.Round(exVal, item.UserPromptQuestionModel.DecimalPlaces)
                    item.Value = Decimal.Parse(exVal.ToString("0.###############", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Else
                    item.Value = val
                End If
            ElseIf item.UserPromptQuestionModel.ValidationType = ValidationType.DateType Then
                Dim tempDt As DateTime
                ' Dates are parsed with the user's time zone and the thread culture and stored as
                ' a DateTime; otherwise the raw text is kept.
                If Common.DateHelper.TryParseDate(val, tempDt, UserSettings.GetTimezone(), Thread.CurrentThread.CurrentCulture) Then
                    item.Value = tempDt
                Else
                    item.Value = val
                End If
            ElseIf item.UserPromptQuestionModel.ValidationType = ValidationType.Password AndAlso val = "######" Then
                'Do nothing
            Else
                item.Value = val
            End If
        End If

        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(questionBindId, item.LastValidationMessage)
        End If
    End Sub

    Private Sub BindNode(bindingContext As ModelBindingContext, item As RichTextQuestion, repeatStack As Stack(Of Integer))
        Dim bindId As String = ControlHtmlHelper.IdFor(item, repeatStack)
        ' Only an isDirty field, with the id appended after it, holding exactly lowercase "true"
        ' replaces the value. Otherwise the stored rich text is kept.
        If ControlHtmlHelper.GetString(bindingContext.ValueProvider, "isDirty" & bindId) = "true" Then
            item.Value = ControlHtmlHelper.GetString(bindingContext.ValueProvider, bindId)
        End If

        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(bindId, item.LastValidationMessage)
        End If
    End Sub

    ''' <summary>
    ''' No form value is read; the question only takes part in validation.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As ValidationQuestion, repeatStack As Stack(Of Integer))
        Dim bindId As String = ControlHtmlHelper.IdFor(item, repeatStack)
        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(bindId, item.LastValidationMessage)
        End If
    End Sub

    ''' <summary>
    ''' Binds datasource selections by display type. The dropdown, search and popup paths also
    ''' rebuild UserFilters from the posted key-field values. Where a user upload is allowed,
    ''' binding happens only once a custom data set exists.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As DatasourceQuestion, repeatStack As Stack(Of Integer))
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)
        Dim datasource As QAWizard.Design.DatasourceQuestion = item.QuestionModel 'TypeCast Properties
        Dim RepeatPath As String

        ' RepeatPath is used only to build the clear action key at the end of this method.
        If Not item.LayoutRepeatParent Is Nothing Then
            RepeatPath = item.LayoutRepeatParent.RepeatPath
        Else
            RepeatPath = ""
        End If

        Dim userFiltersChanged As Boolean

        If item.QuestionModel.DisplayType = QuestionDisplayType.Dropdown OrElse item.QuestionModel.DisplayType = QuestionDisplayType.MultiSelectDropdown Then

            If Not datasource.AllowUserUpload Or (datasource.AllowUserUpload AndAlso item.IsCustomDataSet) Then
                ' Bind user filters.
                item.UserFilters = New List(Of UserFilter)()
                ' UserFilters is rebuilt from scratch. userFiltersChanged becomes True whenever
                ' the data object has any required key fields, whether or not a value was posted
                ' for them.
                For Each keyField In KeyFieldController.GetRequiredKeyFields(datasource.DataObjectGuid)
                    userFiltersChanged = True
                    ' Only key fields with a non-empty posted value become filters.
                    If Not String.IsNullOrEmpty(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_KeyField_" & keyField.KeyFieldId)) Then

                        Dim userFilter As New UserFilter()
                        userFilter.Id = keyField.KeyFieldId
                        userFilter.Value = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_KeyField_" & keyField.KeyFieldId).ToString()
                        userFilter.FieldName = keyField.Name
                        item.UserFilters.Add(userFilter)
                    End If


                Next

                'set the value of the Combo Selected index which is being returned after the page reloads
                If Not String.IsNullOrEmpty(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex")) Then
                    ' Single selection: a different posted index is assigned. When the index is
                    ' unchanged but filters apply, OnValueChanged is raised directly with the
                    ' question's fragment.
                    If item.QuestionModel.SelectionType = SelectionType.Single Then
                        Dim currentSelectedIndex As Integer = CInt(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex"))
                        If item.SelectedIndex <> currentSelectedIndex Then
                            item.SelectedIndex = currentSelectedIndex
                        ElseIf userFiltersChanged Then
                            item.OnValueChanged(New ValueChangedEventArgs(item.WizardFragment))
                        End If
                    Else
                        ' Multiple selection: sameness is checked before the posted list is
                        ' assigned. The event is raised only when the selection did not change and
                        ' filters apply.
                        Dim currentSelectedIndexes As List(Of String) = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex").Split(","c).ToList()
                        Dim isSame As Boolean = item.IsSameSelection(currentSelectedIndexes)
                        item.SelectedIndices = currentSelectedIndexes
                        If isSame And userFiltersChanged Then
                            item.OnValueChanged(New ValueChangedEventArgs(item.WizardFragment))
                        End If
                    End If
                Else
                    ' No posted index clears the selection to an empty list for both selection
                    ' types, with the same event rule as the multiple case.
                    Dim currentSelectedIndexes As New List(Of String)
                    Dim isSame As Boolean = item.IsSameSelection(currentSelectedIndexes)
                    item.SelectedIndices = currentSelectedIndexes
                    If isSame And userFiltersChanged Then
                        item.OnValueChanged(New ValueChangedEventArgs(item.WizardFragment))
                    End If
                End If
            End If

        ElseIf item.QuestionModel.DisplayType = QuestionDisplayType.List OrElse item.QuestionModel.DisplayType = QuestionDisplayType.List Then

            Dim currentSelectedIndex As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId)


            ' For an upload-enabled datasource, the list's posted value must also be present
            ' before anything is bound.
            If Not datasource.AllowUserUpload Or (datasource.AllowUserUpload AndAlso item.IsCustomDataSet AndAlso Not currentSelectedIndex Is Nothing) Then


                If item.QuestionModel.SelectionType = SelectionType.Single Then

                    ' The posted index is applied only when the model's index still equals the
                    ' posted _Original value and CheckedFilters is True. Both values must be
                    ' numeric for CInt.
                    Dim originalSelectedIndex As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_Original")

                    If item.SelectedIndex = CInt(originalSelectedIndex) Then
                        If item.CheckedFilters Then item.SelectedIndex = CInt(currentSelectedIndex)
                    End If

                Else

                    Dim oringinalSelectedIndexList As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_OriginalList")
                    Dim origCount As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_OriginalCount")

                    Dim currentSelectedIndexes As New List(Of String)
                    Dim originalSelectedIndexes As New List(Of String)
                    Dim isItemAllSelected As Boolean = False
                    If Not String.IsNullOrEmpty(currentSelectedIndex) Then currentSelectedIndexes.AddRange(Split(currentSelectedIndex, ","))

                    ' if currently no items are selected, then theres an issue with the list box always passing back a null value /
                    ' when all items have been unselected, so we also check the list count to compare to the original count
                    If currentSelectedIndexes.Count = 0 And (CInt(origCount) > 0 Or oringinalSelectedIndexList = "None") Then
                        currentSelectedIndexes.Add("None")
                        isItemAllSelected = True
                    End If

                    ' With no original list posted and no "None" marker added, a current list as
                    ' long as _OriginalCount is cleared. Example: count "3" and posted "1,2,4"
                    ' give an empty list.
                    If Not String.IsNullOrEmpty(oringinalSelectedIndexList) Then
                        originalSelectedIndexes.AddRange(Split(oringinalSelectedIndexList, ","))
                    ElseIf isItemAllSelected = False And CInt(origCount) = currentSelectedIndexes.Count Then
                        'If the lists are the same length, then clear the current List.
                        currentSelectedIndexes.Clear()
                    End If

                    ' The new list replaces the model's selection only if the model still holds
                    ' the posted original list and CheckedFilters is True.
                    If item.IsSameSelection(originalSelectedIndexes) AndAlso item.CheckedFilters Then
                        item.SelectedIndices = currentSelectedIndexes
                    End If

                End If

            End If

        ElseIf item.QuestionModel.DisplayType = QuestionDisplayType.Search OrElse item.QuestionModel.DisplayType = QuestionDisplayType.Popup Then
            Dim myKeyFields() As String = Nothing

            If Not datasource.AllowUserUpload Or (datasource.AllowUserUpload AndAlso item.IsCustomDataSet) Then
                ' _hidKeyFields holds entries joined by "|", each in the form id*value. Example:
                ' "4*abc|7*" adds a filter for key field 4 with "abc" and skips 7 because its
                ' value is empty.
                If ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidKeyFields") <> "" Then myKeyFields = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidKeyFields").Split("|"c)

                ' Bind user filters.

                item.UserFilters = New List(Of UserFilter)()
                Dim keyFields As List(Of KeyField) = KeyFieldController.GetRequiredKeyFields(datasource.DataObjectGuid)

                If Not myKeyFields Is Nothing Then
                    For Each keyField In myKeyFields
                        Dim userFilter As New UserFilter()
                        ' Each entry must contain "*", and its id must be one of the required key
                        ' fields, because the Find result is dereferenced for Name.
                        Dim keyFieldId As String = keyField.Substring(0, keyField.IndexOf("*"c))
                        Dim keyFieldVal As String = keyField.Substring(keyField.IndexOf("*"c) + 1)
                        If Not String.IsNullOrEmpty(keyFieldVal) Then
                            userFilter.Id = CInt(keyFieldId)
                            userFilter.Value = keyFieldVal
                            userFilter.FieldName = keyFields.Find(Function(kf) kf.KeyFieldId = CInt(keyFieldId)).Name()
                            item.UserFilters.Add(userFilter)
                        End If
                    Next
                End If

                Dim originalSelectedIndex As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex_Original")

                'set the value of the Combo Selected index which is being returned after the page reloads

                If Not String.IsNullOrEmpty(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex")) Then
                    If item.QuestionModel.SelectionType = SelectionType.Single Then
                        ' Single selection takes the posted index only when
                        ' _hidSelectedIndex_Original equals the model's current index.
                        If CInt(originalSelectedIndex) = item.SelectedIndex Then item.SelectedIndex = CInt(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex"))
                    Else

                        Dim currentSelectedIndexes As New List(Of String)
                        currentSelectedIndexes.AddRange(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_hidSelectedIndex").Split(","c))
                        ' Multiple selection compares the comma-joined current selection with the
                        ' original string. Example: ["2","5"] joins to "2,5" and must equal the
                        ' posted original exactly.
                        If String.Join(",", item.SelectedIndices) = originalSelectedIndex AndAlso item.CheckedFilters Then
                            item.SelectedIndices = currentSelectedIndexes
                        End If

                    End If
                Else
                    ' An empty posted index clears the selection list whatever the selection type.
                    item.SelectedIndices = New List(Of String)
                End If
            End If
        ElseIf item.QuestionModel.DisplayType = QuestionDisplayType.TextBox OrElse item.QuestionModel.DisplayType = QuestionDisplayType.AutoComplete Then
            ' _Original is either the literal "dirty" or a numeric index. OrElse means CInt runs
            ' only when it is not "dirty", and any other non-numeric value would throw.
            Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_Original")

            'IndexChanged method is going to deal with retrieval of information form the DB
            'So here we dont need the information simply retrieving what the default value is that was
            'requested from the Text Question IndexChanged method.

            If val = "dirty" OrElse item.SelectedIndex = CInt(val) Then
                If item.CheckedFilters Then

                    If Not datasource.AllowUserUpload Or (datasource.AllowUserUpload AndAlso item.IsCustomDataSet) Then
                        Try
                            ' The index is looked up from the posted display text. Any exception
                            ' from the lookup is swallowed, so the previous index stays.
                            item.SelectedIndex = item.DataSource.GetIndexByDisplayField(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId), False)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If

        ' This clear action is checked for every display type and must match exactly: "clear", the
        ' fragment's instance id, the question Guid, then the repeat path.
        If ControlHtmlHelper.GetString(bindingContext.ValueProvider, "custAction") = "clear" & item.WizardFragment.InstanceId.ToString() & item.QuestionGuid.ToString & RepeatPath.ToString() Then
            item.CustomData = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Handles choosing a library item, clearing content, and the add-to-library and preview
    ''' fields, all keyed by the shared custAction field.
    ''' </summary>
    Private Sub BindNode(bindingContext As ModelBindingContext, item As ContentLibraryQuestion, repeatStack As Stack(Of Integer))
        Dim repeatPath As String = ""
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)

        If Not item.LayoutRepeatParent Is Nothing Then
            repeatPath = item.LayoutRepeatParent.RepeatPath
        End If


        Dim action As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "custAction")

        ' A select action is the prefix "select" + instance id + question Guid + repeat path, then
        ' one separator character, then the content item Guid. The Substring skips the prefix
        ' length plus one to read that Guid.
        If action.StartsWith("select" & item.WizardFragment.InstanceId.ToString() & item.QuestionGuid.ToString & repeatPath) Then
            ' If the user clicks one of the Content Library items...
            item.ContentItemGuid = New Guid(action.Substring((("select" & item.WizardFragment.InstanceId.ToString() & item.QuestionGuid.ToString & repeatPath).Length + 1)))
            item.ContentData = Nothing
            ' Only for unformatted-text content is the item's text fetched by provider name, item
            ' Guid and the wizard model's PublishedBy, then passed to ResetDefault. When the item
            ' is not found, the default is not reset.
            If DirectCast(item.QuestionModel, QAWizard.Design.ContentLibraryQuestion).ContentTypeRestriction = ContentType.UnformattedText Then

                Dim cItem As ContentItem = Controller.ContentItemController.GetContentItem(item.ContentItemGuid)
                If Not cItem Is Nothing Then
                    item.ResetDefault(LibraryService.GetText(cItem.ProviderName, cItem.ContentItemGuid.ToString(), item.WizardFragment.WizardSession.WizardModel.PublishedBy))
                End If

            End If
        Else
            item.AddToContentLibrary = Not String.IsNullOrEmpty(ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_chkAddToContentLibrary"))
            item.NewContentName = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_txtContentName")
            ' In Visual Basic a missing value compares equal to "", so the preview text is taken
            ' only when _ShowPreview is posted non-empty.
            If ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_ShowPreview") <> "" Then
                item.Value = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_txtPreview")
            End If
        End If
        ' Clear uses exact equality, so a select action never triggers it, and it runs after any
        ' fields set above.
        If action = "clear" & item.WizardFragment.InstanceId.ToString() & item.QuestionGuid.ToString & repeatPath Then item.ClearContent()
    End Sub

    Private Sub BindNode(bindingContext As ModelBindingContext, item As InkQuestion, repeatStack As Stack(Of Integer))
        Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, ControlHtmlHelper.IdFor(item, repeatStack))

        ' The ink value is assigned on every post, even when the field is missing.
        item.Value = val
        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(ControlHtmlHelper.IdFor(item, repeatStack), item.LastValidationMessage)
        End If
    End Sub

    Private Sub BindNode(bindingContext As ModelBindingContext, item As CustomQuestion, repeatStack As Stack(Of Integer), controllerContext As ControllerContext)
        Dim formkeys As NameValueCollection = New NameValueCollection
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)


        ' Only keys in the raw form starting with the question id, compared ordinally, are passed
        ' on, with their values read through the value provider.
        For Each key As String In controllerContext.HttpContext.Request.Form.Keys()
            If key.StartsWith(questionBindId, StringComparison.Ordinal) Then
                formkeys.Add(key, ControlHtmlHelper.GetString(bindingContext.ValueProvider, key))
            End If
        Next

        ' Attributes must be a Dictionary(Of Guid, Object). Copying it into a new dictionary keeps
        ' the pre-update entries for CheckChanged to compare against after the extension updates
        ' the question.
        Dim originalVals As Dictionary(Of Guid, Object) = New Dictionary(Of Guid, Object)(DirectCast(item.Attributes, Dictionary(Of Guid, Object)))
        ' The custom question type's extension applies the collected form values to
        ' item.Properties, using the question id as the key prefix.
        ExtensionService.ExtensionService.GetCustomQuestion(item.CustomQuestionModel.CustomQuestionTypeId, item.Properties).UpdateAttributes(questionBindId, formkeys, item.Properties)

        item.CheckChanged(originalVals)

        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(questionBindId, item.LastValidationMessage)
        End If
    End Sub

    Private Sub BindNode(bindingContext As ModelBindingContext, item As GeolocationQuestion, repeatStack As Stack(Of Integer))
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)
        Dim isChanged As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_change")

        ' Same change-flag rule as the other questions. When it applies, a new Location always
        ' replaces the old one.
        If isChanged Is Nothing OrElse isChanged = "1" Then
            Dim sLatitude As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_latitude")
            Dim sLongitude As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_longitude")

            Dim latitude As Decimal
            Dim longitude As Decimal

            ' CDec uses the current culture. A coordinate that is non-numeric or fails conversion
            ' stays 0, so two bad inputs give the Location (0, 0).
            If IsNumeric(sLatitude) Then
                Try
                    latitude = CDec(sLatitude)
                Catch
                    'eat error
                End Try
            End If
            If IsNumeric(sLongitude) Then
                Try
                    longitude = CDec(sLongitude)
                Catch
                    'eat error
                End Try
            End If
            item.Value = New Location With {
                .Latitude = latitude,
                .Longitude = longitude
            }
        End If

        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(questionBindId, item.LastValidationMessage)
        End If
    End Sub

    Private Sub BindNode(bindingContext As ModelBindingContext, item As NumericQuestion, repeatStack As Stack(Of Integer))
        Dim questionBindId As String = ControlHtmlHelper.IdFor(item, repeatStack)
        Dim isChanged As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_change")

        If isChanged Is Nothing OrElse isChanged = "1" Then
            ' The number is posted under the _value suffix, not the bare question id.
            Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, questionBindId & "_value")
            If IsNumeric(val) Then
                Try
                    ' The text is parsed with NumberStyles.Any in the invariant culture, so
                    ' "1,234.5" becomes 1234.5. A value that fails either check is stored as the
                    ' raw string for validation to report.
                    Dim num As Decimal = Decimal.Parse(val, NumberStyles.Any, CultureInfo.InvariantCulture)
                    item.Value = num
                Catch ex As Exception
                    item.Value = val
                End Try
            Else
                item.Value = val
            End If
        End If

        If ValidateWizard AndAlso Not item.Validate(True) Then
            bindingContext.ModelState.AddModelError(questionBindId, item.LastValidationMessage)
        End If
    End Sub

    Private Sub BindNode(bindingContext As ModelBindingContext, item As ButtonQuestion, repeatStack As Stack(Of Integer))
        Dim val As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, ControlHtmlHelper.IdFor(item, repeatStack))
        item.IsValueSet = True
        ' Any posted value other than exact "True", including a missing one, stores the string
        ' "False", and IsValueSet is always set.
        item.Value = If(val = "True", "True", "False")
    End Sub

#Region "Get Editable Items"

    ''' <summary>
    ''' Adds each given node to the map with a Nothing value. Repeated sections instead get a map
    ''' per row. Other containers add their editable children to the same flat map, and for a tab
    ''' page only when it is its group's active page. Dictionary.Add throws if a node is reached
    ''' twice.
    ''' </summary>
    Private Sub GetEditableItems(bindingContext As ModelBindingContext, items As IEnumerable(Of ILayoutNode), editableItems As Dictionary(Of ILayoutNode, Object))
        For Each item In items
            editableItems.Add(item, Nothing)

            If TypeOf item Is Section AndAlso DirectCast(item, Section).SectionModel.IsRepeated Then
                Dim sectionItem As Section = DirectCast(item, Section)
                Dim rows As RepeatRows = DirectCast(sectionItem, Section).Rows
                Dim previousRepeats As New Dictionary(Of RepeatRow, PreviousRepeatStructure)
                Dim forLimit As Integer

                ' An import action has the form "import" + instance id + section Guid + repeat
                ' path + "_" + N. The rest after the prefix must be an integer, and only rows 0 to
                ' N get editable children.
                Dim eventString As String = ControlHtmlHelper.GetString(bindingContext.ValueProvider, "custAction")
                Dim importIndex As Integer = -1
                Dim importPart As String = ""
                If Not sectionItem.LayoutRepeatParent Is Nothing Then
                    importPart = sectionItem.LayoutRepeatParent.RepeatPath()
                End If

                If Not String.IsNullOrEmpty(eventString) Then
                    If eventString.StartsWith("import" & sectionItem.WizardFragment.InstanceId.ToString() & sectionItem.SectionGuid.ToString() & importPart) Then
                        forLimit = CInt(eventString.Replace("import" & sectionItem.WizardFragment.InstanceId.ToString() & sectionItem.SectionGuid.ToString() & importPart & "_", ""))
                    Else
                        ' Any other action, or none, makes every row bindable.
                        forLimit = rows.Count - 1
                    End If
                Else
                    forLimit = rows.Count - 1
                End If

                ' Example: 5 rows and an import action ending in "_2". Rows 0 to 2 get editable
                ' children, while rows 3 and 4 get empty maps, so nothing in them is bound on this
                ' post.
                For i As Integer = 0 To rows.Count - 1
                    Dim children As New Dictionary(Of ILayoutNode, Object)

                    ' importIndex starts at -1 and is incremented once per pass, so it always
                    ' equals i here.
                    importIndex += 1
                    If importIndex <= forLimit Then
                        ' The child map is built from the section's own Children, while binding
                        ' iterates each row's Children. Only nodes present in both are bound.
                        GetEditableItems(bindingContext, DirectCast(sectionItem, IContainer).Children.Where(Function(n) n.IsEditable), children)
                    End If

                    ' Every row is recorded, even with an empty map, and Index is the row position
                    ' later pushed on the repeat stack.
                    previousRepeats.Add(rows(i), New PreviousRepeatStructure() With {.Index = i, .Children = children})
                Next
                editableItems(item) = previousRepeats

            ElseIf TypeOf item Is IContainer Then
                ' For a tab page, the parent must be a TabGroup, and the page is descended into
                ' only when its position in TabPages equals ActivePage. Other containers are
                ' always descended into.
                Dim parentObj As IContainer = item.LayoutParent
                If Not TypeOf item Is TabPage OrElse DirectCast(parentObj, TabGroup).ActivePage = DirectCast(parentObj, TabGroup).TabPages.IndexOf(DirectCast(item, TabPage)) Then
                    GetEditableItems(bindingContext, DirectCast(item, IContainer).Children.Where(Function(n) n.IsEditable), editableItems)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Per-row record for a repeated section: Index is the repeat position pushed during binding,
    ''' and Children is that row's own map of editable nodes.
    ''' </summary>
    Private Structure PreviousRepeatStructure
        Public Index As Integer
        Public Children As Dictionary(Of ILayoutNode, Object)

    End Structure

#End Region

End Class
