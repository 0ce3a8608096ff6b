/*
 * Binds a posted wizard form back onto the WizardSession kept in the HTTP session, acting as an
 * ASP.NET MVC model binder. BindModel finds the session from the posted log guid and settles the
 * current page and repeat index from hidden fields. It then binds one of three things: the
 * answer-file options, a workflow transition, or the questions on the current page. For a page,
 * GetEditableItems first walks the layout tree and records which nodes may be bound, giving
 * repeated sections nested per-row maps. The BindNode overloads then walk the same tree, keeping
 * repeat indices on a shared stack so each question's form id can be built, and write posted
 * values onto the question objects in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using System.Drawing;
using Microsoft.Practices.ServiceLocation;
using System.Web.Mvc;
using Cybevex.QAWizard;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.Controller;
using Cybevex.ViewModel.Core;
using DataObject = Cybevex.Model.DataObject;
using Cybevex.ExtensionService;

namespace Cybevex.Produce
{
	public class WizardBinder : IModelBinder
	{
        /// <summary>
        /// Pairs one repeated-section row's map of bindable nodes with that row's position. The
        /// Section overload of BindNode pushes Index onto the repeat stack and then binds only the
        /// nodes found in Children.
        /// </summary>
        private struct PreviousRepeatStructure
        {
            public Dictionary<ILayoutNode, object> Children;
            /// <summary>
            /// The loop counter i from GetEditableItems, which is the zero-based position of the
            /// row in the section's Rows collection.
            /// </summary>
            public int Index;
        }

        /// <summary>
        /// When set, the BindNode overloads that call Validate record each failure in ModelState,
        /// keyed by the question's form id. When clear, values are still written but no errors are
        /// added. The SimpleLogicQuestion, ButtonQuestion, DatasourceQuestion and
        /// ContentLibraryQuestion overloads never validate.
        /// </summary>
        public bool ValidateWizard { get; set;}

        #region " IModelBinder Members "

        /// <summary>
        /// The null check has to come before the session lookup, because the lookup reads the
        /// posted hidLogGuid through bindingContext.ValueProvider. The WizardSession found for that
        /// guid, or null, goes to the overload below.
        /// </summary>
        public object BindModel(ControllerContext controllerContext, ModelBindingContext bindingContext)
        {
            if (bindingContext == null) throw new ArgumentNullException("bindingContext");
            WizardSession wizard = controllerContext.HttpContext.Session.GetWizardSession(bindingContext.ValueProvider.GetString("hidLogGuid"));
            return BindModel(wizard, controllerContext, bindingContext);
        }

        /// <summary>
        /// Returns null when there is no wizard. Otherwise it returns the same WizardSession object
        /// after changing its page indices, workflow choices or question values in place.
        /// </summary>
        public object BindModel(WizardSession wizard, ControllerContext controllerContext, ModelBindingContext bindingContext)
        {
            // Built fresh on each call. Keys are layout nodes that may be bound. A value is null
            // for an ordinary node, or a row map for a repeated section.
            Dictionary<ILayoutNode, Object> editableItems = new Dictionary<ILayoutNode, Object>();

            if (wizard == null)
            {
                return null;
            }

            #region " Get Current Page "

            int currentPageIndex;
            // When hidCurrentPage is posted, hidCurrentRepeat is parsed together with it, so the
            // form must post both fields as integers. When hidCurrentPage is missing or empty, the
            // session's stored page and repeat index are used unchanged.
            if (!string.IsNullOrEmpty(bindingContext.ValueProvider.GetString("hidCurrentPage")))
            {
                int postedPageIndex = int.Parse(bindingContext.ValueProvider.GetString("hidCurrentPage"));
                int postedRepeatIndex = int.Parse(bindingContext.ValueProvider.GetString("hidCurrentRepeat"));
                // Worked example with 3 pages: a posted page of 3 is accepted as the step after
                // the last page, with no repeat bound checked. Page 1 with repeat 2 is accepted
                // only if page 1 has at least 3 rows. The test for page equal to Count comes
                // first, so Pages[Count] is never indexed. Values out of range are ignored without
                // an error, and the stored indices stay as they were.
                if (postedPageIndex >= 0 && postedPageIndex <= wizard.Pages.Count && postedRepeatIndex >= 0
                    && (postedPageIndex == wizard.Pages.Count || postedRepeatIndex < wizard.Pages[postedPageIndex].Rows.Count))
                {
                    wizard.CurrentPageIndex = postedPageIndex;
                    wizard.CurrentPageRepeatIndex = postedRepeatIndex;
                }
                // Read back from the session, so it holds either the posted index that was just
                // accepted or the earlier one.
                currentPageIndex = wizard.CurrentPageIndex;
            }
            else
            {
                currentPageIndex = wizard.CurrentPageIndex;
            }
            #endregion

            // A page index equal to Pages.Count means the form shows the screen that follows the
            // last question page.
            if (currentPageIndex == wizard.Pages.Count)
            {
                //Either we are finishing or we have another workflow step
                //So bind the answerfile info or workflow step
                if (!wizard.Workflow.WorkflowModel.HasWorkflow || wizard.Workflow.IsNextStateFinish())
                {
                    BindAnswerFile(bindingContext, wizard);
                }
                else
                {
                    // Reached only when the wizard has a workflow and the next state is not the
                    // finish state.
                    BindWorkflowStep(bindingContext, wizard);
                }
            }
            else
            {
                #region " Edit Page Items "

                // A page has one entry in Rows per repeat, and CurrentPageRepeatIndex picks the
                // row being edited.
                Cybevex.QAWizard.Page p = wizard.Pages[currentPageIndex];

                // Only the editable top-level children of this row are passed in; GetEditableItems
                // recurses into containers from there. Any node left out of editableItems is never
                // bound.
                GetEditableItems(bindingContext, p.Rows[wizard.CurrentPageRepeatIndex].Children.Where(n => n.IsEditable), editableItems);

                // Holds the repeat row indices from outermost to innermost, and IdHelper.IdFor
                // reads it to build each question's form field id. A repeated page puts its row
                // index at the bottom, and repeated sections push and pop their own row indices
                // while they bind.
                Stack<int> repeatStack = new Stack<int>();
                if (p.PageModel.IsRepeated)
                {
                    repeatStack.Push(wizard.CurrentPageRepeatIndex);
                }
                // The loop walks every child so that layout order is kept, but binds only nodes
                // found in the map. Binding in this order means a later question sees the values
                // of earlier ones that this same post has already bound.
                foreach (ILayoutNode node in p.Rows[wizard.CurrentPageRepeatIndex].Children)
                {
                    if (editableItems.ContainsKey(node))
                    {
                        BindNode(bindingContext, node, editableItems, repeatStack, controllerContext);
                    }
                }

                // Display names are refreshed only when the session already holds a name
                // dictionary; a null dictionary stays null.
                if (wizard.DocumentUserEnteredNames != null)
                {
                    wizard.DocumentUserEnteredNames = wizard.DocumentDisplayNamesChangeable();
                }

                #endregion
            }

            return wizard;
        }

        /// <summary>
        /// Reads the finishing options: whether to merge into a single document, the user-entered
        /// name of each document, and whether to save the answers under a description.
        /// </summary>
        private void BindAnswerFile(ModelBindingContext bindingContext, WizardSession wizard)
        {
            // Only the exact string "True" turns merging on; any other value, or a missing field,
            // turns it off.
            wizard.MergeToSingleDoc = bindingContext.ValueProvider.GetString("MergeTo") == "True";
            var dictionary = wizard.DocumentUserEnteredNames;
            if(dictionary != null)
            {
                // The loop runs over a snapshot of the keys, so it can overwrite values without
                // disturbing the enumeration. Each document's name comes from a form field named
                // by the string form of its id; a missing field stores null for that document.
                foreach(var docId in dictionary.Keys.ToArray())
                {
                    dictionary[docId] = bindingContext.ValueProvider.GetString(docId.ToString());
                }
            }
            wizard.DocumentUserEnteredNames = dictionary;

            // Only "Yes" turns saving on and takes the description as the file name. Any other
            // value turns saving off and leaves SaveAnswerFileName as it was.
            if (bindingContext.ValueProvider.GetString("rdoSaveAnswers") == "Yes")
            {
                wizard.IsSavingAnswerFile = true;
                wizard.SaveAnswerFileName = bindingContext.ValueProvider.GetString("txtAnswerDescription");
            }
            else
            {
                wizard.IsSavingAnswerFile = false;
            }
        }

        /// <summary>
        /// Reads the chosen next state, the comment, and the user and group to receive the step.
        /// The user and the group each prefer the explicit selection field and fall back to the
        /// question-reference field; when both are empty the result is Guid.Empty.
        /// </summary>
        private void BindWorkflowStep(ModelBindingContext bindingContext, WizardSession wizard)
        {
            //Workflow 
            string nextStateId = bindingContext.ValueProvider.GetString("nextStateId");
            string selectedUser = bindingContext.ValueProvider.GetString("selectedUser");
            string selectedGroup = bindingContext.ValueProvider.GetString("selectedGroup");
            string questionRefGroup = bindingContext.ValueProvider.GetString("questionReferenceGroup");
            string questionRefUser = bindingContext.ValueProvider.GetString("questionReferenceUser");
            string comments = bindingContext.ValueProvider.GetString("comments");

            // The comment is stored first so that a transition with ShowComment set to false can
            // clear it afterwards.
            wizard.Workflow.Comment = comments;
            
            if (string.IsNullOrEmpty(nextStateId))
            {
                wizard.Workflow.NextSelectedState = null;
            }
            else
            {
                // The posted id is parsed as a Guid and matched against the workflow's states. The
                // current state's transition leading to that state then supplies the default
                // comment text, which AnswerExpressionBuilder evaluates against the wizard's
                // answers.
                wizard.Workflow.NextSelectedState = wizard.Workflow.States.Find(s => s.Id == new Guid(nextStateId));
                StateTransition stateTransition = wizard.Workflow.CurrentState.Transitions.Find(s => s.StateId == wizard.Workflow.NextSelectedState.Id);
                wizard.Workflow.DefaultComment = AnswerExpressionBuilder.EvaluateValidReferences(stateTransition.StateTransitionModel.DefaultComment, wizard, null, false);
                if (stateTransition.StateTransitionModel.ShowComment == false)
                {
                    wizard.Workflow.Comment = null;
                }
            }

            // Example: selectedUser is empty and questionReferenceUser holds a guid, so that guid
            // becomes NextSelectedUser. If both are empty, NextSelectedUser is Guid.Empty. A value
            // that is not empty must be a valid Guid string.
            string nextSelectedUser = string.Empty;
            if (!string.IsNullOrEmpty(selectedUser))
            {
                nextSelectedUser = selectedUser;
            }
            else if (!string.IsNullOrEmpty(questionRefUser))
            {
                nextSelectedUser = questionRefUser;
            }
            if (string.IsNullOrEmpty(nextSelectedUser))
            {
                wizard.Workflow.NextSelectedUser = Guid.Empty;
            }
            else
            {
                wizard.Workflow.NextSelectedUser = new Guid(nextSelectedUser);
            }

            // Uses the same precedence as the user choice above: the explicit selectedGroup first,
            // then questionReferenceGroup, then Guid.Empty.
            string nextSelectedGroup = string.Empty;
            if (!string.IsNullOrEmpty(selectedGroup))
            {
                nextSelectedGroup = selectedGroup;
            }
            else if (!string.IsNullOrEmpty(questionRefGroup))
            {
                nextSelectedGroup = questionRefGroup;
            }
            if (string.IsNullOrEmpty(nextSelectedGroup))
            {
                wizard.Workflow.NextSelectedGroup = Guid.Empty;
            }
            else
            {
                wizard.Workflow.NextSelectedGroup = new Guid(nextSelectedGroup);
            }
        }

        /// <summary>
        /// Recursively adds each given item to the map; the callers pass only IsEditable nodes. A
        /// repeated section gets a row map as its value. Its rows up to maxIndex are given the
        /// section's editable children, while later rows get empty maps, so nothing in them is
        /// bound. Other containers are flattened into the same map, except tab pages that are not
        /// the active page of their group.
        /// </summary>
        private void GetEditableItems(ModelBindingContext bindingContext, IEnumerable<ILayoutNode> items, Dictionary<ILayoutNode, Object> editableItems)
        {
            foreach (ILayoutNode item in items)
            {
                // Dictionary.Add throws if the key is already there, so each node may be reached
                // only once in the walk.
                editableItems.Add(item, null);
                if (item is Section && ((Section)item).SectionModel.IsRepeated)
                {
                    Section s = (Section)item;
                    RepeatRows rows = s.Rows;

                    Dictionary<RepeatRow, PreviousRepeatStructure> editableRepeatRows = new Dictionary<RepeatRow, PreviousRepeatStructure>();
                    int maxIndex;
                    // An import action aimed at this section ends with a row index, and only rows
                    // up to that index are collected. Any other action, or none at all, makes
                    // maxIndex the last row, so every row is collected.
                    string custAction = bindingContext.ValueProvider.GetString("custAction");
                    int index = -1;
                    string repPath = "";
                    // The repeat path of an enclosing repeated parent, or empty at top level. It
                    // makes the action text tell apart copies of this section that sit in
                    // different outer rows.
                    if (s.LayoutRepeatParent != null)
                    {
                        repPath = s.LayoutRepeatParent.RepeatPath();
                    }
                    if (!string.IsNullOrEmpty(custAction))
                    {
                        // Worked example: if the action is "import" + instance id + section guid +
                        // repPath + "_2", stripping the prefix and underscore leaves "2", so
                        // maxIndex is 2. Rows 0 to 2 are then collected, and rows 3 and later get
                        // empty maps.
                        if (custAction.StartsWith("import" + s.WizardFragment.InstanceId.ToString() + s.SectionGuid.ToString() + repPath))
                        {
                            //Create the new row
                            maxIndex = CInt(custAction.Replace("import" + s.WizardFragment.InstanceId.ToString() + s.SectionGuid.ToString() + repPath + "_", ""));
                        }
                        else
                        {
                            maxIndex = rows.Count - 1;
                        }
                    }
                    else
                    {
                        maxIndex = rows.Count - 1;
                    }

                    //Iterate over existing rows
                    for (int i = 0; i < rows.Count; i++)
                    {
                        Dictionary<ILayoutNode, Object> editableRow = new Dictionary<ILayoutNode, object>();
                        // index starts at -1 and is incremented before the test, so it equals i,
                        // and the test amounts to i <= maxIndex.
                        index++;
                        if (index <= maxIndex)
                        {
                            GetEditableItems(bindingContext, ((IContainer)item).Children.Where(n => n.IsEditable), editableRow);
                        }
                        // Every row gets an entry, even one whose map is empty. For such a row
                        // BindNode still pushes and pops the row index but binds nothing inside
                        // it.
                        editableRepeatRows.Add(rows[i], new PreviousRepeatStructure() 
                        {
                            Children = editableRow,
                            Index = i,
                        });
                    }

                    // Replaces the null stored when the section was added. The Section overload of
                    // BindNode casts this value back to the row map.
                    editableItems[item] = editableRepeatRows;
                }
                else if (item is IContainer)
                {
                    IContainer parent = item.LayoutParent;
                    // A TabPage's LayoutParent is cast to TabGroup, and the page is descended only
                    // when its index in TabPages equals ActivePage. Example: with ActivePage 1,
                    // only the second tab's fields are collected, and the other tabs keep the
                    // values they had. The TabPage itself is already in the map, so BindNode
                    // visits it but finds none of its children.
                    if (!(item is TabPage) || (((TabGroup)parent).ActivePage == ((TabGroup)parent).TabPages.IndexOf((TabPage)item)))
                    {
                        // A plain container's children go into the same map, not a nested one, so
                        // BindNode looks them up in that same map.
                        GetEditableItems(bindingContext, ((IContainer)item).Children.Where(n => n.IsEditable), editableItems);
                    }
                }
            }
        }

        /// <summary>
        /// Dispatches by the node's runtime type. Casting to the specific type makes the compiler
        /// pick the matching overload. The first type test that matches wins, so if one question
        /// type derives from another, the earlier test decides which overload runs. A leaf node of
        /// a type not listed here is passed over without binding.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, ILayoutNode item, Dictionary<ILayoutNode, Object> editableItems, Stack<int> repeatStack, ControllerContext controllerContext)
        {
            if (item is Section && ((Section)item).SectionModel.IsRepeated)
            {
                // The cast to Section selects the Section overload; without it this call would
                // resolve back to this same method and recurse with no end.
                BindNode(bindingContext, (Section)item, editableItems, repeatStack, controllerContext);
            }
            else if (item is TabGroup)
            {
                BindNode(bindingContext, (TabGroup)item, editableItems, repeatStack, controllerContext);
            }
            else if (item is IContainer)
            {
                // GetEditableItems flattened plain containers into the current map, so their
                // children are looked up there directly.
                foreach (ILayoutNode layoutItem in ((IContainer)item).Children) //Items which are in the editableItems have been inspected so to speak
                {
                    if (editableItems.ContainsKey(layoutItem))
                    {
                        BindNode(bindingContext, layoutItem, editableItems, repeatStack, controllerContext);
                    }
                }
            }
            else
            {
                if (item is UserPromptQuestion)
                {
                    BindNode(bindingContext, (UserPromptQuestion)item, repeatStack);
                }
                else if (item is GroupLogicQuestion)
                {
                    BindNode(bindingContext, (GroupLogicQuestion)item, repeatStack);
                }
                else if (item is Cybevex.QAWizard.DatasourceQuestion)
                {
                    BindNode(bindingContext, (Cybevex.QAWizard.DatasourceQuestion)item, repeatStack);
                }
                else if (item is NumericQuestion)
                {
                    BindNode(bindingContext, (NumericQuestion)item, repeatStack);
                }
                else if (item is RichTextQuestion)
                {
                    BindNode(bindingContext, (RichTextQuestion)item, repeatStack);
                }
                else if (item is InkQuestion)
                {
                    BindNode(bindingContext, (InkQuestion)item, repeatStack);
                }
                else if (item is Cybevex.QAWizard.ContentLibraryQuestion)
                {
                    BindNode(bindingContext, (Cybevex.QAWizard.ContentLibraryQuestion)item, repeatStack);
                }
                else if (item is ValidationQuestion)
                {
                    BindNode(bindingContext, (ValidationQuestion)item, repeatStack);
                }
                else if (item is ButtonQuestion)
                {
                    BindNode(bindingContext, (ButtonQuestion)item, repeatStack);
                }
                else if (item is Cybevex.QAWizard.CustomQuestion)
                {
                    BindNode(bindingContext, (Cybevex.QAWizard.CustomQuestion)item, repeatStack, controllerContext);
                }
                else if (item is Cybevex.QAWizard.GeolocationQuestion)
                {
                    BindNode(bindingContext, (Cybevex.QAWizard.GeolocationQuestion)item, repeatStack);
                }
                else if (item is AddressQuestion)
                {
                    BindNode(bindingContext, (AddressQuestion)item, repeatStack);
                }
                else if (item is Cybevex.QAWizard.SimpleLogicQuestion)
                {
                    BindNode(bindingContext, (Cybevex.QAWizard.SimpleLogicQuestion)item, repeatStack);
                }
            }
        }

        /// <summary>
        /// Binds a repeated section row by row, in order. For each row it pushes the stored Index,
        /// so IdFor includes the row number, and then binds the children found in that row's own
        /// map. Example: repeated page row 1 and section row 2 give a stack of [1, 2] while the
        /// row's questions bind. The pop afterwards restores the stack for the siblings that
        /// follow.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Section item, Dictionary<ILayoutNode, Object> editableItems, Stack<int> repeatStack, ControllerContext controllerContext)
        {
            // GetEditableItems always replaces a repeated section's null with this map, and only
            // repeated sections are sent here, so the cast holds.
            Dictionary<RepeatRow, PreviousRepeatStructure> editableRepeatRows = (Dictionary<RepeatRow, PreviousRepeatStructure>)editableItems[item];

            for (int j = 0; j < item.Rows.Count; j++)
            {
                if (editableRepeatRows.ContainsKey(item.Rows[j]))
                {
                    PreviousRepeatStructure row = editableRepeatRows[item.Rows[j]];
                    repeatStack.Push(row.Index);
                    foreach (ILayoutNode rowItem in item.Rows[j].Children)
                    {
                        if (row.Children.ContainsKey(rowItem))
                        {
                            BindNode(bindingContext, rowItem, row.Children, repeatStack, controllerContext);
                        }
                    }
                    // The pop must match the push. Without it, later sibling nodes would get form
                    // ids that still include this row's index.
                    repeatStack.Pop();
                }
            }
        }

        /// <summary>
        /// Visits each child of the group that is in the map. Inactive TabPages are keys themselves
        /// but their children are not, so only the active page's questions are bound.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, TabGroup item, Dictionary<ILayoutNode, Object> editableItems, Stack<int> repeatStack, ControllerContext controllerContext)
        {
            foreach (ILayoutNode layoutItem in ((IContainer)item).Children) //Items which are in the editableItems have been inspected so to speak
            {
                if (editableItems.ContainsKey(layoutItem))
                {
                    BindNode(bindingContext, layoutItem, editableItems, repeatStack, controllerContext);
                }
            }
        }

        /// <summary>
        /// Overwrites the fields of SelectedAddress in place from form fields named with the
        /// question id plus a suffix; a missing field sets its property to null. Then it sets the
        /// address-book flags, merges the custom fields configured for the business unit, raises
        /// the change event and optionally validates.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, AddressQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            AddressBookItem address = item.SelectedAddress;
            address.Prefix = bindingContext.ValueProvider.GetString(questionId + "_Prefix");
            address.FirstName = bindingContext.ValueProvider.GetString(questionId + "_FirstName");
            address.LastName = bindingContext.ValueProvider.GetString(questionId + "_LastName");
            // The parts are joined with single spaces and then trimmed at both ends. Example:
            // prefix "P", empty first name and last name "L" give "P  L"; the inner double space
            // stays. A null prefix gives " X Y", which trims to "X Y".
            address.FullName = address.Prefix + " " + address.FirstName + " " + address.LastName;
            address.FullName = address.FullName.Trim();
            address.Title = bindingContext.ValueProvider.GetString(questionId + "_Title");
            address.Organisation = bindingContext.ValueProvider.GetString(questionId + "_Organisation");
            address.PhoneNumber = bindingContext.ValueProvider.GetString(questionId + "_PhoneNumber");
            address.FaxNumber = bindingContext.ValueProvider.GetString(questionId + "_FaxNumber");
            address.EmailAddress = bindingContext.ValueProvider.GetString(questionId + "_EmailAddress");
            address.StreetAddress.Address1 = bindingContext.ValueProvider.GetString(questionId + "_StreetAddress1");
            address.StreetAddress.Address2 = bindingContext.ValueProvider.GetString(questionId + "_StreetAddress2");
            address.StreetAddress.Suburb = bindingContext.ValueProvider.GetString(questionId + "_StreetSuburb");
            address.StreetAddress.State = bindingContext.ValueProvider.GetString(questionId + "_StreetState");
            address.StreetAddress.Postcode = bindingContext.ValueProvider.GetString(questionId + "_StreetPostCode");
            address.StreetAddress.Country = bindingContext.ValueProvider.GetString(questionId + "_StreetCountry");
            address.PostalAddress.Address1 = bindingContext.ValueProvider.GetString(questionId + "_PostalAddress1");
            address.PostalAddress.Address2 = bindingContext.ValueProvider.GetString(questionId + "_PostalAddress2");
            address.PostalAddress.Suburb = bindingContext.ValueProvider.GetString(questionId + "_PostalSuburb");
            address.PostalAddress.State = bindingContext.ValueProvider.GetString(questionId + "_PostalState");
            address.PostalAddress.Postcode = bindingContext.ValueProvider.GetString(questionId + "_PostalPostCode");
            address.PostalAddress.Country = bindingContext.ValueProvider.GetString(questionId + "_PostalCountry");

            // AddToAddressBook is set only when the new-address radio posts "True" and the save
            // checkbox posts any value that is not empty.
            if (bindingContext.ValueProvider.GetString(questionId + "_rdoAddressNew") == "True")
            {
                item.AddToAddressBook = !string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_chkAddressSave"));
            }
            else
            {
                item.AddToAddressBook = false;
            }

            if (bindingContext.ValueProvider.GetString(questionId + "_rdoAddressNew") != "True")
            {
                // The posted list index is zero-based and stored plus one, so index 0 becomes 1,
                // and 0 means that a new address is being entered. A missing list value converts
                // to 0 and so stores 1.
                item.SelectedAddressBookItem = CInt(bindingContext.ValueProvider.GetString(questionId + "_lstAddressBook")) + 1;
            }
            else
            {
                item.SelectedAddressBookItem = 0;
            }

            // For each configured custom field, the posted hidden id is matched against the
            // address's existing custom field entries. Matching entries are updated, and a new
            // entry is added when none matches. How the value is stored depends on the field's
            // ValidationType: None keeps the raw text, Date is reformatted, and any other type
            // takes the separate ValueHid field.
            foreach (CustomField cf in ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.Address, item.WizardFragment.WizardSession.BusinessUnitGuid))
            {
                int existingCustomFieldId = 0;
                bool found = false;
                // When the hidden id field is missing or empty, existingCustomFieldId stays 0 and
                // matching is done with 0.
                if (!string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_C" + cf.Id + "hidCustomFieldID")))
                {
                    existingCustomFieldId = CInt(bindingContext.ValueProvider.GetString(questionId + "_C" + cf.Id + "hidCustomFieldID"));
                }
                string value = bindingContext.ValueProvider.GetString(questionId + "_C" + cf.Id + "Value");
                

                // Every entry whose CustomFieldId equals the posted id is updated, and found stops
                // a duplicate entry being added below.
                foreach (AddressCustomField acf in address.CustomFields)
                {
                    if (existingCustomFieldId == acf.CustomFieldId)
                    {
                        if(cf.ValidationType == ValidationType.None)
                        {
                            acf.Value = value;
                        }
                        else if(cf.ValidationType == ValidationType.Date)
                        {
                            if(String.IsNullOrEmpty(value))
                            {
                                acf.Value = String.Empty;
                            }
                            else
                            {
                                DateTime date = DateTime.MinValue;
                                // The date text is parsed in the current culture and the session's
                                // local time zone, then stored as four-digit year, month and day
                                // joined by hyphens in the invariant culture. If parsing fails,
                                // the existing value is left unchanged.
                                if(DateHelper.TryParseDate(value,
                                        ref date,
                                        item.WizardFragment.WizardSession.LocalTimezone,
                                        System.Globalization.CultureInfo.CurrentCulture))
                                {
                                    acf.Value = date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                                }
                            }
                        }
                        else
                        { 
                            acf.Value = bindingContext.ValueProvider.GetString(questionId + "_C" + cf.Id + "ValueHid");
                        }
                        found = true;
                    }
                }
                if (found == false)
                {
                    AddressCustomField acf = new AddressCustomField();
                    // The new entry's own id is the negated posted id, and the posted id itself
                    // becomes its CustomFieldId; for example, a posted 7 gives -7 and 7. It
                    // belongs to the current address's AddressId.
                    acf.AddressCustomFieldId = -existingCustomFieldId;
                    acf.CustomFieldId = existingCustomFieldId;
                    acf.AddressId = address.AddressId;
                    if (cf.ValidationType == ValidationType.None)
                    {
                        acf.Value = value;
                    }
                    else if (cf.ValidationType == ValidationType.Date)
                    {
                        if (String.IsNullOrEmpty(value))
                        {
                            acf.Value = String.Empty;
                        }
                        else
                        {
                            DateTime date = DateTime.MinValue;
                            // The date is handled the same way as for an existing entry, but when
                            // parsing fails Value is not assigned on the new entry at all.
                            if (DateHelper.TryParseDate(value,
                                    ref date,
                                    item.WizardFragment.WizardSession.LocalTimezone,
                                    System.Globalization.CultureInfo.CurrentCulture))
                            {
                                acf.Value = date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                            }
                        }
                    }
                    else
                    {
                        acf.Value = bindingContext.ValueProvider.GetString(questionId + "_C" + cf.Id + "ValueHid");
                    }
                    address.CustomFields.Add(acf);
                }
            }

            // The address object is edited in place rather than assigned, so the change is
            // signalled by this explicit call. It fires on every bind, whether or not any field
            // differs.
            item.RaiseValueChanged();
            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(IdHelper.IdFor(item, repeatStack), item.LastValidationMessage);
            }
        }

        /// <summary>
        /// A missing _change field, or one equal to "1", means bind; any other value, such as "0",
        /// leaves the answers and IsValueSet untouched and skips validation. The posted value is a
        /// comma list of answer IDs, and each answer is selected exactly when its ID string appears
        /// in the list. Example: "3,7" selects answers 3 and 7 and clears all others; an empty
        /// value clears every answer.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.GroupLogicQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            string selectedAnswers = bindingContext.ValueProvider.GetString(questionId);
            string changed = bindingContext.ValueProvider.GetString(questionId + "_change");
            if (changed == null || changed == "1")
            {
                item.IsValueSet = true;
                if (string.IsNullOrEmpty(selectedAnswers))
                {
                    foreach (Answer answer in item.Answers)
                    {
                        answer.Selected = false;
                    }
                }
                else
                {
                    string[] ans = selectedAnswers.Split(',');
                    foreach (Answer answer in item.Answers)
                    {
                        answer.Selected = ans.Contains(answer.ID.ToString());
                    }
                }
                if (ValidateWizard && !item.Validate(true))
                {
                    bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
                }
            }
        }

        /// <summary>
        /// A missing or empty value sets false, and any other text goes through
        /// GeneralFunctions.ToBool. There is no change gating and no validation here.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.SimpleLogicQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            string selectedValue = bindingContext.ValueProvider.GetString(questionId);
            if (string.IsNullOrEmpty(selectedValue))
            {
                item.Value = false;
            }
            else
            {
                item.Value = GeneralFunctions.ToBool(selectedValue);
            }
        }

        /// <summary>
        /// The value is replaced only when _change is missing or "1", and the posted text is
        /// converted according to the model's ValidationType. Validation runs on every bind, even
        /// when the value was left alone.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.UserPromptQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            string changed = bindingContext.ValueProvider.GetString(questionId + "_change");
            if (changed == null || changed == "1")
            {
                string selectedValue = bindingContext.ValueProvider.GetString(questionId);
                // Decimal: the text is parsed in the current culture with NumberStyles.Any, then
                // round-tripped through the format "0.###############". This drops trailing zeros
                // and caps the value at 15 decimal places, so a posted "1.50" under a culture
                // whose decimal separator is '.' becomes 1.5m. If parsing throws, the raw text is
                // stored instead.
                if (item.UserPromptQuestionModel.ValidationType == ValidationType.Decimal  && IsNumeric(selectedValue))
                {
                    try
                    {
                        decimal newValue = decimal.Parse(selectedValue, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture);
                        item.Value = decimal.Parse(newValue.ToString("0.###############", System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        item.Value = selectedValue;
                    }
                }
                else if (item.UserPromptQuestionModel.ValidationType == ValidationType.Money)
                {
                    decimal newValue;
                    // Money: the text is parsed with Currency style in the question's
                    // CurrencyCulture and rounded to DecimalPlaces. Math.Round rounds midpoints to
                    // even here, so with 2 places 2.345 becomes 2.34 and 2.355 becomes 2.36;
                    // trailing zeros are then dropped as for decimals. Text that cannot be parsed
                    // is stored raw.
                    if (decimal.TryParse(selectedValue, System.Globalization.NumberStyles.Currency, item.CurrencyCulture, out newValue))
                    {
                        newValue = Math.Round(newValue, item.UserPromptQuestionModel.DecimalPlaces);
                        item.Value = decimal.Parse(newValue.ToString("0.###############", System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        item.Value = selectedValue;
                    }
                }
                else if (item.UserPromptQuestionModel.ValidationType == ValidationType.Date)
                {
                    DateTime dt = DateTime.MinValue;
                    // Date: on success the parsed DateTime is stored, using the session's local
                    // time zone and the current culture; otherwise the raw text is stored.
                    if(DateHelper.TryParseDate(
                        selectedValue,
                        ref dt,
                        item.WizardFragment.WizardSession.LocalTimezone,
                        System.Globalization.CultureInfo.CurrentCulture))
                    {
                        item.Value = dt;
                    }
                    else
                    {
                        item.Value = selectedValue;
                    }
                }
                else if (item.UserPromptQuestionModel.ValidationType == ValidationType.TimeOfDay)
                {
                    // TimeOfDay: text already shaped as two-digit hours, a colon and two-digit
                    // minutes passes through unchanged. Other text is parsed in the current
                    // culture, with white space allowed and no current date filled in, and then
                    // rewritten as 24-hour HH:mm. For example, "2:30 PM" in an English (US)
                    // culture becomes "14:30". Text that cannot be parsed is stored raw.
                    if (System.Text.RegularExpressions.Regex.IsMatch(selectedValue, @"^[0-2][0-9]:[0-5][0-9]$"))
                    {
                        // Normalise HH:mm format
                        item.Value = selectedValue;
                    }
                    else
                    {
                        DateTime dt;
                        if (DateTime.TryParse(selectedValue, System.Globalization.CultureInfo.CurrentCulture, 
                            System.Globalization.DateTimeStyles.AllowLeadingWhite | System.Globalization.DateTimeStyles.AllowTrailingWhite | System.Globalization.DateTimeStyles.AllowInnerWhite | System.Globalization.DateTimeStyles.NoCurrentDateDefault,
                            out dt))
                        {
                            //normalise time values for all cultures
                            item.Value = dt.ToString("HH:mm");
                        }
                        else
                        {
                            item.Value = selectedValue;
                        }
                    }
                }
                else if(!(item.UserPromptQuestionModel.ValidationType == ValidationType.Postcode && selectedValue == @"######"))
                {
                    //postcode field will submit ###### as its raw value when no postcode is set
                    item.Value = selectedValue;
                }
            }

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
            }
        }

        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.RichTextQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            // The value is replaced only when the dirty flag posts exactly "true". This flag's
            // name puts "isDirty" before the question id, unlike the _change suffix used by other
            // questions.
            if (bindingContext.ValueProvider.GetString("isDirty" + questionId) == "true")
            {
                item.Value = bindingContext.ValueProvider.GetString(questionId);
            }

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
            }
        }

        /// <summary>
        /// No value is posted for this question; it only validates. Because nodes bind in layout
        /// order, it sees the values that this post has already bound to earlier nodes, but not the
        /// new values of later ones.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.ValidationQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
            }
        }

        /// <summary>
        /// Handles four display types: list displays, image or chart displays, scales and the
        /// signature control. Each branch binds only when user upload is off or the question holds
        /// a custom data set. Several branches accept a posted selection only if the stored one
        /// still matches what the page was rendered with. A matching clear action at the end drops
        /// CustomData, whatever the display type.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.DatasourceQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            Cybevex.QAWizard.Design.DatasourceQuestion model = (Cybevex.QAWizard.Design.DatasourceQuestion)item.QuestionModel;
            string repPath;
            if (item.LayoutRepeatParent != null)
            {
                repPath = item.LayoutRepeatParent.RepeatPath();
            }
            else
            {
                repPath = "";
            }
            //Get user search values
            if (item.QuestionModel.DisplayType == QuestionDisplayType.CheckBoxList || item.QuestionModel.DisplayType == QuestionDisplayType.MultiSelectListBox)
            {
                // For check-box and multi-select lists, UserFilters is rebuilt from scratch. Each
                // required key field of the data object that posts a value that is not empty
                // becomes one filter.
                if (model.AllowUserUpload == false || (model.AllowUserUpload == true && item.IsCustomDataSet))
                {
                    bool keyFieldChanged = false;
                    item.UserFilters = new List<Cybevex.QAWizard.UserFilter>();
                    List<Cybevex.Model.KeyField> keyFieldList = ServiceLocator.Current.GetInstance<IDataService>().GetRequiredKeyFields(model.DataObjectGuid);
                    if (keyFieldList != null)
                    {
                        foreach (Cybevex.Model.KeyField kf in keyFieldList)
                        {
                            // Set for every required key field that is listed, whether or not its
                            // posted value changed. It is therefore true whenever the data service
                            // returns at least one key field.
                            keyFieldChanged = true;
                            if (!string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_KeyField_" + kf.KeyFieldId)))
                            {
                                Cybevex.QAWizard.UserFilter uf = new Cybevex.QAWizard.UserFilter();
                                uf.Id = CInt(kf.KeyFieldId);
                                uf.Value = bindingContext.ValueProvider.GetString(questionId + "_KeyField_" + kf.KeyFieldId).ToString();
                                uf.FieldName = kf.Name;
                                item.UserFilters.Add(uf);
                            }
                        }
                    }
                    if (!string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex")))
                    {
                        if (item.QuestionModel.SelectionType != SelectionType.Multi)
                        {
                            // Example: stored 2 and posted 2 with key fields present means no
                            // assignment, only the explicit OnValueChanged. A posted 4 assigns
                            // SelectedIndex = 4 instead.
                            int selectedIndex = CInt(bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex"));

                            if (item.SelectedIndex != selectedIndex)
                            {
                                item.SelectedIndex = selectedIndex;
                            }
                            else if (keyFieldChanged)
                            {
                                //Only the keyfield has been updated so we must trigger value change to where it is referenced
                                item.OnValueChanged(new Cybevex.QAWizard.ValueChangedEventArgs(item.WizardFragment));
                            }
                        }
                        else
                        {
                            //If its a multi list box we receive a comma seperated list of indices
                            List<string> newIndices = bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex").Split(',').ToList<string>();
                            // The comparison is made before assigning, because afterwards the new
                            // list would always compare equal to itself.
                            bool sameSelection = item.IsSameSelection(newIndices);
                            item.SelectedIndices = newIndices;
                            if (sameSelection && keyFieldChanged)
                            {
                                //Only the keyfield has been updated so we must trigger value change to where it is referenced
                                item.OnValueChanged(new Cybevex.QAWizard.ValueChangedEventArgs(item.WizardFragment));
                            }
                        }
                    }
                    else
                    {
                        // A missing or empty selected-index field is treated as an empty
                        // selection.
                        List<string> newIndices = new List<string>();
                        bool sameSelection = item.IsSameSelection(newIndices);
                        item.SelectedIndices = newIndices;
                        if (sameSelection && keyFieldChanged)
                        {
                            //Only the keyfield has been updated so we must trigger value change to where it is referenced
                            item.OnValueChanged(new Cybevex.QAWizard.ValueChangedEventArgs(item.WizardFragment));
                        }
                    }
                }
            }
            else if (item.QuestionModel.DisplayType == QuestionDisplayType.Image || item.QuestionModel.DisplayType == QuestionDisplayType.ChartSelection)
            {
                string selectedIndex = bindingContext.ValueProvider.GetString(questionId);
                if (model.AllowUserUpload == false || (model.AllowUserUpload == true && item.IsCustomDataSet && selectedIndex != null))
                {
                    if (item.QuestionModel.SelectionType != SelectionType.Multi)
                    {
                        // Single selection: the posted index is accepted only when the stored
                        // SelectedIndex still equals the _Original value rendered with the page,
                        // CheckedFilters is true, and a value was posted. Example: rendered with 3
                        // and still 3, a posted 5 is stored; if the stored index has since become
                        // 1, the post is ignored.
                        string originalSelectedIndex = bindingContext.ValueProvider.GetString(questionId + "_Original");

                        if (item.SelectedIndex == CInt(originalSelectedIndex) && item.CheckedFilters == true && selectedIndex != null)
                        {
                            //only accept index if the source dropdown hasn't changed whilst waiting
                            item.SelectedIndex = CInt(selectedIndex);
                        }
                    }
                    else
                    {
                        // Multi selection, traced: with no original list and an original count of
                        // 4, a post of "0,1,2,3" matches the count and is cleared, so an empty
                        // list is stored. An empty post with an original count above 0 becomes
                        // ["None"] instead. In both cases the stored list changes only if the
                        // current selection matches the original list.
                        string originalIndices = bindingContext.ValueProvider.GetString(questionId + "_OriginalList");
                        string originalCount = bindingContext.ValueProvider.GetString(questionId + "_OriginalCount");
                        List<string> postedIndices = new List<string>();
                        List<string> originalIndexArray = new List<string>();
                        bool noneSelected = false;
                        if (!string.IsNullOrEmpty(selectedIndex))
                        {
                            postedIndices.AddRange(selectedIndex.Split(','));
                        }
                        if (postedIndices.Count == 0)
                        {
                            if (CInt(originalCount) > 0 || originalIndices == "None")
                            {
                                //all items were originally unchecked, soig is using None to denote this
                                postedIndices.Add("None");
                                noneSelected = true;
                            }
                        }
                        if (!string.IsNullOrEmpty(originalIndices))
                        {
                            originalIndexArray.AddRange(originalIndices.Split(','));
                        }
                        else if (noneSelected == false && CInt(originalCount) == postedIndices.Count)
                        {
                            //all items were originally checked, so ignore the posted list
                            postedIndices.Clear();
                        }
                        if (item.IsSameSelection(originalIndexArray) && item.CheckedFilters == true)
                        {
                            item.SelectedIndices = postedIndices;
                            //only accept index if the source dropdown hasn't changed whilst waiting				
                        }
                    }
                }
            }
            else if (item.QuestionModel.DisplayType == QuestionDisplayType.Scales)
            {
                //Keyfields to collect
                string[] onScreenKeyFields = null;
                if (model.AllowUserUpload == false || (model.AllowUserUpload == true && item.IsCustomDataSet))
                {
                    // _hidKeyFields holds entries separated by '|', each written as field id, '*',
                    // value. Example: "5*abc|6*" gives one filter, id 5 with value "abc", and
                    // field 6 is skipped because its value is empty. Each filter's FieldName is
                    // looked up by id in the required key field list.
                    if (bindingContext.ValueProvider.GetString(questionId + "_hidKeyFields") != "")
                    {
                        onScreenKeyFields = bindingContext.ValueProvider.GetString(questionId + "_hidKeyFields").Split('|');
                    }

                    item.UserFilters = new List<Cybevex.QAWizard.UserFilter>();
                    List<Cybevex.Model.KeyField> keyFieldList = ServiceLocator.Current.GetInstance<IDataService>().GetRequiredKeyFields(model.DataObjectGuid);
                    if (onScreenKeyFields != null)
                    {
                        foreach (string keyField in onScreenKeyFields)
                        {
                            Cybevex.QAWizard.UserFilter uf = new Cybevex.QAWizard.UserFilter();
                            string fldId = keyField.Substring(0, keyField.IndexOf('*'));
                            string value = keyField.Substring(keyField.IndexOf('*') + 1);
                            if (!string.IsNullOrEmpty(value))
                            {
                                uf.Id = CInt(fldId);
                                uf.Value = value;
                                uf.FieldName = keyFieldList.Find(kf => kf.KeyFieldId == CInt(fldId)).Name;
                                item.UserFilters.Add(uf);
                            }
                        }
                    }
                    // Single selection takes the posted index only when _hidSelectedIndex_Original
                    // equals the stored index. Multi selection requires the stored indices joined
                    // with commas to equal that same original string, and CheckedFilters to be
                    // true. An empty post clears SelectedIndices with no such check.
                    string originalSelection = bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex_Original");
                    if (!string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex")))
                    {
                        if (item.QuestionModel.SelectionType != SelectionType.Multi)
                        {
                            if (CInt(originalSelection) == item.SelectedIndex)
                            {
                                item.SelectedIndex = CInt(bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex"));
                            }
                        }
                        else
                        {
                            List<string> newIndices = new List<string>();
                            newIndices.AddRange(bindingContext.ValueProvider.GetString(questionId + "_hidSelectedIndex").Split(','));
                            if (string.Join(",", item.SelectedIndices.ToArray()) == originalSelection && item.CheckedFilters == true)
                            {
                                item.SelectedIndices = newIndices;
                            }
                        }
                    }
                    else
                    {
                        item.SelectedIndices = new List<string>();
                    }
                }
            }
            else if (item.QuestionModel.DisplayType == QuestionDisplayType.SignatureControl)
            {
                string originalSelection = bindingContext.ValueProvider.GetString(questionId + "_Original");

                // The || short-circuits, so a value of "dirty" is never passed to CInt. The posted
                // display text is turned back into an index through the data source. If that
                // lookup throws, the exception is caught and the index is left as it was.
                if (originalSelection == "dirty" || item.SelectedIndex == CInt(originalSelection))
                {
                    if (item.CheckedFilters == true)
                    {
                        if (model.AllowUserUpload == false || (model.AllowUserUpload == true && item.IsCustomDataSet))
                        {
                            //Workaround as we don't have the first column here
                            try
                            {
                                item.SelectedIndex = item.DataSource.GetIndexByDisplayField(bindingContext.ValueProvider.GetString(questionId), false);
                            }
                            catch
                            {
                                //Ignore any invalid values as will get picked up during validation
                            }
                        }
                    }
                    //only accept index if the source dropdown hasn't changed whilst waiting
                }
            }

            // This runs after the display-type branches, so any selection bound from this same
            // post has already been applied before the uploaded custom data is dropped.
            if (bindingContext.ValueProvider.GetString("custAction") == "clear" + item.WizardFragment.InstanceId.ToString() + item.QuestionGuid.ToString() + repPath.ToString())
            {
                item.CustomData = null;
            }
        }

        /// <summary>
        /// A select action aimed at this question loads the chosen content item. Without one, the
        /// add-to-library checkbox, the new content name and, when _ShowPreview is posted, the
        /// preview text are read. A clear action is checked separately afterwards; since a select
        /// action starts with "select", it can never equal the clear text.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.ContentLibraryQuestion item, Stack<int> repeatStack)
        {
            string repPath = "";
            string questionId = IdHelper.IdFor(item, repeatStack);
            if (item.LayoutRepeatParent != null)
            {
                repPath = item.LayoutRepeatParent.RepeatPath();
            }
            string custAction = bindingContext.ValueProvider.GetString("custAction");
            if (custAction != null && custAction.StartsWith("select" + item.WizardFragment.InstanceId.ToString() + item.QuestionGuid.ToString() + repPath))
            {
                // The item guid is the text that follows the prefix and underscore; for example,
                // prefix + "_" + a guid string yields that guid. It must parse as a Guid.
                item.ContentItemGuid = new Guid(custAction.Substring(("select" + item.WizardFragment.InstanceId.ToString() + item.QuestionGuid.ToString() + repPath + "_").Length));
                item.ContentData = null;

                if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)item.QuestionModel).ContentTypeRestriction == ContentType.Text)
                {
                    // For text-only questions the item's text, looked up for the wizard's
                    // publisher, replaces the default; a null result leaves the default as it is.
                    string content = ServiceLocator.Current.GetInstance<IDataService>().GetContentItemText(item.ContentItemGuid, item.WizardFragment.WizardSession.WizardModel.PublishedBy);
                    if (content != null)
                    {
                        item.ResetDefault(content);
                    }
                }
            }
            else
            {
                item.AddToContentLibrary = !string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_chkAddToContentLibrary"));
                item.NewContentName = bindingContext.ValueProvider.GetString(questionId + "_txtContentName");

                if (!string.IsNullOrEmpty(bindingContext.ValueProvider.GetString(questionId + "_ShowPreview")))
                {
                    item.Value = bindingContext.ValueProvider.GetString(questionId + "_txtPreview");
                }
            }
            if (custAction == "clear" + item.WizardFragment.InstanceId.ToString() + item.QuestionGuid.ToString() + repPath)
            {
                item.ClearContent();
            }
        }

        /// <summary>
        /// Stores the raw posted value on every bind, with no change gating, so a missing field
        /// stores null.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, InkQuestion item, Stack<int> repeatStack)
        {
            string selectedIndex = bindingContext.ValueProvider.GetString(IdHelper.IdFor(item, repeatStack));
            item.Value = selectedIndex;

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(IdHelper.IdFor(item, repeatStack), item.LastValidationMessage);
            }
        }

        /// <summary>
        /// Gathers every form key that starts with the question id, using an ordinal prefix match,
        /// together with its value from the value provider. The keys come from Request.Form, so
        /// only form fields can match. The extension selected by CustomQuestionTypeId writes the
        /// collected values into item.Properties, and CheckChanged compares the result with the
        /// snapshot taken before.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.CustomQuestion item, Stack<int> repeatStack, ControllerContext controllerContext)
        {
            System.Collections.Specialized.NameValueCollection controlIds = new System.Collections.Specialized.NameValueCollection();
            string questionId = IdHelper.IdFor(item, repeatStack);            
            foreach(var key in controllerContext.HttpContext.Request.Form.Keys)
            {
                if(key.ToString().StartsWith(questionId, StringComparison.Ordinal))
                {
                    controlIds.Add(key.ToString(), bindingContext.ValueProvider.GetString(key.ToString()));
                }
            }
            // A new dictionary is copied from Attributes before the updater runs, so the entries
            // from before the update stay available for CheckChanged.
            Dictionary<Guid, Object> currentValues = new Dictionary<Guid, object>(item.Attributes);
            var updater = Cybevex.ExtensionService.ExtensionService.GetCustomQuestion(item.CustomQuestionModel.CustomQuestionTypeId, item.Properties);
            updater.UpdateAttributes(questionId, controlIds, item.Properties);
            item.CheckChanged(currentValues);

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
            }
        }

        /// <summary>
        /// Binds only when _change is missing or "1". Each coordinate that fails IsNumeric or
        /// throws on conversion stays 0. For example, a valid latitude with a missing longitude
        /// stores that latitude and 0. Validation runs on every bind.
        /// </summary>
        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.GeolocationQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            string changed = bindingContext.ValueProvider.GetString(questionId + "_change");
            if (changed == null || changed == "1")
            {
                string lat = bindingContext.ValueProvider.GetString(questionId + "_latitude");
                string lng = bindingContext.ValueProvider.GetString(questionId + "_longitude");
                decimal latitude = 0, longitude = 0;
                if (IsNumeric(lat))
                {
                    try
                    {
                        latitude = Convert.ToDecimal(lat);
                    }
                    catch
                    {
                        //Do not set value
                    }
                }
                if (IsNumeric(lng))
                {
                    try
                    {
                        longitude = Convert.ToDecimal(lng);
                    }
                    catch
                    {
                        //Do not set value
                    }
                }
                item.Value = new Cybevex.QAWizard.Location() { Latitude = latitude, Longitude = longitude };
            }

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
            }
        }

        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.NumericQuestion item, Stack<int> repeatStack)
        {
            string questionId = IdHelper.IdFor(item, repeatStack);
            string changed = bindingContext.ValueProvider.GetString(questionId + "_change");
            if (changed == null || changed == "1")
            {
                string selectedValue = bindingContext.ValueProvider.GetString(questionId + "_value");
                if (IsNumeric(selectedValue))
                {
                    try
                    {
                        // Parsed in the invariant culture with NumberStyles.Any, so '.' is the
                        // decimal point and ',' a group separator: "1,500" becomes 1500, unlike
                        // the current-culture parsing used for UserPromptQuestion decimals. Text
                        // that is not numeric, or fails to parse, is stored as a string.
                        decimal newValue = decimal.Parse(selectedValue, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                        item.Value = newValue;
                    }
                    catch
                    {
                        item.Value = selectedValue;
                    }
                }
                else
                {
                    item.Value = selectedValue;
                }
            }

            if (ValidateWizard && !item.Validate(true))
            {
                bindingContext.ModelState.AddModelError(questionId, item.LastValidationMessage);
            }
        }

        private void BindNode(ModelBindingContext bindingContext, Cybevex.QAWizard.ButtonQuestion item, Stack<int> repeatStack)
        {
            string selectedValue = bindingContext.ValueProvider.GetString(IdHelper.IdFor(item, repeatStack));
            item.IsValueSet = true;
            // IsValueSet is set on every bind. Only the exact text "True" is kept; anything else,
            // including a missing field, becomes "False".
            item.Value = (selectedValue == "True" ? selectedValue : "False");
        }

        /// <summary>
        /// Convert.ToInt32 on an object turns null into 0 and parses a string in the current
        /// culture. It throws FormatException on text that is not numeric.
        /// </summary>
        private int CInt(object value) { return Convert.ToInt32(value); }
        private bool IsNumeric(object value) { return Functions.IsNumeric(value); }
        #endregion
    }
}
