/*
 * Gives an action running inside a wizard session its inputs, its messages, its documents and its
 * own session storage. An ActionContext holds the session, user, job, business unit and project
 * link, and the obsolete members only forward to it. UpdateActionInputs evaluates the action's
 * input tree against the current wizard fragment and row. The InputPropertiesBase overrides then
 * search that tree by element type id. Document reads and writes go to the data service when a
 * document has no disk details, and to the platform file layer when it has them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.ComponentModel;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common;
using Cybevex.Model;
using System.Globalization;
using Cybevex.QAWizard.Design;
using System.Threading.Tasks;
using Cybevex.QAWizard.Extensions;

namespace Cybevex.QAWizard
{
    public class ActionProperties : InputPropertiesBase
    {
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.ProjectLinkObject")]
        public ProjectLink ProjectLinkObject;

        /// <summary>
        /// Backing field for Action; set it through the property so the inherited cache is cleared.
        /// </summary>
        private Action m_Action;

        #region Obsolete properties

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.BusinessUnitGuid")]
        public Guid BusinessUnitGuid
        {
            get { return Context.BusinessUnitGuid; }
            set { Context.BusinessUnitGuid = value; }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.UserGuid")]
        public Guid UserGuid
        {
            get { return Context.UserGuid; }
            set { Context.UserGuid = value; }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.JobGuid")]
        public Guid JobGuid
        {
            get { return Context.JobGuid; }
            set { Context.JobGuid = value; }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.Wizard")]
        public WizardSession Wizard
        {
            get { return Context.Wizard; }
            set { Context.Wizard = value; }
        }

        public DocumentCollection Documents { get; set; }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.CurrentTransition")]
        public StateTransition CurrentTransition
        {
            get { return Context.CurrentTransition; }
            set { Context.CurrentTransition = value; }
        }

        public ActionContext Context { get; }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete]
        public Cybevex.Model.ProjectType ProjectTypeId
        {
            // Always reports Content, and the setter discards what it is given.
            get { return Cybevex.Model.ProjectType.Content; }
            set { }
        }
        #endregion

        public Action Action
        {
            get { return m_Action; }
            // ClearCache runs on every assignment, even when the same action is assigned again.
            set { m_Action = value; ClearCache();  }
        }

        /// <summary>
        /// Holds both error and info entries; the level passed to ActionFailedMessage is what tells
        /// them apart.
        /// </summary>
        public List<ActionFailedMessage> ActionFailedMessageGroup { get; set; } = new List<ActionFailedMessage>();

        public ActionProperties(Guid businessUnitGuid, Guid userId, Guid jobId, DocumentCollection docs, WizardSession wiz, ProjectLink projectLink)
        {
            // Context must exist before anything else, because the obsolete setters write straight
            // through to it.
            Context = new ActionContext();
            // A null session is not assigned, so Context.Wizard keeps whatever ActionContext
            // starts with.
            if (wiz != null) Context.Wizard = wiz;
            Context.BusinessUnitGuid = businessUnitGuid;
            Context.UserGuid = userId;
            Context.JobGuid = jobId;
            Documents = docs;
            // The link is stored twice so the obsolete field and Context.ProjectLinkObject read
            // the same value after construction; assigning one later does not update the other.
            ProjectLinkObject = projectLink;
            Context.ProjectLinkObject = projectLink;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use Context.ProjectLink")]
        public string ProjectLink
        {
            get { return ProjectLinkObject.ToString(""); }
        }

        public void AddMessage(string message)
        {
            AddMessage(message, "Action Error");
        }

        public void AddMessage(string message, string name)
        {
            // Requires Action and its ActionModel to be set, because each message records the
            // action model's name.
            ActionFailedMessageGroup.Add(new ActionFailedMessage(this.Action.ActionModel.Name, message, name));
        }

        public void AddInfoMessage(string message)
        {
            AddInfoMessage(message, "Action Info");
        }

        public void AddInfoMessage(string message, string name)
        {
            ActionFailedMessageGroup.Add(new ActionFailedMessage(this.Action.ActionModel.Name, message, MessageLevel.Info, name));
        }

        #region Document Methods
        public Stream GetDocumentStream(Document doc)
        {
            // A document without disk details is fetched from the data service by user, document
            // id, extension and job; otherwise it is opened as a local file.
            if (doc.DiskDetails == null)
            {
                return ServiceLocator.Current.GetInstance<Design.IDataService>().GetDocumentStream(Context.UserGuid, doc.DocumentId, doc.Extension, Context.JobGuid);
            }
            return ServiceLocator.Current.GetInstance<IPlatformIO>().OpenRead(doc.DiskDetails.FileName);
        }

        public Task<Stream> GetDocumentStreamAsync(Document doc)
        {
            if (doc.DiskDetails == null)
            {
                return ServiceLocator.Current.GetInstance<Design.IDataService>().GetDocumentStreamAsync(Context.UserGuid, doc.DocumentId, doc.Extension, Context.JobGuid);
            }
            // The file is opened synchronously and the open stream is wrapped in an
            // already-completed task.
            return Task.FromResult(ServiceLocator.Current.GetInstance<IPlatformIO>().OpenRead(doc.DiskDetails.FileName));
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use GetDocumentStream")]
        public byte[] GetDocumentBinary(Document doc)
        {
            if (doc.DiskDetails == null)
            {
                // The service stream is copied into memory and disposed, so only the byte array
                // leaves this method.
                MemoryStream stream = new MemoryStream();
                using (var docStream = ServiceLocator.Current.GetInstance<Design.IDataService>().GetDocumentStream(Context.UserGuid, doc.DocumentId, doc.Extension, Context.JobGuid))
                {
                    docStream.CopyTo(stream);
                }

                return stream.ToArray();
            }
            return ServiceLocator.Current.GetInstance<IPlatformIO>().ReadAllBytes(doc.DiskDetails.FileName);
        }

        public void UpdateDocumentBinary(Document doc, byte[] documentBinary)
        {
            if (doc.DiskDetails == null)
            {
                ServiceLocator.Current.GetInstance<Design.IDataService>().UpdateDocumentBinary(Context.UserGuid, doc.DocumentId, doc.Extension, documentBinary, Context.JobGuid);
            }
            else
            {
                ServiceLocator.Current.GetInstance<IPlatformIO>().WriteAllBytes(doc.DiskDetails.FileName, documentBinary);
            }
        }

        public Task UpdateDocumentBinaryAsync(Document doc, Stream documentBinary)
        {
            // Rewinds a seekable stream so all of its content is written even if the caller has
            // already read or written it; a non-seekable stream is written from its current
            // position.
            if (documentBinary.CanSeek) documentBinary.Seek(0, SeekOrigin.Begin);

            if (doc.DiskDetails == null)
            {
                return ServiceLocator.Current.GetInstance<Design.IDataService>().UpdateDocumentBinaryAsync(Context.UserGuid, doc.DocumentId, doc.Extension, documentBinary, Context.JobGuid);
            }
            else
            {
                return ServiceLocator.Current.GetInstance<IPlatformIO>().WriteAllBytesAsync(doc.DiskDetails.FileName, documentBinary);
            }
        }
        #endregion

        public RoutingOptionCollection ActionInputs { get { return Action.ActionInputs; } }

        public void SetProperty(string name, object value)
        {
            // The key is the action ID, then the current row's repeat path when the action has
            // state, then the name, so each repeated instance of an action keeps its own values.
            string actionKey = ActionKey();
            actionKey += name;
            // Overwrites an existing entry rather than adding a second one under the same key.
            if (Context.Wizard.SessionPropertyBag.ContainsKey(actionKey))
            {
                Context.Wizard.SessionPropertyBag[actionKey] = value;
            }
            else
            {
                Context.Wizard.SessionPropertyBag.Add(actionKey, value);
            }
        }

        public object GetProperty(string name)
        {
            // Uses the same key as SetProperty; a name that was never set goes straight to the
            // bag's indexer with no fallback.
            return Context.Wizard.SessionPropertyBag[ActionKey() + name];
        }

        private string ActionKey()
        {
            string actionKey = this.Action.ID.ToString();
            // The repeat path is appended only when State is set; stateless actions share one key
            // per name.
            if (this.Action.State != null)
            {
                actionKey += this.Action.CurrentRow.RepeatPath();
            }
            return actionKey;
        }

        protected override Guid GetBusinessUnitGuid()
        {
            return Context.BusinessUnitGuid;
        }

        protected override IEnumerable<string> GetInputValues(Guid id)
        {
            // Walks the input tree with an explicit stack: a collection's own matches are yielded
            // first, and child collections are searched afterwards, the most recently pushed
            // first. Results are produced lazily, and every match is returned, not just the first.
            Stack<RoutingOptionCollection> processStack = new Stack<RoutingOptionCollection>();
            processStack.Push(ActionInputs);
            while (processStack.Count > 0)
            {
                RoutingOptionCollection inputCol = processStack.Pop();
                foreach (Design.ActionInput input in inputCol)
                {
                    if (input.ElementTypeId == id)
                    {
                        yield return input.OutputValue;
                    }

                    if (input.ChildInputs?.Count > 0)
                    {
                        processStack.Push(input.ChildInputs);
                    }
                }
            }
        }

        /// <summary>
        /// Same stack walk as GetInputValues, but each match is paired with its key so duplicate
        /// keys can be found by the caller.
        /// </summary>
        protected override IEnumerable<KeyValuePair<string, string>> GetInputKeyValues(Guid id)
        {
            Stack<RoutingOptionCollection> processStack = new Stack<RoutingOptionCollection>();
            processStack.Push(ActionInputs);
            while (processStack.Count > 0)
            {
                RoutingOptionCollection inputCol = processStack.Pop();
                foreach (Design.ActionInput input in inputCol)
                {
                    if (input.ElementTypeId == id)
                    {
                        yield return new KeyValuePair<string, string>(input.Key, input.OutputValue);
                    }

                    if (input.ChildInputs?.Count > 0)
                    {
                        processStack.Push(input.ChildInputs);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the repeat source of the first match in the stack walk's order, or null if there
        /// is no match; a matching input can also hold a null RepeatSource when UpdateActionInput
        /// found no data driver.
        /// </summary>
        public ActionInputRepeater GetInputRepeat(Guid id)
        {
            Stack<RoutingOptionCollection> processStack = new Stack<RoutingOptionCollection>();
            processStack.Push(ActionInputs);
            while (processStack.Count > 0)
            {
                RoutingOptionCollection inputCol = processStack.Pop();
                foreach (ActionInput input in inputCol)
                {
                    if (input.ElementTypeId == id)
                    {
                        return input.RepeatSource;
                    }

                    if (input.ChildInputs?.Count > 0)
                    {
                        processStack.Push(input.ChildInputs);
                    }
                }
            }
            return null;
        }

        protected override bool TryGetInputValueInternal<T>(Guid id, T defaultValue, out T value, out bool found)
        {
            return TryGetInputValueInternalRecursive(ActionInputs, id, defaultValue, out value, out found);
        }

        /// <summary>
        /// Depth-first in collection order: an input's children are searched before its later
        /// siblings. When a match is found, the return value is the conversion result and found is
        /// true.
        /// </summary>
        private bool TryGetInputValueInternalRecursive<T>(RoutingOptionCollection inputs, Guid id, T defaultValue, out T value, out bool found)
        {
            foreach (Design.ActionInput input in inputs)
            {
                if (input.ElementTypeId == id)
                {
                    found = true;
                    string interimValue = input.OutputValue;
                    return TryConvertValue(interimValue, out value);
                }

                if (input.ChildInputs?.Count > 0)
                {
                    // A child subtree's result is used only when it found a match; otherwise the
                    // scan moves on to the next sibling.
                    bool result = TryGetInputValueInternalRecursive(input.ChildInputs, id, defaultValue, out value, out found);
                    if (found)
                    {
                        return result;
                    }
                }
            }

            // A missing input is not a failure: the default is returned with true and found is
            // false.
            found = false;
            value = defaultValue;
            return true;
        }

        protected override bool TryGetInputValueInternal<T>(Guid id, T defaultValue, CultureInfo culture, out T value, out bool found)
        {
            return TryGetInputValueInternalRecursive(ActionInputs, id, defaultValue, culture, out value, out found);
        }

        /// <summary>
        /// Among the matches at one level, an exact culture name wins and ends the scan; this
        /// applies only to specific cultures. The two-letter language comes next, and a null
        /// language is used last. For en-GB, an "en-GB" input beats "en", and "en" beats null. A
        /// match in a child collection is returned at once, before any foundInput held at this
        /// level is used.
        /// </summary>
        private bool TryGetInputValueInternalRecursive<T>(RoutingOptionCollection inputs, Guid id, T defaultValue, CultureInfo culture, out T value, out bool found)
        {
            Design.ActionInput foundInput = null;
            foreach (Design.ActionInput input in inputs)
            {
                if (input.ElementTypeId == id)
                {
                    if (!culture.IsNeutralCulture && input.Language == culture.Name)
                    {
                        //Current culture specific string
                        foundInput = input;
                        break;
                    }
                    else if (input.Language == culture.TwoLetterISOLanguageName)
                    {
                        // Invariant string
                        if (foundInput == null || foundInput.Language == null)
                        {
                            foundInput = input;
                        }
                    }
                    else if (input.Language == null && foundInput == null)
                    {
                        // Legacy empty language
                        foundInput = input;
                    }
                }

                if (input.ChildInputs?.Count > 0)
                {
                    bool result = TryGetInputValueInternalRecursive(input.ChildInputs, id, defaultValue, culture, out value, out found);
                    if (found)
                    {
                        return result;
                    }
                }
            }

            if (foundInput != null)
            {
                found = true;
                return TryConvertValue(foundInput.OutputValue, out value);
            }

            found = false;
            value = defaultValue;
            return true;
        }

        protected override string GetConvertExceptionMessage(Guid id)
        {
            string name = ServiceLocator.Current.GetInstance<Design.IDataService>().GetActionInputName(id);
            // Falls back to the generic word when the service has no name for this id.
            if (string.IsNullOrEmpty(name)) name = "input";

            return "Invalid " + name + " value. Check action properties in Design.";
        }

        protected override string GetDuplicateKeyExceptionMessage(Guid id)
        {
            string name = ServiceLocator.Current.GetInstance<Design.IDataService>().GetActionInputName(id);
            if (string.IsNullOrEmpty(name)) name = "input";

            return "Duplicate key for " + name + " found. Check action properties in Design.";
        }

        public void UpdateActionInputs()
        {
            IRepeatSource oldRepeatSource = null;
            bool repeatSourceSwitched = false;
            // For a repeated action driven by a DatasourceQuestion, the wizard's repeat source is
            // swapped to the action's repeater while inputs are evaluated, so expressions resolve
            // against that repeater.
            if (this.Action.ActionModel.IsRepeated && this.Action.Repeater != null && this.Action.Repeater is DatasourceQuestion)
            {
                oldRepeatSource = Context.Wizard.RepeatSource;
                Context.Wizard.RepeatSource = this.Action.Repeater;
                repeatSourceSwitched = true;
            }

            // Evaluates the whole tree in initialising mode.
            UpdateActionInputs(Action.ActionInputs, true);

            // Restores the previous repeat source only if it was swapped.
            if (repeatSourceSwitched) Context.Wizard.RepeatSource = oldRepeatSource;
        }

        private void UpdateActionInputs(RoutingOptionCollection inputs, bool initialising)
        {
            foreach (ActionInput input in inputs)
            {
                UpdateActionInput(input, initialising);
            }
        }

        internal void UpdateActionInput(ActionInput input, bool initialising)
        {
            try
            {
                //Evaluate input
                if (input.SourceType == RoutingSourceType.Repeater)
                {
                    // Repeater-sourced inputs get a repeater wrapper instead of a string value, or
                    // null when no data driver is found for the question and answer.
                    var src = RepeatRowHelper.FindDataDriver(Action.WizardFragment, (RepeatSourceType)(-1), input.QuestionGuid, input.AnswerGuid, Action.CurrentRow);
                    input.RepeatSource = src == null ? null : new ActionInputRepeater(this, input, src);
                }
                else
                {
                    // Every other input is evaluated to a string in the context of the action's
                    // fragment, current row, transition and project link.
                    input.OutputValue = AnswerExpressionBuilder.RoutingOptionValueAsString(input,
                        Action.WizardFragment,
                        Action.CurrentRow,
                        Context.CurrentTransition,
                        Context.ProjectLinkObject,
                        string.Empty,
                        string.Empty,
                        string.Empty,
                        string.Empty,
                        Action,
                        Context.Wizard.TemporaryUserSave.AccessCode,
                        Context.Wizard.WizardModel.Workflow.HasWorkflow ? Context.Wizard.Workflow.NextTaskListStateGuid : (Guid?)null);
                }
            }
            catch (Exception ex)
            {
                // A failure is recorded as an action error instead of thrown, so the remaining
                // inputs are still evaluated and child processing below still runs.
                AddMessage(Action.ActionModel.Name + " Failure: Problem loading inputs - " + ex.Message);
            }

            //Process child inputs
            if (!initialising || input.RepeatSource == null)
            {
                if (input.ChildInputs?.Count > 0)
                {
                    UpdateActionInputs(input.ChildInputs, initialising);
                }
            }
        }
    }
}
