/*
 * Turns the wizard's design model into LINQ to XML: repeat placeholders, fragment documents with
 * their inputs and outputs, document placeholders, workflow states with their escalations and
 * transitions, parallel sections and protected fields. Most methods take a parent XElement and a
 * collection and append one child element per item. CreateStateNode and CreateParallelNode return
 * a new element instead, and CreateParallelNode recurses through nested sections, calling
 * CreateStateNode for each state. The same rule runs throughout: an attribute whose value is the
 * default (Bookmark type, empty Guid, empty string, false flag, resource default text) is left
 * out, so a missing attribute means the default.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Globalization;
using System.Xml.Linq;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard.Design
{
	public partial class WizardController
	{
        /// <summary>
        /// Writes one RepeatPlaceholder element per reference, in list order. TypeId is written
        /// only for non-Bookmark types, so an element without TypeId stands for a plain bookmark.
        /// An empty list adds nothing to xmlParent.
        /// </summary>
        private void CreateRepeatPlaceholders(XElement xmlParent, List<PlaceholderReference> placeholders)
        {
            foreach (PlaceholderReference placeholder in placeholders)
            {
                XElement phElement = new XElement("RepeatPlaceholder");
                phElement.Add(new XAttribute("Name", placeholder.Name));
                if (placeholder.Type != PlaceholderType.Bookmark)
                {
                    phElement.Add(new XAttribute("TypeId", (int)placeholder.Type));
                }

                xmlParent.Add(phElement);
            }
        }

        /// <summary>
        /// Emits one FragmentDocument per entry and nests that document's placeholders inside it
        /// through AddFragmentPlaceholderNode. multiDoc is passed straight through and only decides
        /// whether each placeholder carries a DocumentGuid. The parent gains the document element
        /// only after all its placeholders have been attached.
        /// </summary>
        private void AddFragmentDocumentsNode(XElement parent, List<FragmentDocument> documents, bool multiDoc)
        {
            foreach (FragmentDocument document in documents)
            {
                XElement documentElem = new XElement("FragmentDocument");
                documentElem.Add(new XAttribute("DocumentGuid", document.DocumentGuid.ToString()));

                // The enum is cast to int and then formatted, so the attribute holds the numeric
                // value rather than the member name.
                documentElem.Add(new XAttribute("FormatType", ((int)document.FormatType).ToString()));
                // Both conditions must hold. A document flagged as an attachment whose
                // AttachmentFormat is None is written exactly like a non-attachment, with neither
                // IsAttachment nor Format.
                if (document.IsAttachment && document.AttachmentFormat != OutputType.None)
                {
                    documentElem.Add(new XAttribute("IsAttachment", "1"));
                    documentElem.Add(new XAttribute("Format", ((int)document.AttachmentFormat).ToString()));
                }

                foreach (Placeholder placeholder in document.Placeholders)
                {
                    AddFragmentPlaceholderNode(documentElem, placeholder, multiDoc);
                }

                parent.Add(documentElem);
            }
        }

        /// <summary>
        /// Writes one Input element per routing option. Id comes from ElementTypeId, not from the
        /// option's own Guid, and InputSourceTypeId is always present as the numeric source type.
        /// The question, answer, field name and fixed value attributes appear only when set, so an
        /// input taken from a fixed value usually carries just Id, InputSourceTypeId and
        /// InputFixedValue.
        /// </summary>
        private void AddFragmentInputsNode(XElement parent, RoutingOptionCollection inputs)
        {
            foreach (RoutingOption input in inputs)
            {
                XElement inputElem = new XElement("Input");
                inputElem.Add(new XAttribute("Id", input.ElementTypeId.ToString()));
                inputElem.Add(new XAttribute("InputSourceTypeId", (int)input.SourceType));
                if (input.QuestionGuid != Guid.Empty)
                {
                    inputElem.Add(new XAttribute("InputQuestionGuid", input.QuestionGuid.ToString()));
                }
                if (input.AnswerGuid != Guid.Empty)
                {
                    inputElem.Add(new XAttribute("InputAnswerGuid", input.AnswerGuid.ToString()));
                }
                if (!string.IsNullOrEmpty(input.FieldName))
                {
                    inputElem.Add(new XAttribute("InputFieldName", input.FieldName));
                }
                if (!string.IsNullOrEmpty(input.FixedValue))
                {
                    inputElem.Add(new XAttribute("InputFixedValue", input.FixedValue));
                }

                parent.Add(inputElem);
            }
        }

        /// <summary>
        /// Emits an Output element only for outputs that have something to carry. For example, an
        /// output with zero placeholders and zero response metadata fields produces no element at
        /// all. An output with two placeholders and one field produces one Output holding two
        /// Bookmark children followed by one ResponseMetadataField.
        /// </summary>
        private void AddFragmentOutputsNode(XElement parent, List<FragmentOutput> outputs, bool multiDoc)
        {
            foreach (FragmentOutput output in outputs)
            {
                if (output.Placeholders.Count > 0 || output.ResponseMetadataFields.Count > 0)
                {
                    XElement outputElem = new XElement("Output");
                    outputElem.Add(new XAttribute("Id", output.OutputGuid.ToString()));

                    foreach (Placeholder placeholder in output.Placeholders)
                    {
                        AddFragmentPlaceholderNode(outputElem, placeholder, multiDoc);
                    }

                    // Metadata fields are appended after the placeholders, so within an Output
                    // every Bookmark child comes before any ResponseMetadataField child.
                    foreach(var metaField in output.ResponseMetadataFields)
                    {
                        AddResponseMetadataNode(outputElem, metaField);
                    }

                    parent.Add(outputElem);
                }
            }
        }

        /// <summary>
        /// Full serializer for the wizard's own placeholders, writing one Bookmark element each.
        /// Compared with AddFragmentPlaceholderNode it adds ReverseHideValue, InstanceId, image
        /// scale, XML namespace, behaviour and style. It also locates the document differently:
        /// source is consulted so that placeholders in the wizard's first document can omit
        /// DocumentGuid.
        /// </summary>
        private void AddPlaceholderNode(XElement parent, List<Placeholder> placeholders, bool multiDoc, Wizard source)
        {
            foreach (Placeholder placeholder in placeholders)
            {
                XElement placeholderElement = new XElement("Bookmark");

                placeholderElement.Add(new XAttribute("Name", placeholder.Name));

                // The close-gap placeholder's type is read from its Type property and follows the
                // same rule as TypeId: Bookmark is implied when CloseGapType is absent.
                if (placeholder.HasCloseGap)
                {
                    placeholderElement.Add(new XAttribute("CloseGapBookmark", placeholder.CloseGapPlaceholder.Name));
                    if (placeholder.CloseGapPlaceholder.Type != PlaceholderType.Bookmark)
                    {
                        placeholderElement.Add(new XAttribute("CloseGapType", (int)placeholder.CloseGapPlaceholder.Type));
                    }
                }

                // External placeholders never get a DocumentGuid, even in a multi-document wizard,
                // because this branch is taken first.
                if (placeholder.External)
                {
                    placeholderElement.Add(new XAttribute("External", "True"));
                }
                else if (multiDoc || 
                    source.Documents.Count == 0 ||
                    placeholder.DocumentGuid != source.Documents[0].DocumentGuid)
                {
                    placeholderElement.Add(new XAttribute("DocumentGuid", placeholder.DocumentGuid.ToString()));
                }

                if (placeholder.ReverseHideValue)
                {
                    placeholderElement.Add(new XAttribute("ReverseHideValue", "True"));
                }

                if (placeholder.ContentId != Guid.Empty)
                {
                    placeholderElement.Add(new XAttribute("InstanceId", placeholder.ContentId.ToString()));
                }

                // A scale of 0 means unset and is omitted. Invariant formatting keeps the decimal
                // separator a dot, so 1.5 is written as "1.5" whatever the current culture.
                if (placeholder.ContentImageScale != 0)
                {
                    placeholderElement.Add(new XAttribute("ContentImageSizeScale", placeholder.ContentImageScale.ToString(NumberFormatInfo.InvariantInfo)));
                }

                if (placeholder.PlaceholderType != PlaceholderType.Bookmark)
                {
                    placeholderElement.Add(new XAttribute("TypeId", (int)placeholder.PlaceholderType));
                }

                if (!string.IsNullOrEmpty(placeholder.XmlNamespace))
                {
                    placeholderElement.Add(new XAttribute("XmlNamespace", placeholder.XmlNamespace));
                }

                // Behaviour is stored as its numeric value and only when it differs from Default.
                if (placeholder.Behaviour != PlaceholderBehaviour.Default)
                {
                    placeholderElement.Add(new XAttribute("Behaviour", (int)placeholder.Behaviour));
                }

                if (!string.IsNullOrEmpty(placeholder.StyleName))
                {
                    placeholderElement.Add(new XAttribute("StyleName", placeholder.StyleName));
                }

                parent.Add(placeholderElement);
            }
        }

        /// <summary>
        /// Reduced Bookmark writer used for placeholders inside fragment documents and outputs. It
        /// writes name, close gap, external or document Guid, and type only. The document Guid
        /// depends on multiDoc alone, with no comparison against a first document.
        /// </summary>
        private void AddFragmentPlaceholderNode(XElement parent, Placeholder placeholder, bool multiDoc)
        {
            XElement placeholderElement = new XElement("Bookmark");

            placeholderElement.Add(new XAttribute("Name", placeholder.Name));

            if (placeholder.HasCloseGap)
            {
                placeholderElement.Add(new XAttribute("CloseGapBookmark", placeholder.CloseGapPlaceholder.Name));
                if (placeholder.CloseGapPlaceholder.Type != PlaceholderType.Bookmark)
                {
                    placeholderElement.Add(new XAttribute("CloseGapType", (int)placeholder.CloseGapPlaceholder.Type));
                }
            }

            if (placeholder.External)
            {
                // Convert.ToString on true yields "True", the same text AddPlaceholderNode writes
                // as a literal for external placeholders.
                placeholderElement.Add(new XAttribute("External", Convert.ToString(placeholder.External)));
            }
            else if (multiDoc)
            {
                placeholderElement.Add(new XAttribute("DocumentGuid", placeholder.DocumentGuid.ToString()));
            }

            if (placeholder.PlaceholderType != PlaceholderType.Bookmark)
            {
                placeholderElement.Add(new XAttribute("TypeId", (int)placeholder.PlaceholderType));
            }

            parent.Add(placeholderElement);
        }

        /// <summary>
        /// The element carries only the field's Guid. Any other data on the field is not written
        /// here.
        /// </summary>
        private void AddResponseMetadataNode(XElement parent, ResponseMetadataField responseMetdataField)
        {
            XElement placeholderElement = new XElement("ResponseMetadataField");

            placeholderElement.Add(new XAttribute("Guid", responseMetdataField.ResponseMetadataFieldGuid.ToString()));

            parent.Add(placeholderElement);
        }

        /// <summary>
        /// Builds a State element from a workflow state. Attributes come first, followed by one
        /// Escalation child per escalation and one Transition child per transition. Attribute
        /// values are also copied into those child elements. The element is returned rather than
        /// attached, so the caller decides where it goes, as CreateParallelNode does.
        /// </summary>
        private XElement CreateStateNode(WorkflowState state)
        {
            XElement stateElement = new XElement("State");
            stateElement.Add(new XAttribute("ID", state.Id.ToString()));

            // Finish states are written without a Name attribute; every other state gets one.
            if (!(state is FinishWorkflowState))
            {
                stateElement.Add(new XAttribute("Name", state.Name));
            }

            // The numeric transition type is written only when it is not Single, so an absent
            // TransitionType reads as Single.
            if (state.TransitionType != StateTransitionType.Single)
            {
                stateElement.Add(new XAttribute("TransitionType", (int)state.TransitionType));
            }

            if (state.AllowCancellation)
            {
                stateElement.Add(new XAttribute("AllowCancellation", "True"));
            }

            // Only the Days and QuestionReference due types produce attributes. Any other due type
            // writes no due information, and WorkingDays for the state is written only in the Days
            // case.
            if (state.DueType == WorkflowStateDueType.Days)
            {
                stateElement.Add(new XAttribute("DueAfter", state.DueAfter.ToString()));
                if (state.WorkingDays)
                {
                    stateElement.Add(new XAttribute("WorkingDays", "1"));
                }
            }
            else if (state.DueType == WorkflowStateDueType.QuestionReference)
            {
				// Question and answer references are checked separately, so a question reference
				// can be written without an answer reference.
				if (state.DueDateQuestionReference != Guid.Empty)
				{
					stateElement.Add(new XAttribute("DueDateQR", state.DueDateQuestionReference.ToString()));
				}

				if (state.DueDateAnswerReference != Guid.Empty)
				{
					stateElement.Add(new XAttribute("DueDateAR", state.DueDateAnswerReference.ToString()));
				}
			}

            // A null escalation list is skipped; an empty one also adds nothing.
            if (state.EscalationList != null)
            {
                foreach (Escalation escalation in state.EscalationList)
                {
                    XElement escalationElement = new XElement("Escalation");
                    escalationElement.Add(new XAttribute("Name", escalation.Name));
                    // TypeId here comes from the escalation type's RoutingTypeId, not from an enum
                    // cast.
                    escalationElement.Add(new XAttribute("TypeId", escalation.Type.RoutingTypeId.ToString()));

                    // An escalation is initialised either from a question or after a delay. The
                    // question branch writes ExpireDateQR unconditionally and ExpireDateAR only
                    // when set. The other branch writes InitiateType and ExpireAfter, never both
                    // sets.
                    if (escalation.InitialisationType == EscalationInitialisationType.QuestionReference)
                    {
                        escalationElement.Add(new XAttribute("ExpireDateQR", escalation.ExpiryDateQuestionReference.ToString()));
                        if (escalation.ExpiryDateAnswerReference != Guid.Empty)
                        {
                            escalationElement.Add(new XAttribute("ExpireDateAR", escalation.ExpiryDateAnswerReference.ToString()));
                        }
                    }
                    else
                    {
                        // Enum ToString writes the member name, unlike the numeric casts used for
                        // TypeId and similar attributes elsewhere.
                        escalationElement.Add(new XAttribute("InitiateType", escalation.InitialisationType.ToString()));
                        escalationElement.Add(new XAttribute("ExpireAfter", escalation.ExpireAfter.ToString()));
                    }

                    if (escalation.WorkingDays)
                    {
                        escalationElement.Add(new XAttribute("WorkingDays", "1"));
                    }

                    // Escalation inputs follow the same optional-attribute rules as fragment
                    // inputs. They also carry the option's own RoutingOptionGuid and use
                    // Escalation-prefixed attribute names.
                    foreach (RoutingOption option in escalation.EscalationInputs)
                    {
                        XElement inputElement = new XElement("EscalationInput");
                        inputElement.Add(new XAttribute("EscalationInputGuid", option.RoutingOptionGuid.ToString()));
                        inputElement.Add(new XAttribute("EscalationInputTypeId", option.ElementTypeId.ToString()));

                        inputElement.Add(new XAttribute("EscalationInputSourceTypeId", (int)option.SourceType));
                        if (!string.IsNullOrEmpty(option.FixedValue))
                        {
                            inputElement.Add(new XAttribute("EscalationInputValue", option.FixedValue));
                        }
                        if (option.QuestionGuid != Guid.Empty)
                        {
                            inputElement.Add(new XAttribute("EscalationInputQuestionReference", option.QuestionGuid.ToString()));
                        }
                        if (option.AnswerGuid != Guid.Empty)
                        {
                            inputElement.Add(new XAttribute("EscalationInputAnswerReference", option.AnswerGuid.ToString()));
                        }
                        if (!String.IsNullOrEmpty(option.FieldName))
                        {
                            inputElement.Add(new XAttribute("EscalationInputFieldName", option.FieldName));
                        }

                        escalationElement.Add(inputElement);
                    }

                    // Recurrence is written only when Recurs is true. Frequency and Interval are
                    // always included; ByDay, ByMonthDay and BySetPosition only when non-empty or
                    // positive.
                    if (escalation.Recurs)
                    {
                        XElement recurrenceElement = new XElement("Recurrence");
                        recurrenceElement.Add(new XAttribute("Frequency", escalation.Recurrence.Frequency.ToString()));
                        recurrenceElement.Add(new XAttribute("Interval", escalation.Recurrence.Interval.ToString()));
                        if (escalation.Recurrence.ByDay.Count > 0)
                        {
                            // List values are joined with commas and no spaces. For example,
                            // ByMonthDay values 1 and 15 become "1,15".
                            recurrenceElement.Add(new XAttribute("ByDay", string.Join(",", escalation.Recurrence.ByDay.ToArray())));
                        }
                        if (escalation.Recurrence.ByMonthDay.Count > 0)
                        {
                            recurrenceElement.Add(new XAttribute("ByMonthDay", string.Join(",", escalation.Recurrence.ByMonthDay.ToArray())));
                        }
                        if (escalation.Recurrence.BySetPosition > 0)
                        {
                            recurrenceElement.Add(new XAttribute("BySetPosition", escalation.Recurrence.BySetPosition.ToString()));
                        }
                        // Only one way of ending the recurrence is written, chosen in this order:
                        // repeat count, then repeat days, then date question. For example,
                        // RepeatCount 3 with RepeatDays 10 writes RepeatOccurences="3" and drops
                        // RepeatDays, along with the recurrence's WorkingDays flag, which belongs
                        // to the days branch.
                        if (escalation.Recurrence.RepeatCount > 0)
                        {
                            recurrenceElement.Add(new XAttribute("RepeatOccurences", escalation.Recurrence.RepeatCount.ToString()));
                        }
                        else if (escalation.Recurrence.RepeatDays > 0)
                        {
                            recurrenceElement.Add(new XAttribute("RepeatDays", escalation.Recurrence.RepeatDays.ToString()));
                            if (escalation.Recurrence.WorkingDays)
                            {
                                recurrenceElement.Add(new XAttribute("WorkingDays", "1"));
                            }
                        }
                        else if (escalation.Recurrence.RecurDateQuestionReference != Guid.Empty)
                        {
                            recurrenceElement.Add(new XAttribute("RecurDateQR", escalation.Recurrence.RecurDateQuestionReference.ToString()));

                            if (escalation.Recurrence.RecurDateAnswerReference != Guid.Empty)
                            {
                                recurrenceElement.Add(new XAttribute("RecurDateAR", escalation.Recurrence.RecurDateAnswerReference.ToString()));
                            }
                        }

                        escalationElement.Add(recurrenceElement);
                    }

                    // Conditions go inside the Escalation element after its inputs and recurrence.
                    AddConditionsNode(escalationElement, escalation.Conditions);

                    stateElement.Add(escalationElement);
                }
            }

            // A null transition list is skipped like a null escalation list.
            if (state.Transitions != null)
            {
                foreach (StateTransition transition in state.Transitions)
                {
                    XElement transitionElement = new XElement("Transition");
                    transitionElement.Add(new XAttribute("StateId", transition.StateId.ToString()));

                    // SendTo is always written as a number. SendToType is written only when it is
                    // not Specified.
                    transitionElement.Add(new XAttribute("SendTo", (int)transition.SendTo));
                    if (transition.SendToType != StateTransitionSendToType.Specified)
                    {
                        transitionElement.Add(new XAttribute("SendToType", (int)transition.SendToType));
                    }
                    if (transition.QuestionGuid != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("TransQuestionReference", transition.QuestionGuid.ToString()));
                    }
                    if (transition.AnswerGuid != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("TransAnswerReference", transition.AnswerGuid.ToString()));
                    }
                    if (transition.SendToUser != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("SendToUser", transition.SendToUser.ToString()));
                    }
                    if (transition.SendToGroup != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("SendToGroup", transition.SendToGroup.ToString()));
                    }
                    if (!string.IsNullOrEmpty(transition.SendToName))
                    {
                        transitionElement.Add(new XAttribute("SendToName", transition.SendToName));
                    }
                    // When restricted search is on, the restricting group is always written and
                    // the restricting name only when non-empty.
                    if (transition.SendToRestrictSearch)
                    {
                        transitionElement.Add(new XAttribute("SentToRestrictSearch", "1"));
                        transitionElement.Add(new XAttribute("SendToRestrictGroup", transition.SendToRestrictGroup.ToString()));
                        if (!string.IsNullOrEmpty(transition.SendToRestrictName))
                        {
                            transitionElement.Add(new XAttribute("SendToRestrictName", transition.SendToRestrictName));
                        }
                    }

                    if (transition.AllowReassign)
                    {
                        transitionElement.Add(new XAttribute("AllowReassign", "1"));
                    }

                    // Exactly one of two forms is written. A disabled email gives SendEmail="0"
                    // with no subject or text. An enabled email gives EmailSubject and EmailText
                    // with no SendEmail attribute, so an absent SendEmail means email is on. The
                    // XAttribute constructor throws ArgumentNullException if subject or text is
                    // null in that case.
                    if (!transition.SendEmail)
                    {
                        transitionElement.Add(new XAttribute("SendEmail", "0"));
                    }
                    else
                    {
                        transitionElement.Add(new XAttribute("EmailSubject", transition.EmailSubject));
                        transitionElement.Add(new XAttribute("EmailText", transition.EmailText));
                    }

                    // Display flags are stored only when turned off, so the absence of
                    // ShowNextSteps, ShowSendTo or ShowComment means the item is shown.
                    if (!transition.ShowNextSteps)
                    {
                        transitionElement.Add(new XAttribute("ShowNextSteps", "0"));
                    }

                    if (!transition.ShowSendTo)
                    {
                        transitionElement.Add(new XAttribute("ShowSendTo", "0"));
                    }

                    // CommentMandatory is considered only when the comment box is shown; a hidden
                    // comment never records it.
                    if (!transition.ShowComment)
                    {
                        transitionElement.Add(new XAttribute("ShowComment", "0"));
                    }
                    else if (transition.CommentMandatory)
                    {
                        transitionElement.Add(new XAttribute("CommentMandatory", "1"));
                    }

                    if (!string.IsNullOrEmpty(transition.DefaultComment))
                    {
                        transitionElement.Add(new XAttribute("DefaultComment", transition.DefaultComment));
                    }

                    // Each text is compared with its resource default using ordinary string
                    // equality. A value equal to the default is omitted, so only customised text
                    // is stored, and text that matches the default exactly leaves no trace in the
                    // XML.
                    if (transition.PageTitle != Resources.Strings.DefaultFinishTitle)
                    {
                        transitionElement.Add(new XAttribute("PageTitle", transition.PageTitle));
                    }

                    if (!string.IsNullOrEmpty(transition.HelpText))
                    {
                        transitionElement.Add(new XAttribute("HelpText", transition.HelpText));
                    }

                    if (transition.SubmitButtonText != Resources.Strings.FormDefaultGenerateButtonText)
                    {
                        transitionElement.Add(new XAttribute("SubmitButtonText", transition.SubmitButtonText));
                    }
                    if (transition.SubmittingText != Resources.Strings.CurrentlySubmittingDefault)
                    {
                        transitionElement.Add(new XAttribute("SubmittingText", transition.SubmittingText));
                    }
                    if (transition.ResponsesSubmittedText != Resources.Strings.WorkflowStepCompleteDefault)
                    {
                        transitionElement.Add(new XAttribute("ResponsesSubmittedText", transition.ResponsesSubmittedText));
                    }
                    if (transition.OfflineRedirectMessage != Resources.Strings.FormQueueMessage)
                    {
                        transitionElement.Add(new XAttribute("OfflineRedirectMessage", transition.OfflineRedirectMessage));
                    }

                    if (transition.RedirectToHome)
                    {
                        transitionElement.Add(new XAttribute("RedirectToHome", "1"));
                    }

                    if (transition.PriorityExit)
                    {
                        transitionElement.Add(new XAttribute("PriorityExit", "1"));
                    }

                    // These Guids are passed directly rather than through ToString; XAttribute
                    // converts them to their string form.
                    if (transition.TemporaryRecipientNameQuestion != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("AnonymousRecipientNameQ", transition.TemporaryRecipientNameQuestion));
                    }

                    if (transition.TemporaryRecipientNameAnswer != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("AnonymousRecipientNameA", transition.TemporaryRecipientNameAnswer));
                    }

                    if (transition.StartPageGuid != Guid.Empty)
                    {
                        transitionElement.Add(new XAttribute("StartPageGuid", transition.StartPageGuid));
                    }

                    if (!string.IsNullOrEmpty(transition.DownloadableDocuments))
                    {
                        transitionElement.Add(new XAttribute("DownloadableDocuments", transition.DownloadableDocuments));
                    }

                    // Conditions and then actions become children of the Transition element, after
                    // all its attributes.
                    AddConditionsNode(transitionElement, transition.Conditions);
                    CreateActions(transitionElement, transition.Actions);

                    stateElement.Add(transitionElement);
                }
            }

            return stateElement;
        }

        /// <summary>
        /// Writes a Parallel element for a workflow section. All of its states come first, in
        /// order, and then each nested section, produced by calling this method again. The output
        /// nesting therefore mirrors the section tree, and recursion stops at sections with no
        /// nested sections.
        /// </summary>
        private XElement CreateParallelNode(Workflow parallel)
        {
            XElement stateElement = new XElement("Parallel");
            stateElement.Add(new XAttribute("Name", parallel.Name));
            stateElement.Add(new XAttribute("ParallelSectionGuid", parallel.ParallelSectionGuid.ToString()));

            foreach (WorkflowState state in parallel.States)
            {
                stateElement.Add(CreateStateNode(state));
            }

            foreach (Workflow section in parallel.ParallelSections)
            {
                stateElement.Add(CreateParallelNode(section));
            }

            return stateElement;
        }

        /// <summary>
        /// Writes Name and Reference for every protected field, always both; the XAttribute
        /// constructor throws if either value is null.
        /// </summary>
        private void CreateProtectedFields(XElement xmlParent, List<ProtectedField> protectedFields)
        {
            foreach (ProtectedField pField in protectedFields)
            {
                XElement pFieldElement = new XElement("ProtectedField");

                pFieldElement.Add(new XAttribute("Name", pField.Name));
                pFieldElement.Add(new XAttribute("Reference", pField.Reference));
                xmlParent.Add(pFieldElement);
            }
        }
	}
}
