/*
 * Holds one runtime question of a wizard fragment, built from a design-time question model, with
 * its value, answers, comments and its active, visible and editable state. Conditions created in
 * the constructor call back into SetActive, SetVisible, SetEditable or the mandatory refresh
 * whenever their inputs change. Those methods ask the layout parent to accept each change through
 * Tunnel calls and push accepted changes down to the answers through Bubble calls. The value is
 * resolved lazily from the model's default expression and is re-evaluated when a referenced
 * question changes. SetDefaults must run after construction, before the state flags mean anything.
 * SerializeData and DeserializeData move values and comments to and from answer-file XML.
 */
namespace Cybevex.QAWizard {
    using System;
    using System.Xml;
    using System.ComponentModel;
    using System.Collections;
    using System.Collections.Generic;
    using System.Text.RegularExpressions;
    using System.Xml.Linq;
    using Microsoft.Practices.ServiceLocation;
    using Common;
    using Cybevex.QAWizard.Resources;
    using System.Globalization;
    using System.Linq;

    using Cybevex.Common.Extensions;
    using Cybevex.Model;
    using ValidationType = Cybevex.Model.ValidationType;
    using Cybevex.QAWizard.Design;

    /// <summary>
    /// Question object class.
    /// </summary>
    [Serializable()]
    public class Question : ILayoutNode, INotifyPropertyChanged {
        /// <summary>
        /// Blocks re-entry into OnValueChanged: while this question's ValueChanged handlers run, a
        /// nested call on the same instance returns without raising again, which ends cycles
        /// between questions that reference each other.
        /// </summary>
        protected bool m_NotifyingChildren = false;
        /// <summary>
        /// Each stays null when the model defines no such condition, and the code here checks for
        /// null before use. A missing active, visible or editable condition counts as satisfied,
        /// and a missing mandatory condition counts as mandatory in the Conditional case.
        /// </summary>
        protected Condition m_ActiveConditions;
        protected Condition m_VisibleConditions;
        protected Condition m_EditableConditions;
        protected Condition m_MandatoryConditions;
        /// <summary>
        /// Last default that DetermineDefault produced after type conversion. GetValue compares the
        /// stored value against it to tell whether the value is still the untouched default.
        /// </summary>
        internal object CalculatedDefault { get; set; }
        /// <summary>
        /// Backing delegates for the public events below, whose add accessors refuse a handler that
        /// is already subscribed.
        /// </summary>
        event ValueChangedEventHandler m_ValueChanged;
        event ActiveChangedEventHandler m_ActiveChanged;
        private event PropertyChangedEventHandler m_PropertyChanged;

        /// <summary>
        /// Set by DetermineDefault when the default expression contains '[', and copied by cloning.
        /// Once true it is never cleared, except by an empty default. While the stored value still
        /// equals CalculatedDefault, each read of Value re-evaluates the default so it follows the
        /// questions it references.
        /// </summary>
        public bool DefaultHasQuestionRef { get; set; }

        # region Properties
        public int ID { get { return this.QuestionModel.ID; } }

        public System.Guid QuestionGuid { get { return this.QuestionModel.QuestionGuid; } }

        public virtual WizardFragment WizardFragment { get; private set; }

        public Answers Answers { get; private set; }

        /// <summary>
        /// When true, WireReferences wires the default, text, help text and watermark references
        /// even though the model's Visibility flag is off.
        /// </summary>
        public virtual bool IsRealtimeParentQuestion { get; set; }

        public virtual RepeatRow LayoutRepeatParent { get; set; }
        /// <summary>
        /// Becomes true on the first assignment through Value. Before that, GetValue evaluates the
        /// default instead of returning the stored value. ValueChanged is raised only for
        /// assignments made while this is already true.
        /// </summary>
        public bool IsValueSet { get; set; }

        #region Design
        public Cybevex.QAWizard.Design.Question QuestionModel { get; set; }

        /// <summary>
        /// The section that contains this question.
        /// </summary>
        public IContainer LayoutParent { get; set; }
        #endregion
        #endregion

        #region Construction
        /// <summary>
        /// Used only by Clone, which fills the bare instance through CloneInit afterwards.
        /// </summary>
        internal Question() {
        }

        /// <summary>
        /// Builds the runtime question from its model. Each non-null condition definition becomes a
        /// Condition scoped to the repeat row, with a callback into this question, and each model
        /// answer becomes a runtime answer through AnswerFactory. All state flags start false, so
        /// SetDefaults must run before the question reports itself active, visible or editable.
        /// </summary>
        public Question(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent) {
            this.QuestionModel = questionModel;
            this.LayoutRepeatParent = layoutRepeatParent;
            this.LayoutParent = layoutParent;
            this.Answers = new Answers();
            this.WizardFragment = wizardFragment;
            this.LastValidationMessage = "";

            if (questionModel.ActiveConditions != null) {
                m_ActiveConditions = new Condition(questionModel.ActiveConditions, layoutRepeatParent, this.ActiveConditionChanged);
            }
            if (questionModel.VisibleConditions != null) {
                m_VisibleConditions = new Condition(questionModel.VisibleConditions, layoutRepeatParent, this.VisibleConditionChanged);
            }
            if (questionModel.EditableConditions != null) {
                m_EditableConditions = new Condition(questionModel.EditableConditions, layoutRepeatParent, EditableConditionChanged);
            }
            if (questionModel.MandatoryConditions != null) {
                m_MandatoryConditions = new Condition(questionModel.MandatoryConditions, layoutRepeatParent, this.MandatoryConditionChanged);
            }

            foreach (Cybevex.QAWizard.Design.Answer ansModel in questionModel.Answers) {
                this.Answers.Add(AnswerFactory.Create(ansModel, this));
            }
        }

        /// <summary>
        /// Fills a new instance from a source question's state. The flags are copied directly. The
        /// comment list and last-viewed dictionary are copied into new collections, so the clone
        /// does not share them with the source. Conditions and answers are cloned against the new
        /// repeat row, with callbacks bound to the clone. A null or empty comment collection leaves
        /// the clone's property null.
        /// </summary>
        internal void CloneInit(Cybevex.QAWizard.Design.Question questionModel, RepeatRow layoutRepeatParent, bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf, bool isEditable, bool isEditableSelf, bool hasActiveDesiredChildren, object value, bool isValueSet, object evaluatedDefault, object calculatedDefault, WizardFragment wizardFragment, bool isParentQuestion, bool isRealtimeParentQuestion, bool defaultHasQuestionRef, Condition activeConditions, Condition visibleConditions, Condition editableConditions, Condition mandatoryConditions, Answers answers, List<Comment> comments, Dictionary<Guid, DateTime> commentsLastViewed) {
            this.QuestionModel = questionModel;
            this.LayoutRepeatParent = layoutRepeatParent;

            m_IsActive = isActive;
            m_IsActiveSelf = isActiveSelf;
            m_IsVisible = isVisible;
            m_IsVisibleSelf = isVisibleSelf;
            m_IsEditable = isEditable;
            m_IsEditableSelf = isEditableSelf;
            m_HasActiveDesiredChildren = hasActiveDesiredChildren;
            this.WizardFragment = wizardFragment;
            // Goes through the Value setter while IsValueSet is still false on the new instance,
            // so no ValueChanged is raised. The setter also sets IsValueSet to true, which is
            // overwritten below with the source's flag.
            this.Value = value;

            // With a null list the null-conditional Count gives null, and null > 0 is false, so
            // nothing is copied.
            if (comments?.Count > 0) {
                this.Comments = new List<Comment>();
                foreach (var item in comments) {
                    this.Comments.Add(item);
                }
            }

            if (commentsLastViewed?.Count > 0) {
                this.CommentsLastViewed = new Dictionary<Guid, DateTime>();
                foreach (var item in commentsLastViewed.Keys) {
                    this.CommentsLastViewed.Add(item, commentsLastViewed[item]);
                }
            }
            // Replaces the true that the Value setter above put here with the source's own flag.
            this.IsValueSet = isValueSet;
            m_EvaluatedDefault = evaluatedDefault;
            this.CalculatedDefault = calculatedDefault;
            this.DefaultHasQuestionRef = defaultHasQuestionRef;
            this.LastValidationMessage = "";

            //Create Additional Informaiton
            this.Answers = new Answers();
			if (activeConditions != null) {
                // Clone rebinds the condition to the clone's row and callback, so changes drive
                // the clone's SetActive and not the source's.
                m_ActiveConditions = (Condition) activeConditions.Clone(layoutRepeatParent, ActiveConditionChanged);
            }
            if (visibleConditions != null) {
                m_VisibleConditions = (Condition) visibleConditions.Clone(layoutRepeatParent, VisibleConditionChanged);
            }
            if (editableConditions != null) {
                m_EditableConditions = (Condition) editableConditions.Clone(layoutRepeatParent, EditableConditionChanged);
            }
            if (mandatoryConditions != null) {
                m_MandatoryConditions = (Condition) mandatoryConditions.Clone(layoutRepeatParent, MandatoryConditionChanged);
            }
		
            // These are the source question's answers. Each is cloned with this question as its
            // owner and placed in the fresh Answers collection created above.
            foreach (Answer ans in answers) {
                this.Answers.Add(ans.Clone(layoutRepeatParent, this));
            }
            // Set through the property, and last, because switching it on wires the default
            // expression's references. That wiring needs the fragment, the repeat row and
            // LayoutParent (through FindPage), and Clone sets LayoutParent before it calls
            // CloneInit.
            this.IsParentQuestion = isParentQuestion;
            this.IsRealtimeParentQuestion = isRealtimeParentQuestion;
        }
        #endregion

        #region Events
        /// <summary>
        /// A delegate already in the invocation list is not added again, so subscribing the same
        /// handler twice still gives one call per raise. Removal is unconditional.
        /// </summary>
        public event ValueChangedEventHandler ValueChanged {
            add {
                if (m_ValueChanged == null || !m_ValueChanged.GetInvocationList().Contains(value))
                    m_ValueChanged += value;
            }
            remove {
                m_ValueChanged -= value;
            }
        }

        public event ActiveChangedEventHandler ActiveChanged {
            add {
                if (m_ActiveChanged == null || !m_ActiveChanged.GetInvocationList().Contains(value))
                    m_ActiveChanged += value;
            }
            remove {
                m_ActiveChanged -= value;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged {
            add {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                    m_PropertyChanged += value;
            }
            remove {
                m_PropertyChanged -= value;
            }
        }
        #endregion

        #region Questions
        /// <summary>
        /// Resolves the references in the model text against the fragment and repeat row on every
        /// read. TextParentValueChanged raises PropertyChanged for this name when a referenced
        /// value changes.
        /// </summary>
        public string TextFormatted {
            get {
                return AnswerExpressionBuilder.EvaluateValidReferences(this.QuestionModel.Text, this.WizardFragment, this.LayoutRepeatParent, false);
            }
        }

        public string TextHtmlStripped {
            get {
                // The (>|$) alternative also removes an unterminated tag at the end of the string.
                // For example, "<b>Name</b> <i" loses "<b>", "</b>" and "<i", becomes "Name ", and
                // is trimmed to "Name".
                return Regex.Replace(this.TextFormatted, "<[^>]*(>|$)", "").Trim();
            }
        }
        public string HelpTextFormatted {
            get {
                return AnswerExpressionBuilder.EvaluateValidReferences(this.QuestionModel.HelpText, this.WizardFragment, this.LayoutRepeatParent, false);
            }
        }

        /// <summary>
        /// Only a change from false to true wires this question to the questions referenced in its
        /// default expression, routing their changes to ParentValueChanged and
        /// ParentRepeatModified. Setting false, or true again, does no wiring, and nothing is
        /// unwired here.
        /// </summary>
        public virtual bool IsParentQuestion {
            get {
                return m_IsParentQuestion;
            }
            set {
                bool oldValue = m_IsParentQuestion;
                m_IsParentQuestion = value;

                if (value && !oldValue) {
                    AnswerExpressionBuilder.WireAllParentReferences(this.QuestionModel.DefaultValue, this.WizardFragment, FindPage(), this.LayoutRepeatParent, this.ParentValueChanged, this.ParentRepeatModified, null, this);
                }
            }
        }

        /// <summary>
        /// The setter writes the guid into the model, which clones made by Clone share with this
        /// question.
        /// </summary>
        Guid ILayoutNode.ObjectId {
            get {
                return this.QuestionGuid;
            }
            set {
                this.QuestionModel.QuestionGuid = value;
            }
        }

        /// <summary>
        /// Raises ValueChanged at most once per call chain on this instance. If this question is on
        /// top of the fragment's ReferenceCallStack, it is popped while the handlers run and pushed
        /// back afterwards. Handlers therefore see the stack without it, and the stack returns to
        /// the same depth.
        /// </summary>
        public virtual void OnValueChanged(ValueChangedEventArgs e) {
            if (!m_NotifyingChildren) {
                m_NotifyingChildren = true;
                bool peeked = false;

                //Remove from top of the stack
                if (this.WizardFragment.ReferenceCallStack.Count > 0 && this.WizardFragment.ReferenceCallStack.Peek() == this) {
                    this.WizardFragment.ReferenceCallStack.Pop();
                    peeked = true;
                }

                RaiseValueChanged(e);

                //Re-add to top of the stack
                if (peeked) {
                    this.WizardFragment.ReferenceCallStack.Push(this);
                }

                m_NotifyingChildren = false;
            }
        }

        protected virtual void RaiseValueChanged(ValueChangedEventArgs e) {
            if (m_ValueChanged != null)
                m_ValueChanged(this, e);
        }

        /// <summary>
        /// Raises ActiveChanged. Under the compatibility level checked below it also raises
        /// ValueChanged, because GetValue then returns "" for an inactive question, so a change in
        /// activity changes the value that dependents read.
        /// </summary>
        protected virtual void OnActiveChanged(ActiveEventArgs e) {
            if (m_ActiveChanged != null)
                m_ActiveChanged(this, e);

            //Quick fix for question active all the time.
            if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014)) {
                OnValueChanged(new ValueChangedEventArgs(this));
            }
        }

        /// <summary>
        /// Returns the first selected answer in collection order, or null when none is selected.
        /// </summary>
        public virtual Answer FindSelectedAnswer() {
            //Check all answers and return the first one that matches
            return this.Answers.FirstOrDefault(a => a.Selected);
        }

        /// <summary>
        /// Returns an empty list, never null, when no answer is selected.
        /// </summary>
        public virtual List<Answer> FindSelectedAnswers() {
            //Check all answers and return all that match
            return (from a in this.Answers
                    where a.Selected
                    select a).ToList();
        }

        /// <summary>
        /// Raises PropertyChanged only when the text actually changes, so clearing an already empty
        /// message raises nothing.
        /// </summary>
        public string LastValidationMessage {
            get {
                return m_LastValidationError;
            }
            set {
                if (this.m_LastValidationError != value) {
                    this.m_LastValidationError = value;
                    OnPropertyChanged("LastValidationMessage");
                }
            }
        }

        /// <summary>
        /// Clears the previous message and treats a hidden question as valid without checking it.
        /// Otherwise it delegates to CheckValidityQuestion. A message left by the check is posted
        /// to the session through NewError, as a warning or an error, and the check's result is
        /// returned.
        /// </summary>
        public bool Validate(bool selectTab = true) {
            LastValidationMessage = "";
            if (!this.IsVisible) {
                return true;
            }

            bool isValid = CheckValidityQuestion();

            if (!string.IsNullOrEmpty(this.LastValidationMessage)) {
                this.WizardFragment.WizardSession.AddMessage(NewError(this.LastValidationMessage));
            }

            return isValid;
        }

        /// <summary>
        /// The base check always passes. Subclasses override it to run their own rules.
        /// </summary>
        internal virtual bool CheckValidityQuestion() {
            return true;
        }

        /// <summary>
        /// Checks the rules in order and stops at the first failure. The question's own value is
        /// kept in m_ValidationValue for AllOf and AnyOf sub-clauses. A rule aimed at another
        /// question takes that question's value instead: the named answer's output value, the tag
        /// value of a group logic question, or its Value. If the referenced question is not found,
        /// a warning is posted and the whole rule set passes.
        /// </summary>
        internal bool ValidateRules(object value, Validations rules, string fieldName) {
            m_ValidationValue = value;
            foreach (ValidationRule rule in rules) {
                if (rule.QuestionGuid != Guid.Empty && rule.QuestionGuid != QuestionGuid) {
                    Question referencedQn = this.WizardFragment.FindQuestion(rule.QuestionGuid, LayoutRepeatParent);
                    if (referencedQn != null) {
                        if (rule.AnswerGuid != Guid.Empty) {
                            value = referencedQn.Answers.FindAnswer(rule.AnswerGuid).OutputValue(false);
                        } else {
                            if (referencedQn is GroupLogicQuestion) {
                                value = AnswerExpressionBuilder.GetTagValue(true, referencedQn, "");
                            } else {
                                value = referencedQn.Value;
                            }
                        }
                    } else {
                        this.WizardFragment.WizardSession.AddMessage(new Cybevex.Model.Message("Referenced question not found for validation. Question " + this.ID, Cybevex.Model.MessageLevel.Warning));
                        return true;
                    }
                }

                // ValidateRule has already set a message. For a ValidationQuestion it is replaced
                // with the question's resolved text, otherwise with the rule's own message when
                // one is given. Failing both, the generated message stays.
                if (!ValidateRule(value, rule, fieldName)) {
                    // If this rule is at the top level, return the question text instead of the FieldName. Not for clauses
                    if (this is ValidationQuestion) {
                        LastValidationMessage = AnswerExpressionBuilder.EvaluateValidReferences(this.QuestionModel.Text, this.WizardFragment, this.LayoutRepeatParent, false);
                    } else if (!string.IsNullOrWhiteSpace(rule.Message)) {
                        LastValidationMessage = AnswerExpressionBuilder.EvaluateValidReferences(rule.Message, this.WizardFragment, this.LayoutRepeatParent, false);
                    }
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Checks one rule against the value. An empty value on this question's own simple rule
        /// passes, unless the rule is Mandatory, which fails with the mandatory message. AllOf and
        /// AnyOf always go on to their sub-clauses, even when the value is empty. A Comparison
        /// clause picks a compare, length or regular-expression check by rule type. Each failure
        /// sets LastValidationMessage and returns false, and unknown types pass.
        /// </summary>
        internal bool ValidateRule(object value, ValidationRule rule, string fieldName) {
            if (string.IsNullOrEmpty(value?.ToString()) && (rule.QuestionGuid == QuestionGuid || rule.QuestionGuid == Guid.Empty) && rule.Type != ClauseType.AllOf && rule.Type != ClauseType.AnyOf) {
                if (rule.RuleType != ValidationRuleType.Mandatory) {
                    return true;
                }
                LastValidationMessage = string.Format(Cybevex.QAWizard.Resources.Strings.MandatoryFieldEmpty, fieldName);
                return false;
            } else {
                switch (rule.Type) {
                    case ClauseType.Comparison:
                        switch (rule.RuleType) {
                            case ValidationRuleType.Compare:
                                // The expression is prefixed with '=' before its references are
                                // resolved, so "5" is passed on as "=5". An expression that
                                // already starts with '=' is kept as it is.
                                string ruleValue = rule.Expression;
                                if (!rule.Expression.StartsWith("=")) {
                                    ruleValue = "=" + rule.Expression;
                                }

                                ruleValue = AnswerExpressionBuilder.EvaluateValidReferences(ruleValue, this.WizardFragment, this.LayoutRepeatParent, false);
                                // A resolved value of "null", or one that both starts and ends
                                // with "@@", marks the rule value invalid. The comparison is then
                                // skipped and the rule passes. An empty resolved value is not
                                // rejected by this check.
                                bool isRuleValueValid = true;
                                if (!string.IsNullOrEmpty(ruleValue)) {
                                    if (string.IsNullOrEmpty(ruleValue) || ruleValue.EqualsIgnoreCase("null") || (ruleValue.StartsWith("@@", StringComparison.Ordinal) && ruleValue.EndsWith("@@", StringComparison.Ordinal))) {
                                        isRuleValueValid = false;
                                    }
                                }

                                // For user prompt questions with date or numeric validation, a
                                // rule value that does not parse as that type also skips the
                                // comparison, and the rule passes instead of failing.
                                if (this.QuestionModel is Design.UserPromptQuestion) {
                                    switch (((Design.UserPromptQuestion)this.QuestionModel).ValidationType) {
                                        case ValidationType.DateType:
                                            if (!Functions.IsDate(ruleValue)) {
                                                isRuleValueValid = false;
                                            }
                                            break;
                                        case ValidationType.Numeric:
                                            if (!Functions.IsNumeric(ruleValue)) {
                                                isRuleValueValid = false;
                                            }
                                            break;
                                    }
                                }

                                if (isRuleValueValid) {
                                    string msg = "";
                                    bool isError = false;
                                    try {
                                        // Begins, contains, ends and equality checks compare the
                                        // value's string form with the resolved rule value,
                                        // case-sensitively. Other comparison types fall to the
                                        // ordering checks in the default branch.
                                        switch (rule.ComparisonType) {
                                            case ComparisonType.BeginsWith:
                                                if (!value.ToString().StartsWith(ruleValue)) {
                                                    msg = Cybevex.QAWizard.Resources.Strings.BeginWith;
                                                    isError = true;
                                                } break;
                                            case ComparisonType.Contains:
                                                if (!value.ToString().Contains(ruleValue)) {
                                                    msg = Cybevex.QAWizard.Resources.Strings.Contain;
                                                    isError = true;
                                                } break;
                                            case ComparisonType.NotContain:
                                                if (value.ToString().Contains(ruleValue)) {
                                                    msg = Cybevex.QAWizard.Resources.Strings.NotContain;
                                                    isError = true;
                                                } break;
                                            case ComparisonType.EndsWith:
                                                if (!value.ToString().EndsWith(ruleValue)) {
                                                    msg = Cybevex.QAWizard.Resources.Strings.EndWith;
                                                    isError = true;
                                                } break;
                                            case ComparisonType.Equals:
                                                if (value.ToString() != ruleValue) {
                                                    msg = Cybevex.QAWizard.Resources.Strings.Equal;
                                                    isError = true;
                                                } break;
                                            case ComparisonType.NotEqualTo:
                                                if (value.ToString() == ruleValue) {
                                                    msg = Cybevex.QAWizard.Resources.Strings.NotEqual;
                                                    isError = true;
                                                } break;
                                            default:
                                                // DateTime values are compared with the rule value
                                                // converted by Convert.ToDateTime. Everything else
                                                // converts both sides to decimal. For example, value
                                                // "9" against rule value "10" under GreaterThan
                                                // gives 9 > 10 false, so the BeGreaterThan text is
                                                // chosen.
                                                if (value is DateTime) {
                                                    switch (rule.ComparisonType) {
                                                        case ComparisonType.GreaterThan:
                                                            if (!((DateTime)value > Convert.ToDateTime(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeGreaterThan;
                                                                isError = true;
                                                            }
                                                            break;
                                                        case ComparisonType.GreaterThanOrEquals:
                                                            if (!((DateTime)value >= Convert.ToDateTime(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeGreaterThanOrEqualTo;
                                                                isError = true;
                                                            }
                                                            break;
                                                        case ComparisonType.LessThan:
                                                            if (!((DateTime)value < Convert.ToDateTime(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeLessThan;
                                                                isError = true;
                                                            }
                                                            break;
                                                        case ComparisonType.LessThanOrEquals:
                                                            if (!((DateTime)value <= Convert.ToDateTime(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeLessThanOrEqualTo;
                                                                isError = true;
                                                            }
                                                            break;

                                                    }
                                                } else {
                                                    switch (rule.ComparisonType) {
                                                        case ComparisonType.GreaterThan:
                                                            if (!(Convert.ToDecimal(value) > Convert.ToDecimal(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeGreaterThan;
                                                                isError = true;
                                                            }
                                                            break;
                                                        case ComparisonType.GreaterThanOrEquals:
                                                            if (!(Convert.ToDecimal(value) >= Convert.ToDecimal(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeGreaterThanOrEqualTo;
                                                                isError = true;
                                                            }
                                                            break;
                                                        case ComparisonType.LessThan:
                                                            if (!(Convert.ToDecimal(value) < Convert.ToDecimal(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeLessThan;
                                                                isError = true;
                                                            }
                                                            break;
                                                        case ComparisonType.LessThanOrEquals:
                                                            if (!(Convert.ToDecimal(value) <= Convert.ToDecimal(ruleValue))) {
                                                                msg = Cybevex.QAWizard.Resources.Strings.BeLessThanOrEqualTo;
                                                                isError = true;
                                                            }
                                                            break;
                                                    }
                                                }
                                                break;
                                        }
                                    } catch {
                                        isError = true;
                                    }

                                    if (isError) {
                                        // For date prompts the rule value is shown in the current
                                        // culture's short date pattern; otherwise it is shown as
                                        // resolved.
                                        if (this.QuestionModel is Design.UserPromptQuestion && ((Design.UserPromptQuestion)this.QuestionModel).ValidationType == ValidationType.DateType) {
                                            LastValidationMessage = string.Format(Cybevex.QAWizard.Resources.Strings.Value1CompareTo2, msg, Convert.ToDateTime(ruleValue).ToString(DateTimeFormatInfo.CurrentInfo.ShortDatePattern), fieldName);
                                        } else {
                                            LastValidationMessage = string.Format(Cybevex.QAWizard.Resources.Strings.Value1CompareTo2, msg, ruleValue, fieldName);
                                        }
                                        return false;
                                    }
                                }
                                break;
                            case ValidationRuleType.FieldLength:
                                // The limit is parsed as a decimal and then converted to int, so
                                // "3.6" becomes 4. With GreaterThanOrEquals and "3", the value
                                // "ab" (length 2) fails. Comparison types other than these two
                                // pass.
                                if (rule.ComparisonType == ComparisonType.GreaterThanOrEquals) {
                                    if (Convert.ToString(value).Length < Convert.ToInt32(Convert.ToDecimal(rule.Expression))) {
                                        LastValidationMessage = string.Format(Cybevex.QAWizard.Resources.Strings.LengthAtLeast, Convert.ToString(Convert.ToInt32(Convert.ToDecimal(rule.Expression))), fieldName);
                                        return false;
                                    }
                                } else if (rule.ComparisonType == ComparisonType.LessThanOrEquals) {
                                    if (Convert.ToString(value).Length > Convert.ToInt32(Convert.ToDecimal(rule.Expression))) {
                                        LastValidationMessage = string.Format(Cybevex.QAWizard.Resources.Strings.LengthNoMoreThan, Convert.ToString(Convert.ToInt32(Convert.ToDecimal(rule.Expression))), fieldName);
                                        return false;
                                    }
                                }
                                break;
                            case ValidationRuleType.RegularExpression:
                                // The match must start at index 0 and cover the whole string.
                                // Pattern "\d+" accepts "123" but rejects "12a", whose first match
                                // is only "12". An invalid pattern throws, is caught here, and the
                                // rule passes.
                                try {
                                    Match matchOutput = Regex.Match(Convert.ToString(value), rule.Expression);
                                    if (!matchOutput.Success || matchOutput.Index != 0 || matchOutput.Length != Convert.ToString(value).Length) {
                                        LastValidationMessage = string.Format(Cybevex.QAWizard.Resources.Strings.InvalidValue, fieldName);
                                        return false;
                                    }
                                } catch {
                                }
                                break;
                            default:
                                break;
                        }

                        break;
                    // Every sub-clause must pass, and an empty list passes. A sub-clause about
                    // another question uses that question's WorkflowReferenceValue for the given
                    // answer, with null turned into "". Other sub-clauses use the value stored by
                    // ValidateRules. The first failing sub-clause's message is kept.
                    case ClauseType.AllOf:
                        foreach (ValidationRule subRule in rule.SubClauses) {
                            if (subRule.QuestionGuid != Guid.Empty && subRule.QuestionGuid != QuestionGuid) {
                                value = this.WizardFragment.FindQuestion(subRule.QuestionGuid, LayoutRepeatParent).WorkflowReferenceValue(subRule.AnswerGuid);
                                if (value == null) {
                                    value = "";
                                }
                            } else {
                                value = m_ValidationValue;
                            }
                            if (!ValidateRule(value, subRule, fieldName)) {
                                return false;
                            }
                        }
                        return true;
                    // Passes at the first sub-clause that passes and clears messages left by
                    // earlier failures. It fails when none pass, including an empty list, and then
                    // keeps whatever the last failing sub-clause set.
                    case ClauseType.AnyOf:
                        foreach (ValidationRule subRule in rule.SubClauses) {
                            if (subRule.QuestionGuid != Guid.Empty && subRule.QuestionGuid != QuestionGuid) {
                                value = this.WizardFragment.FindQuestion(subRule.QuestionGuid, LayoutRepeatParent).WorkflowReferenceValue(subRule.AnswerGuid);
                                if (value == null) {
                                    value = "";
                                }
                            } else {
                                value = m_ValidationValue;
                            }
                            if (ValidateRule(value, subRule, fieldName)) {
                                LastValidationMessage = string.Empty;
                                return true;
                            }
                        }
                        return false;
                    default:
                        return true;
                }
                return true;
            }
        }

        /// <summary>
        /// With useDefault, reads through Value, which may evaluate the default. Otherwise returns
        /// the stored value as it is, or "" when nothing is stored or, under the compatibility
        /// level, when the question is inactive.
        /// </summary>
        public object GetValue(bool useDefault) {
            if (useDefault) {
                return Value;
            } else {
                if (m_Value == null || (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !this.IsActive)) {
                    return "";
                } else {
                    return m_Value;
                }
            }
        }
        #endregion

        #region Comments
        /// <summary>
        /// Counts only comments not flagged Deleted, so a list of deleted comments alone reports
        /// false.
        /// </summary>
        public bool HasComments
        {
            get
            {
                if (Comments != null)
                {
                    return Comments.Any(c => !c.Deleted);
                }
                else
                {
                    return false;
                }
            }
        }
        public List<Comment> Comments { get; set; }

        /// <summary>
        /// Only checks that the dictionary exists; it says nothing about any particular user.
        /// </summary>
        public bool HasViewedComments
        {
            get
            {
                return (CommentsLastViewed != null);
            }
        }

        public Dictionary<Guid, DateTime> CommentsLastViewed { get; set; }

        /// <summary>
        /// Records the current UTC time as the user's last view, creating the dictionary on first
        /// use. Raises PropertyChanged for HasComments so that bindings re-read the counts built by
        /// GetCommentsToView.
        /// </summary>
        public void SetCommentsLastViewed(Guid userGuid)
        {
            if (!HasViewedComments)
            {
                CommentsLastViewed = new Dictionary<Guid, DateTime>();
            }

            if (CommentsLastViewed.ContainsKey(userGuid))
            {
                CommentsLastViewed[userGuid] = DateTime.UtcNow;
            }
            else
            {
                CommentsLastViewed.Add(userGuid, DateTime.UtcNow);
            }

            OnPropertyChanged("HasComments");
        }
        
        /// <summary>
        /// Builds the count text "(n)", or "" when there are no live comments. A user with no
        /// recorded view gets the total of non-deleted comments. A user who has viewed them gets
        /// only those stamped after that view, and "" when there are none. For example, three live
        /// comments, one of them newer than the user's view, gives "(1)".
        /// </summary>
        public string GetCommentsToView(Guid userGuid)
        {
            string commentString = string.Empty;

            if (!HasComments)
            {
                return commentString;
            }

            commentString = string.Format("({0})", Comments.Count(c => !c.Deleted));

            if (HasViewedComments && CommentsLastViewed.ContainsKey(userGuid))
            {

                int count = Comments.Count(c => !c.Deleted && c.TimeStamp > CommentsLastViewed[userGuid]);
                commentString = count == 0 ? string.Empty : string.Format("({0})", count);
            }

            return commentString;
        }

        /// <summary>
        /// One "cv" element per user, with the user guid in "vid" and the view time, formatted by
        /// DateHelper, as its text. DeserializeData reads the same shape back.
        /// </summary>
        internal virtual List<XElement> GetCommentViewsAsXElements()
        {
            if (!HasViewedComments)
            {
                return new List<XElement>();
            }
            else
            {
                return new List<XElement>(from v in CommentsLastViewed
                                          select new XElement((XName) "cv", new XAttribute((XName) "vid", v.Key.ToString()), DateHelper.UtcDateTimeToJsString(v.Value)));
            }
        }

        /// <summary>
        /// Builds one "ct" element per comment, deleted ones included, with the text as content and
        /// each field as an attribute. Attributes that hold the default afterwards are removed:
        /// "k", "kfd" and "d" when "0", and "nw" for the empty guid or, when not in progress, for
        /// the session's own user. DeserializeData reads a missing attribute as its default, and a
        /// missing "nw" as Guid.Empty.
        /// </summary>
        internal virtual List<XElement> GetCommentsAsXElements(bool inProgress)
        {
            if (this.Comments == null)
            {
                return new List<XElement>();
            }

            List<XElement> ct = new List<XElement>((from c in this.Comments
                                                    select new XElement((XName) "ct",
                                                                        new XAttribute((XName) "dn", c.CommenterName),
                                                                        new XAttribute((XName) "cid", c.Id.ToString()),
                                                                        new XAttribute((XName) "nw", c.UserId),
                                                                        new XAttribute((XName) "k", c.Keep ? "1" : "0"),
                                                                        new XAttribute((XName) "kfd", c.KeepFlagDate == default(DateTime) ? "0" : DateHelper.UtcDateTimeToJsString(c.KeepFlagDate)),
                                                                        new XAttribute((XName) "d", c.Deleted ? "1" : "0"),
                                                                        new XAttribute((XName) "tm", DateHelper.UtcDateTimeToJsString(c.TimeStamp)),
                                                                        c.CommentText)));

            foreach (XElement item in ct)
            {
                if (!inProgress && new Guid(item.Attribute((XName) "nw").Value) == this.WizardFragment.WizardSession.UserGuid)
                {
                    item.Attribute((XName) "nw").Remove();
                }
                else if (item.Attribute((XName) "nw").Value == "00000000-0000-0000-0000-000000000000")
                {
                    item.Attribute((XName) "nw").Remove();
                }

                if (item.Attribute((XName) "k").Value == "0")
                {
                    item.Attribute((XName) "k").Remove();
                }

                if (item.Attribute((XName) "kfd").Value == "0")
                {
                    item.Attribute((XName) "kfd").Remove();
                }

                if (item.Attribute((XName) "d").Value == "0")
                {
                    item.Attribute((XName) "d").Remove();
                }
            }

            return ct;
        }
        #endregion

        #region Answer
        /// <summary>
        /// Reading goes through GetValue, which may compute the default. Assignment ignores a value
        /// equal to the stored one with the same type. A change of type counts as a change, so int
        /// 5 replaced by decimal 5 is stored again. Otherwise the value is stored, IsValueSet is
        /// set and PropertyChanged("Value") is raised. ValueChanged follows only if a value had
        /// been set before, so the assignment DetermineDefault makes on first read notifies no
        /// dependents. Exceptions are swallowed.
        /// </summary>
        public object Value {
            get {
                return this.GetValue();
            }
            set {
                try {
                    if (m_Value == null || value == null || !m_Value.GetType().Equals(value.GetType()) || !m_Value.Equals(value)) {
                        bool firstTime = this.IsValueSet;
                        m_Value = value;
                        IsValueSet = true;
                        OnPropertyChanged("Value");
                        if (firstTime) {
                            ValueChangedEventArgs e = new ValueChangedEventArgs(this, value);
                            OnValueChanged(e);
                        }
                    }
                } catch {
                }
            }
        }

        /// <summary>
        /// Under the compatibility level an inactive question reads as "". Before any value is set,
        /// the default is evaluated and stored. While the default references questions and the
        /// stored value still equals the last calculated default, the default is re-evaluated so it
        /// follows those questions. A value changed away from the default is left alone. Equality
        /// is compared by Equals for the same type, otherwise by string form. Null and any
        /// exception read as "".
        /// </summary>
        internal virtual object GetValue() {
            try {
                if (this.WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive) {
                    return "";
                }

                if (IsValueSet) {
                    if (DefaultHasQuestionRef) {
                        if ((m_Value == null && CalculatedDefault == null) || (m_Value != null && CalculatedDefault != null && (m_Value.GetType() == CalculatedDefault.GetType() ? m_Value.Equals(CalculatedDefault) : m_Value.ToString() == CalculatedDefault.ToString()))) {
                            DetermineDefault();
                        }
                    }
                    if (m_Value == null) {
                        return "";
                    } else {
                        return m_Value;
                    }

                } else {
                    DetermineDefault();
                    return m_Value;
                }
            } catch {
                return "";
            }
        }

        /// <summary>
        /// Base default is the model's expression. Subclasses can supply another one, and
        /// WireReferences wires whatever is returned.
        /// </summary>
        internal virtual string GetDefault() {
            return QuestionModel.DefaultValue;
        }

        /// <summary>
        /// Evaluates the default expression with any leading '=' removed, converts the result to
        /// the type the question expects, and stores it in both CalculatedDefault and Value. An
        /// empty default sets Value to "" and clears DefaultHasQuestionRef. On an evaluation error
        /// the error text becomes the result under troubleshooting, otherwise the raw expression
        /// does.
        /// </summary>
        private void DetermineDefault() {
            AnswerExpressionBuilder b = new AnswerExpressionBuilder();
            //set the default value
            object result;
            object calculateDefault = null;

            string defaultValue = GetDefault();

            if (string.IsNullOrEmpty(defaultValue)) {
                DefaultHasQuestionRef = false;
                this.Value = "";
                return;
            }

            var unformattedResult = b.Evaluate(defaultValue.TrimStart('='), this.WizardFragment, null, true, LayoutRepeatParent, false, "", null, null);

            if (!string.IsNullOrEmpty(b.ErrorDescription)) {
                //Log
                if (this.WizardFragment.WizardSession.Troubleshooting.HasTroubleshooting) {
                    unformattedResult = b.ErrorDescription;
                } else {
                    unformattedResult = defaultValue;
                }
            }

            // Any '[' marks the expression as referencing questions, and the flag stays true once
            // set. When evaluation succeeded, an evaluated text equal to m_EvaluatedDefault
            // returns early without reassigning Value, so repeated reads through GetValue do not
            // reset anything. Evaluation errors bypass this check.
            DefaultHasQuestionRef = DefaultHasQuestionRef || defaultValue.IndexOf('[') > -1;
            if (DefaultHasQuestionRef && string.IsNullOrEmpty(b.ErrorDescription)) {
                // If we are not yet resolved and a question reference... check for change (resolved &
                // error = risk of troublshooting infinite loop.

                if (m_EvaluatedDefault != null && unformattedResult.ToString() == (string) m_EvaluatedDefault) {
                    // No change occurred. Return existing result.
                    return;
                } else {
                    m_EvaluatedDefault = unformattedResult.ToString();
                }
            }

            // Formulas, marked by a leading '=', are resolved again with ResolveFormula. If that
            // reports an error, the evaluated text is used instead.
            if (!string.IsNullOrEmpty(defaultValue) && defaultValue.StartsWith("=")) {
                result = b.ResolveFormula(defaultValue.TrimStart('='), WizardFragment, null, LayoutRepeatParent, null, false, false);
                if (!string.IsNullOrEmpty(b.ErrorDescription)) {
                    result = unformattedResult;
                }
            } else {
                result = unformattedResult;
            }

            // Numeric results go through GeneralFunctions.ToBool. Text is trimmed and lower-cased,
            // and only the listed strings give false, so "yes" or "x" give true.
            if (QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic) {
                if (Functions.IsNumeric(result)) {
                    calculateDefault = GeneralFunctions.ToBool(result);
                } else {
                    switch (result.ToString().ToLowerInvariant().Trim()) {
                        case "0":
                        case "n":
                        case "no":
                        case "f":
                        case "false":
                        case "":
                            calculateDefault = false;
                            break;
                        default:
                            calculateDefault = true;
                            break;
                    }
                }
            } else if (QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic) {
                // The default becomes the tag value only when the result parses as a guid matching
                // one of this question's answers. Otherwise calculateDefault stays null, and Value
                // is set to null.
                Guid value;
                if (Guid.TryParse(result.ToString(), out value)) {
                    foreach (Answer ans in Answers) {
                        if (ans.AnswerGuid == value) {
                            calculateDefault = AnswerExpressionBuilder.GetTagValue(true, this, null);
                            break;
                        }
                    }
                }
            } else if (QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt) {
                // Dates are parsed with the session's time zone and the current culture, numbers
                // become decimal, and currency is parsed with thousands separators and currency
                // symbols in the question's CurrencyCulture. Input that fails to parse becomes "".
                if (((Design.UserPromptQuestion) QuestionModel).ValidationType == ValidationType.DateType) {
                    DateTime dateResult = DateTime.MinValue;
                    if (DateHelper.TryParseDate(result.ToString(), ref dateResult, WizardFragment.WizardSession.LocalTimezone, CultureInfo.CurrentCulture)) {
                        calculateDefault = dateResult;
                    } else {
                        calculateDefault = "";
                    }
                } else if (((Design.UserPromptQuestion) QuestionModel).ValidationType == ValidationType.Numeric) {
                    if (Functions.IsNumeric(result)) {
                        calculateDefault = Convert.ToDecimal(result);
                    } else {
                        calculateDefault = "";
                    }
                } else if (((Design.UserPromptQuestion) QuestionModel).ValidationType == ValidationType.Currency) {
                    if (!(result is Decimal)) {
                        decimal amount;
                        if (Decimal.TryParse(result.ToString(), NumberStyles.AllowThousands | NumberStyles.Currency, ((UserPromptQuestion)this).CurrencyCulture, out amount)) {
                            calculateDefault = amount;
                        } else {
                            calculateDefault = "";
                        }
                    } else {
                        calculateDefault = result;
                    }
                } else {
                    calculateDefault = result;
                    // Text results are passed through Functions.Left when the model's MaxLength is
                    // positive and the text is not empty.
                    if (((UserPromptQuestion) this).UserPromptQuestionModel.MaxLength > 0 && !string.IsNullOrEmpty(calculateDefault.ToString())) {
                        calculateDefault = Functions.Left(calculateDefault.ToString(), ((UserPromptQuestion) this).UserPromptQuestionModel.MaxLength);
                    }
                }
            } else if (this.QuestionModel is QAWizard.Design.GeolocationQuestion) {
                // A Location result is kept, a string is parsed by Location.FromString, and
                // anything else gives a new Location().
                if (result is Location) {
                    calculateDefault = result;
                } else if (result is string) {
                    calculateDefault = Location.FromString((string)result);
                } else {
                    calculateDefault = new Location();
                }
            } else if (QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Numeric) {
                if (Functions.IsNumeric(result)) {
                    calculateDefault = Convert.ToDecimal(result);
                } else {
                    // A non-numeric result falls back to the model's MinimumValue.
                    calculateDefault = ((Design.NumericQuestion)QuestionModel).MinimumValue;
                }
            } else {
                calculateDefault = result;
            }
            // Assigning Value sets IsValueSet, so later reads return the stored value and
            // re-evaluate only through the DefaultHasQuestionRef check in GetValue.
            CalculatedDefault = calculateDefault;
            this.Value = calculateDefault;
        }

        /// <summary>
        /// Clearing the cached evaluated text keeps DetermineDefault from returning early, so Value
        /// is reassigned even when the expression's result is unchanged.
        /// </summary>
        internal void ResetDefault() {
            m_EvaluatedDefault = null;
            this.DetermineDefault();
        }
        #endregion

        #region References
        /// <summary>
        /// Subscribes this question to the questions referenced in its default, text, help text and
        /// watermark, each with its own handlers, so that a referenced change raises the matching
        /// PropertyChanged. This only happens for questions whose model is visible, or for realtime
        /// parents. changedRow is null when called from SetDefaults and is the added row when
        /// called from the repeat handlers.
        /// </summary>
        internal virtual void WireReferences(RepeatRow changedRow) {
            if (this.QuestionModel.Visibility || this.IsRealtimeParentQuestion) {
                //Wire All
                Page findPage = this.FindPage();
                AnswerExpressionBuilder.WireParentReferences(GetDefault(), findPage, this.LayoutRepeatParent, this.ParentValueChanged, this.ParentRepeatModified, null, changedRow, true, this, this.WizardFragment);
                AnswerExpressionBuilder.WireParentReferences(this.QuestionModel.Text, findPage, this.LayoutRepeatParent, this.TextParentValueChanged, this.TextParentRepeatModified, null, changedRow, true, this, this.WizardFragment);
                AnswerExpressionBuilder.WireParentReferences(this.QuestionModel.HelpText, findPage, this.LayoutRepeatParent, this.HelpTextParentValueChanged, this.HelpTextParentRepeatModified, null, changedRow, true, this, this.WizardFragment);
                AnswerExpressionBuilder.WireParentReferences(this.QuestionModel.Watermark, findPage, this.LayoutRepeatParent, this.WatermarkParentValueChanged, this.WatermarkRepeatModified, null, changedRow, true, this, this.WizardFragment);
            }
        }
        /// <summary>
        /// Resolved on every read, like TextFormatted. The watermark handlers below raise
        /// PropertyChanged for this name.
        /// </summary>
        public string WatermarkFormatted
        {
            get
            {
                return AnswerExpressionBuilder.EvaluateValidReferences(QuestionModel.Watermark, this.WizardFragment, this.LayoutRepeatParent, false);
            }
        }

        protected void WatermarkParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            this.OnPropertyChanged("WatermarkFormatted");
        }

        /// <summary>
        /// When rows are added to a referenced repeat, each new row is wired again for all four
        /// expressions; other modifications only refresh the watermark.
        /// </summary>
        protected void WatermarkRepeatModified(RepeatModifiedEventArgs args)
        {
            this.OnPropertyChanged("WatermarkFormatted");
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(row);
                }
            }
        }
        #endregion

        #region Data Handling
        /// <summary>
        /// Completes set-up after construction. Conditions and answers get their parents,
        /// references are wired, then the active, visible and editable states are computed in that
        /// order, because visibility reads IsActive and editability reads IsActive and IsVisible.
        /// Saved data is applied last, and only when defaultInfo asks for it.
        /// </summary>
        public virtual void SetDefaults(Page currentPage, DefaultInfo defaultInfo) {
            if (m_ActiveConditions != null) {
                m_ActiveConditions.SetParents(this.WizardFragment, this, currentPage, true);
            }
            if (m_VisibleConditions != null) {
                m_VisibleConditions.SetParents(this.WizardFragment, this, currentPage, true);
            }
            if (m_EditableConditions != null) {
                m_EditableConditions.SetParents(this.WizardFragment, this, currentPage, true);
            }
            if (m_MandatoryConditions != null) {
                m_MandatoryConditions.SetParents(this.WizardFragment, this, currentPage, true);
            }

            foreach (Answer ans in Answers) {
                ans.SetParents(currentPage);
            }

            WireReferences(null);
            SetActive();
            SetVisible();
            SetEditable();

            if (defaultInfo.SetValue) {
                DeserializeData(defaultInfo);
            }
        }
        #endregion

        #region References
        /// <summary>
        /// A question referenced by the default changed. Bindings are told Value may differ, which
        /// leads GetValue to re-evaluate, and the change is passed on to this question's own
        /// dependents.
        /// </summary>
        internal void ParentValueChanged(object sender, ValueChangedEventArgs e) {
            OnPropertyChanged("Value");
            NotifyChildren();
        }

        void TextParentValueChanged(object sender, ValueChangedEventArgs e) {
            OnPropertyChanged("TextFormatted");
        }

        void HelpTextParentValueChanged(object sender, ValueChangedEventArgs e) {
            OnPropertyChanged("HelpTextFormatted");
        }

        /// <summary>
        /// A referenced repeat changed, so Value is refreshed. Added rows are wired again so that
        /// their questions also notify this one.
        /// </summary>
        void ParentRepeatModified(RepeatModifiedEventArgs args) {
            OnPropertyChanged("Value");

            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add) {
                foreach (RepeatRow row in args.Rows) {
                    WireReferences(row);
                }
            }
        }

        void TextParentRepeatModified(RepeatModifiedEventArgs args) {
            OnPropertyChanged("TextFormatted");
        }

        void HelpTextParentRepeatModified(RepeatModifiedEventArgs args) {
            OnPropertyChanged("HelpTextFormatted");
        }

        /// <summary>
        /// Passes a change on to this question's dependents, but only when it is a parent question.
        /// The fragment's WireReferenceCallStack holds the questions currently passing changes on,
        /// and a question already on it is skipped. This ends cycles such as A referencing B while
        /// B references A.
        /// </summary>
        void NotifyChildren() {
            if (m_IsParentQuestion && !this.WizardFragment.WireReferenceCallStack.Contains(this)) {
                this.WizardFragment.WireReferenceCallStack.Push(this);
                ValueChangedEventArgs e = new ValueChangedEventArgs(this);
                OnValueChanged(e);
                this.WizardFragment.WireReferenceCallStack.Pop();
            }
        }
        #endregion

        #region Conditions
        /// <summary>
        /// The question is active when its own condition holds and at least one answer wants to be
        /// active. Nothing happens unless that combined result changes, and the layout parent may
        /// then refuse the change through TunnelActiveChanged. On acceptance the state is stored,
        /// events are raised, and answers and children are told. Visibility and editability follow:
        /// deactivation hides and locks, while activation shows and unlocks when IsVisibleSelf and
        /// IsEditableSelf allow and the parent accepts.
        /// </summary>
        internal void SetActive() {
            bool wasActive = m_IsActiveSelf && m_HasActiveDesiredChildren;

            m_IsActiveSelf = (m_ActiveConditions == null || m_ActiveConditions.CheckCondition(false));

            // Check that we have active desired children
            bool isActive = m_IsActiveSelf && m_HasActiveDesiredChildren;

            if (wasActive != isActive) {
                if (LayoutParent.TunnelActiveChanged(isActive)) {
                    m_IsActive = isActive;

                    ActiveEventArgs e = new ActiveEventArgs(isActive);
                    OnActiveChanged(e);

                    // Value is raised because, under the compatibility level, GetValue depends on
                    // IsActive.
                    OnPropertyChanged("Value");

                    foreach (Answer ans in Answers) {
                        ans.BubbleActiveChanged(isActive);
                    }

                    ActivateChildren(isActive);

                    if (CanBeDisplayed) {
                        if (!isActive) {
                            if (m_IsVisible) {
                                LayoutParent.TunnelVisibleChanged(false);
                                m_IsVisible = false;
                                OnPropertyChanged("IsVisible");
                                if (m_IsEditable) {
                                    LayoutParent.TunnelEditableChanged(false);
                                    m_IsEditable = false;
                                    OnPropertyChanged("IsEditable");
                                }
                            }
                        } else {
                            // Editability is restored only inside a successful show, because
                            // IsEditableSelf needs IsVisible to be true first.
                            if (IsVisibleSelf && !m_IsVisible && LayoutParent.TunnelVisibleChanged(true)) {
                                m_IsVisible = true;
                                OnPropertyChanged("IsVisible");
                                if (IsEditableSelf && !m_IsEditable && LayoutParent.TunnelEditableChanged(true)) {
                                    m_IsEditable = true;
                                    OnPropertyChanged("IsEditable");
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Recomputes visibility for displayable questions only. Both wasVisible and isVisible read
        /// IsVisibleSelf, which also needs the question active, so the change is tracked on that
        /// combined value and not on the raw condition. Once the parent accepts, hiding also clears
        /// editability, and showing makes the question editable again if IsEditableSelf holds and
        /// the parent allows.
        /// </summary>
        internal void SetVisible() {
            if (CanBeDisplayed) {
                bool wasVisible = IsVisibleSelf;

                m_IsVisibleSelf = (m_VisibleConditions == null || m_VisibleConditions.CheckCondition(false));

                bool isVisible = IsVisibleSelf;

                if (wasVisible != isVisible) {
                    if (LayoutParent.TunnelVisibleChanged(isVisible)) {
                        m_IsVisible = isVisible;
                        OnPropertyChanged("IsVisible");
                        if (!isVisible && m_IsEditable) {
                            LayoutParent.TunnelEditableChanged(false);
                            m_IsEditable = false;
                            OnPropertyChanged("IsEditable");
                        }
                        if (IsEditableSelf && !m_IsEditable && LayoutParent.TunnelEditableChanged(true)) {
                            m_IsEditable = true;
                            OnPropertyChanged("IsEditable");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern for editability. IsEditableSelf needs the question active and visible, so
        /// an editable condition turning true on a hidden question leaves it locked.
        /// </summary>
        internal void SetEditable() {
            if (CanBeDisplayed) {
                bool wasEditable = IsEditableSelf;

                m_IsEditableSelf = (m_EditableConditions == null || m_EditableConditions.CheckCondition(false));

                bool isEditable = IsEditableSelf;

                if (wasEditable != isEditable) {
                    if (LayoutParent.TunnelEditableChanged(isEditable)) {
                        m_IsEditable = isEditable;
                        OnPropertyChanged("IsEditable");
                    }
                }
            }
        }

        /// <summary>
        /// Troubleshooting makes every question optional. Conditional with no condition counts as
        /// mandatory, and unknown values count as optional.
        /// </summary>
        public bool IsMandatory
        {
            get
            {
                if (this.WizardFragment.WizardSession.Troubleshooting.HasTroubleshooting)
                {
                    return false;
                }
                else
                {
                    switch (this.QuestionModel.Mandatory)
                    {
                        case MandatoryType.No:
                            return false;
                        case MandatoryType.Yes:
                            return true;
                        case MandatoryType.Conditional:
                            if (m_MandatoryConditions == null)
                                return true;
                            else
                                return m_MandatoryConditions.CheckCondition(false);
                        default:
                            return false;
                    }
                }
            }
        }

        /// <summary>
        /// The mandatory marker shows only when the session is not showing optional markers.
        /// IsOptionalShowing covers editable non-mandatory questions in the opposite mode.
        /// </summary>
        public bool IsMandatoryShowing {
            get {
                return this.IsMandatory && !this.WizardFragment.WizardSession.ShowOptional;
            }
        }

        public virtual bool IsOptionalShowing {
            get {
                return !this.IsMandatory && this.WizardFragment.WizardSession.ShowOptional && this.IsEditable;
            }
        }

        /// <summary>
        /// Callbacks given to the Condition objects. A mandatory change alters no state and only
        /// refreshes the three properties that depend on IsMandatory.
        /// </summary>
        void ActiveConditionChanged() {
            SetActive();
        }
        void VisibleConditionChanged() {
            SetVisible();
        }
        void EditableConditionChanged() {
            SetEditable();
        }
        void MandatoryConditionChanged() {
            OnPropertyChanged("IsMandatory");
            OnPropertyChanged("IsMandatoryShowing");
            OnPropertyChanged("IsOptionalShowing");
        }
        #endregion
        /// <summary>
        /// The base version reports an active answer whatever ignoreAnswer is; it is virtual so
        /// subclasses can override it.
        /// </summary>
        internal virtual bool HasActiveAnswer(Answer ignoreAnswer) {
            return true;
        }

        /// <summary>
        /// Appends the question id and raw model text, so "Required" on question 12 with text
        /// "Name" becomes "Required (q12: Name)". The message starts as a warning and becomes an
        /// error when the wizard model enforces validation.
        /// </summary>
        internal Cybevex.Model.Message NewError(string message) {
            Cybevex.Model.Message msg = new Cybevex.Model.Message(message + " (q" + this.ID.ToString() + ": " + this.QuestionModel.Text + ")", Cybevex.Model.MessageLevel.Warning, "ValidationMessage");

            if (this.WizardFragment.WizardSession.WizardModel.EnforceValidation) {
                msg.Severity = Cybevex.Model.MessageLevel.Error;
            }

            return msg;
        }


        /// <summary>
        /// An empty guid returns null without searching the answers.
        /// </summary>
        public Answer FindAnswer(Guid answerGuid) {
            if (answerGuid == Guid.Empty) {
                return null;
            }
            return this.Answers.FindAnswer(answerGuid);
        }

        /// <summary>
        /// Dependent when the model's RepeatParent is the given question's guid.
        /// </summary>
        public virtual bool IsDependant(Question parentQuestion) {
            if (QuestionModel.RepeatParent == parentQuestion.QuestionGuid) {
                return true;
            } else {
                return false;
            }
        }

        #region ILayoutNode Members
        /// <summary>
        /// The fields ending in Self hold the question's own condition results. m_IsActive,
        /// m_IsVisible and m_IsEditable hold the effective state the layout parent accepted.
        /// m_HasActiveDesiredChildren tells whether any answer wants to be active, and
        /// m_ValidationValue keeps the value under validation for sub-clauses.
        /// </summary>
        private bool m_IsActive;
        private bool m_IsActiveSelf;
        private bool m_IsVisible;
        private bool m_IsVisibleSelf;
        private bool m_IsEditable;
        private bool m_IsEditableSelf;
        private bool m_HasActiveDesiredChildren;
        private string m_LastValidationError;
        private object m_Value;
        private object m_EvaluatedDefault;
        private bool m_IsParentQuestion;
        private object m_ValidationValue;

        public bool IsActive {
            get {
                return m_IsActive;
            }
        }

        public bool IsActiveSelf {
            get {
                return m_IsActiveSelf;
            }
        }
        /// <summary>
        /// Ignores the layout parent: own condition plus answers that want to be active.
        /// </summary>
        public bool IsActiveDesired {
            get {
                return IsActiveSelf && m_HasActiveDesiredChildren;
            }
        }

        public bool IsVisible {
            get {
                return m_IsVisible;
            }
        }

        public bool IsVisibleDesired {
            get {
                return IsVisibleSelf;
            }
        }

        /// <summary>
        /// True for an always-displayed question while it is active, or when the raw visible
        /// condition holds for an active display-type question whose model is visible.
        /// </summary>
        public bool IsVisibleSelf {
            get {
                if ((AlwaysDisplay() && IsActive) ||
                    (this.IsVisibleDespiteTroubleshootingMode)) {
                    return true;
                }
                return false;
            }
        }

        public bool IsVisibleDespiteTroubleshootingMode {
            get {
                return (m_IsVisibleSelf &&
                        this.QuestionModel.IsDisplayQuestionType &&
                        this.IsActive &&
                        this.QuestionModel.Visibility);
            }
        }

        public bool IsEditable {
            get {
                return m_IsEditable;
            }
        }

        public bool IsEditableDesired {
            get {
                return IsEditableSelf;
            }
        }

        /// <summary>
        /// Requires the own editable condition plus effective activity and visibility.
        /// </summary>
        public bool IsEditableSelf {
            get {
                if (m_IsEditableSelf && this.IsActive && this.IsVisible) {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Called by an answer whose own active state changed. A child turning active sets the
        /// children flag. A child turning inactive clears it only when no answer's own condition
        /// still holds; the loop stops at the first answer that does. The question then activates
        /// if it wants to and its parent agrees, or it deactivates, hides and locks when no answer
        /// wants it. The return tells the child whether its change was accepted.
        /// </summary>
        public bool TunnelActiveChanged(bool isChildActive) {
            if (isChildActive) {
                m_HasActiveDesiredChildren = true;
            } else {
                bool hasActiveChild = false;
                foreach (Answer ans in Answers) {
                    hasActiveChild = ans.IsActiveSelf;
                    if (hasActiveChild) break;
                }

                if (!hasActiveChild) {
                    m_HasActiveDesiredChildren = false;
                }
            }

            if (m_HasActiveDesiredChildren && IsActiveSelf && !m_IsActive) {
                if (this.LayoutParent.TunnelActiveChanged(true)) {
                    m_IsActive = true;

                    ActiveEventArgs e = new ActiveEventArgs(true);
                    // After activation, visibility and then editability are restored when the
                    // question wants them and the parent accepts, in the same way as in SetActive.
                    OnActiveChanged(e);

                    // Temp fix - Setting visibile and editable to fix 11922
                    if (IsVisibleSelf && !m_IsVisible && LayoutParent.TunnelVisibleChanged(true)) {
                        m_IsVisible = true;
                        OnPropertyChanged("IsVisible");

                        if (IsEditableSelf && !m_IsEditable && LayoutParent.TunnelEditableChanged(true)) {
                            m_IsEditable = true;
                            OnPropertyChanged("IsEditable");
                        }
                    }

                    return true;
                } else {
                    return false;
                }
            } else if (!m_HasActiveDesiredChildren && m_IsActive) {
                // The parent is told, but its answer is not checked; the question deactivates
                // either way.
                this.LayoutParent.TunnelActiveChanged(false);
                m_IsActive = false;

                ActiveEventArgs e = new ActiveEventArgs(false);
                OnActiveChanged(e);

                // Temp fix - Setting visibile and editable to fix 11922
                LayoutParent.TunnelVisibleChanged(false);
                m_IsVisible = false;
                OnPropertyChanged("IsVisible");

                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");


                return true;
            } else if (isChildActive && !m_IsActive) {
                return false;
            } else {
                return true;
            }
        }

        /// <summary>
        /// Called from above when the containing node's active state changes. Deactivation clears
        /// active, visible and editable together and pushes false to the answers and children.
        /// Activation needs the question's own condition and an answer that wants to be active. It
        /// does not check m_IsActive, so an already active question raises its events again.
        /// Visibility and editability are then restored through the parent's Tunnel checks.
        /// </summary>
        public void BubbleActiveChanged(bool isParentActive) {
            if (!isParentActive && m_IsActive) {
                m_IsActive = false;
                m_IsVisible = false;
                m_IsEditable = false;
                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");

                ActiveEventArgs e = new ActiveEventArgs(false);
                OnActiveChanged(e);

                foreach (Answer ans in Answers) {
                    ans.BubbleActiveChanged(false);
                }
                ActivateChildren(false);
            } else if (isParentActive && IsActiveSelf && m_HasActiveDesiredChildren) {
                m_IsActive = true;

                ActiveEventArgs e = new ActiveEventArgs(true);
                OnActiveChanged(e);
                OnPropertyChanged("Value");

                foreach (Answer ans in Answers) {
                    ans.BubbleActiveChanged(true);
                }
                ActivateChildren(true);

                if (IsVisibleSelf && LayoutParent.TunnelVisibleChanged(true)) {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");

                    if (IsEditableSelf && LayoutParent.TunnelEditableChanged(true)) {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
                    }
                }
            }
        }

        /// <summary>
        /// Applies only to displayable questions. Hiding clears both visible and editable, while
        /// showing sets visible whenever IsVisibleSelf holds, without asking the parent again.
        /// </summary>
        public void BubbleVisibleChanged(bool isParentVisible) {
            if (this.CanBeDisplayed) {
                if (!isParentVisible && m_IsVisible) {
                    m_IsVisible = false;
                    m_IsEditable = false;
                    OnPropertyChanged("IsVisible");
                    OnPropertyChanged("IsEditable");
                } else if (isParentVisible && IsVisibleSelf) {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");
                    if (IsEditableSelf && LayoutParent.TunnelEditableChanged(true)) {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
                    }
                }
            }
        }

        /// <summary>
        /// A question's own visibility does not follow its answers, so a child may only be
        /// visible (or editable) while the question is.
        /// </summary>
        public bool TunnelVisibleChanged(bool isChildVisible) {
            return !isChildVisible || m_IsVisible;
        }

        /// <summary>
        /// Same rule for editing: a child may become editable only while this question is editable,
        /// and becoming read-only is always allowed.
        /// </summary>
        public bool TunnelEditableChanged(bool isChildEditable) {
            return !isChildEditable || m_IsEditable;
        }

        /// <summary>
        /// Only for displayable questions; enabling needs IsEditableSelf, which already requires
        /// active and visible.
        /// </summary>
        public void BubbleEditableChanged(bool isParentEditable) {
            if (this.CanBeDisplayed) {
                if (!isParentEditable && m_IsEditable) {
                    m_IsEditable = false;
                    OnPropertyChanged("IsEditable");
                } else if (isParentEditable && IsEditableSelf) {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
                }
            }
        }
        #endregion

        #region Validation
        /// <summary>
        /// Reflects the last check that ran; Validate clears the message first.
        /// </summary>
        public bool HasValidationErrors() {
            return !string.IsNullOrEmpty(this.LastValidationMessage);
        }
        #endregion

        #region Data Handling
        /// <summary>
        /// Returns at most one "q" element. The Full format always includes the question,
        /// VisibleOnly includes it only when it is editable, and other formats only when it is
        /// active. Subclasses add data through SerializeDataInternal, and answers go under an "as"
        /// child when any answer produced a node. Comments and views are added for visible
        /// questions with live comments, creating the element if needed. Any exception is logged as
        /// a warning and gives an empty array.
        /// </summary>
        public XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData) {
            try {
                XElement qNode = null;
                bool forceQuestion = false;
                if ((format & AnswerFileFormat.Full) == AnswerFileFormat.Full ||
                    (((format & AnswerFileFormat.VisibleOnly) == AnswerFileFormat.VisibleOnly && this.IsEditable) ||
                     ((format & AnswerFileFormat.VisibleOnly) != AnswerFileFormat.VisibleOnly && this.IsActive))) {
                    qNode = CreateQuestionElement();
                    SerializeDataInternal(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData, qNode, ref forceQuestion);

                    XElement aNode = new XElement("as");
                    foreach (Answer ans in this.Answers) {
                        XElement ansNode = ans.SerializeData(format, includeDefaults, xmlDom, labelsNode);
                        if (ansNode != null) {
                            aNode.Add(ansNode);
                        }
                    }

                    if (aNode.HasElements) {
                        qNode.Add(aNode);
                    }
                }

                if (this.IsVisible && HasComments) {
                    if (qNode == null) {
                        qNode = CreateQuestionElement();
                        // An element created only for comments records the question's editability
                        // in "ed".
                        qNode.Add(new XAttribute((XName) "ed", IsEditable.ToString()));
                    }
                    foreach (XElement item in GetCommentsAsXElements(inProgress)) {
                        qNode.Add(item);
                    }

                    foreach (XElement item in GetCommentViewsAsXElements()) {
                        qNode.Add(item);
                    }
                }

                if (qNode != null) {
                    // "qid" is always present, so an element with nothing beyond it is dropped
                    // unless the subclass forced it.
                    if (forceQuestion || qNode.HasElements || qNode.Attributes().Count() > 1) {
                        return new[] { qNode };
                    }
                }
            } catch (Exception ex) {
                Cybevex.Model.Message msg = new Cybevex.Model.Message("Wizard to Answer File: Q" + this.ID.ToString() + " - " + ex.Message, Cybevex.Model.MessageLevel.Warning);
                this.WizardFragment.WizardSession.AddMessage(msg);
            }

            return new XElement[] { };
        }

        private XElement CreateQuestionElement() {
            XElement qNode;
            qNode = new XElement("q");
            qNode.Add(new XAttribute("qid", this.QuestionGuid.ToString()));
            return qNode;
        }

        protected virtual void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode,
                                                        Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion) {

        }

        /// <summary>
        /// Restores state from answer-file XML. Logic questions lose their selections first, so
        /// only saved ones remain. The question element is found by "qid" in the new format, or by
        /// QuestionGuid or QuestionId in the old one. Comments and views are read from "ct" and
        /// "cv" children. Each answer takes its value from its matching element, or from the labels
        /// dictionary when it is saved by label. Any exception ends the method silently.
        /// </summary>
        public void DeserializeData(DefaultInfo defaultInfo) {
            try {
                //Get the XmlNode that we want to set the values for
                IEnumerable<XElement> answersNodeLst = null;
                XElement currentQuestion = null;

                if (QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic ||
                    QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic) {
                    //Clear existing selections
                    foreach (Answer ans in this.Answers) {
                        ans.Selected = false;
                    }
                }

                if (defaultInfo.XmlNode != null) {
                    if (defaultInfo.NewStyle) {
                        currentQuestion = defaultInfo.XmlNode.Descendants("q").Where(MatchesNewStyleQuestion).FirstOrDefault();
                    } else {
                        currentQuestion = defaultInfo.XmlNode.Descendants("Question").Where(MatchesOldStyleQuestion).FirstOrDefault();
                    }

                    if (currentQuestion != null) {
                        //Find answers if they are available
                        if (currentQuestion.Element("as") != null) {
                            answersNodeLst = currentQuestion.Element("as").Elements("a");
                        } else if (currentQuestion.Element("Answers") != null) {
                            answersNodeLst = currentQuestion.Element("Answers").Elements("Answer");
                        }

                        #region comments

                        if (currentQuestion.Element("ct") != null) {
                            IEnumerable<XElement> commentsNodeList = currentQuestion.Elements("ct");
                            // Missing optional attributes fall back to defaults: "cid" to a new
                            // guid, "nw" to Guid.Empty, "k" and "d" to false, and "kfd" to
                            // default(DateTime). A missing "dn" or "tm" throws, which ends
                            // deserialization for this question in the outer catch.
                            this.Comments = (from data in commentsNodeList
                                             select new Comment {
                                                 CommenterName = data.Attribute((XName) "dn").Value,
                                                 Id = data.Attribute((XName) "cid") != null ? new Guid(data.Attribute((XName) "cid").Value) : Guid.NewGuid(),
                                                 CommentText = data.Value,
                                                 UserId = data.Attribute((XName) "nw") != null ? new Guid(data.Attribute((XName) "nw").Value) : Guid.Empty,
                                                 Keep = data.Attribute((XName) "k") != null && data.Attribute((XName) "k").Value == "1",
                                                 KeepFlagDate = data.Attribute((XName) "kfd") != null ? DateHelper.UtcJsStringToDateTime(data.Attribute((XName) "kfd").Value) : default(DateTime),
                                                 TimeStamp = DateHelper.UtcJsStringToDateTime(data.Attribute((XName) "tm").Value),
                                                 Deleted = data.Attribute((XName) "d") != null && data.Attribute((XName) "d").Value == "1"
                                             }).ToList();
                        }

                        if (currentQuestion.Element("cv") != null) {
                            IEnumerable<XElement> ctvNodeList = currentQuestion.Elements("cv");
                            // ToDictionary throws on a repeated "vid", which the outer catch also
                            // swallows.
                            this.CommentsLastViewed = (from data in ctvNodeList
                                                       select new KeyValuePair<Guid, DateTime>(new Guid(data.Attribute((XName) "vid").Value), DateHelper.UtcJsStringToDateTime(data.Value))).ToDictionary(k => k.Key, k => k.Value);
                        }

                        #endregion
                    }
                }
                
                // Runs even when no matching question element was found, in which case the node
                // passed is null.
                DeserializeDataInternal(currentQuestion, defaultInfo);

                foreach (Answer ans in this.Answers) {
                    //See if the value is in the AnswerFile
                    bool valueFound = false;
                    string value = null;
                    if (answersNodeLst != null) {
                        XElement currentAnswer = null;
                        if (defaultInfo.NewStyle) {
                            currentAnswer = answersNodeLst.Where(xmlA => (string) xmlA.Attribute((XName) "aid") == ans.AnswerGuid.ToString()).FirstOrDefault();
                        } else {
                            // Old-format answers match by guid or by numeric id, and the first
                            // match wins.
                            currentAnswer = answersNodeLst.Where(xmlA => (string) xmlA.Attribute((XName) "AnswerGuid") == ans.AnswerGuid.ToString() || (string) xmlA.Attribute((XName) "AnswerId") == ans.ID.ToString()).FirstOrDefault();
                        }
                        if (currentAnswer != null) {
                            valueFound = true;
                            // value stays null when the matching element has no value attribute,
                            // and that null is still passed to SetValueAsString.
                            if (currentAnswer.Attribute((XName) "v") != null) {
                                value = currentAnswer.Attribute((XName) "v").Value;
                            } else if (currentAnswer.Attribute((XName) "AnswerValue") != null) {
                                value = currentAnswer.Attribute((XName) "AnswerValue").Value;
                            }
                        }
                    }

                    // A label value overrides any value found in the file for the same answer.
                    if (defaultInfo.LabelsDictionary != null && ans.AnswerModel.SaveToAnswerFileBy == Cybevex.QAWizard.Design.Answer.SaveAnswerByEnum.SaveByLabel && defaultInfo.LabelsDictionary.ContainsKey(ans.AnswerModel.SaveToAnswerFileLabel)) {
                        //Find value from labels file
                        valueFound = true;
                        XElement label = defaultInfo.LabelsDictionary[ans.AnswerModel.SaveToAnswerFileLabel];

                        if (LayoutRepeatParent != null) {
                            //Looking for a row data
                            XElement specificLabel = AnswerFileHelper.GetLabelByItemIndex(this, (XElement) label.FirstNode);
                            if (specificLabel != null) {
                                value = specificLabel.Value;
                            }
                        } else {
                            value = label.Value;
                        }
                    }

                    if (valueFound) {
                        ans.SetValueAsString(value, defaultInfo.FormatProvider);
                    }
                }

                // Subclass hook that runs after every answer has received its value.
                DeserializeDataPost(defaultInfo);
            } catch {
            }
        }

        protected virtual void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo) { }

        protected virtual void DeserializeDataPost(DefaultInfo defaultInfo) { }
        #endregion

        protected void OnPropertyChanged(string name) {
            if (m_PropertyChanged != null) {
                m_PropertyChanged(this, new PropertyChangedEventArgs(name));
            }
        }

        public Page FindPage() {
            return LayoutParent.FindPage();
        }


        /// <summary>
        /// Creates a bare instance and fills it through the internal Clone. Subclasses can pass
        /// their own instance to it.
        /// </summary>
        public virtual ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction) {
            Question retVal = new Question();
            Clone(retVal, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return retVal;
        }

        /// <summary>
        /// LayoutParent is set and the clone registered before CloneInit, because CloneInit's
        /// IsParentQuestion setter reaches FindPage through LayoutParent.
        /// </summary>
        internal void Clone(Question result, WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction) {
            result.LayoutParent = layoutParent;
            addFunction(result);
            result.CloneInit(QuestionModel, layoutRepeatParent, m_IsActive, m_IsActiveSelf, m_IsVisible, m_IsVisibleSelf, m_IsEditable, m_IsEditableSelf, m_HasActiveDesiredChildren, m_Value, this.IsValueSet, m_EvaluatedDefault, this.CalculatedDefault, wizardFragment, m_IsParentQuestion, this.IsRealtimeParentQuestion, this.DefaultHasQuestionRef, m_ActiveConditions, m_VisibleConditions, m_EditableConditions, m_MandatoryConditions, this.Answers, this.Comments, this.CommentsLastViewed);
        }

        /// <summary>
        /// The base version returns null, which the AllOf and AnyOf checks turn into "".
        /// </summary>
        public virtual object WorkflowReferenceValue(Guid answerGuid) {
            return null;
        }

        /// <summary>
        /// Cleans up the answers and drops every subscriber to this question's events, so it raises
        /// nothing to former listeners.
        /// </summary>
        public virtual void Cleanup() {
            foreach (Answer ans in Answers) {
                ans.Cleanup();
            }

            m_ValueChanged = null;
            m_ActiveChanged = null;
            m_PropertyChanged = null;
        }

        /// <summary>
        /// Questions that are not displayable skip the visibility and editability updates in
        /// SetActive, SetVisible, SetEditable and the Bubble methods.
        /// </summary>
        bool CanBeDisplayed {
            get {
                return (this.AlwaysDisplay()) ||
                       (QuestionModel.IsDisplayQuestionType && QuestionModel.Visibility);
            }
        }

        protected virtual bool AlwaysDisplay() {
            return false;
        }

        /// <summary>
        /// An always-displayed question can be visible through IsVisibleSelf while this is still
        /// true.
        /// </summary>
        public bool OnlyVisibleForTroubleshooting
        {
            get
            {
                return !this.IsVisibleDespiteTroubleshootingMode;
            }
        }

        /// <summary>
        /// The base version has no children to update.
        /// </summary>
        internal virtual void ActivateChildren(bool newActive) {

        }

        /// <summary>
        /// Guid.ToString gives lowercase hex, so a "qid" written in upper case does not match.
        /// </summary>
        private bool MatchesNewStyleQuestion(XElement xmlQ) {
            return (string) xmlQ.Attribute((XName) "qid") == this.QuestionModel.QuestionGuid.ToString();
        }

        private bool MatchesOldStyleQuestion(XElement xmlQ) {
            return ((string) xmlQ.Attribute((XName) "QuestionGuid") == this.QuestionModel.QuestionGuid.ToString() ||
                    (string) xmlQ.Attribute((XName) "QuestionId") == this.QuestionModel.ID.ToString());
        }
    }
}
