/*
 * Models a wizard question whose answers are rows of a data source. The selection is kept either
 * as a single SelectedIndex or as a list of SelectedIndices strings, where "None" marks an
 * explicit empty selection. Parent questions feed it through filter values, a hierarchical parent
 * and, for repeaters, the rows of a page or section. Their change events are queued through the
 * session and handled in DataParent_ValueChangedCallback, which captures the current selection by
 * value, lets the data change and then restores the selection or falls back to the default.
 * GetCriteria turns designer filters and user filters into the combined data filter and cache key
 * for lookups. Answer-file serialization writes the selection, user filters, uploaded data and
 * optional CSV rows, and deserialization reads them back while value-changed events stay deferred
 * until loading ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;

using System.Threading.Tasks;
using Cybevex.Common;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// A question backed by an IDataSource that also acts as a repeat source and a layout node. The
    /// constructor wires the data source back to this question through DataSource.Question, so
    /// every later data call can read the question's filters and selection state. Most selection
    /// changes go through the SelectedIndex and SelectedIndices setters or OnValueChanged, so
    /// dependants are notified.
    /// </summary>
    [Serializable()]
    public sealed class DatasourceQuestion : Question, IRepeatSource, ILayoutNode
    {
        /// <summary>
        /// Constant to force queries that specify a non-empty filter to return no results
        /// </summary>
        public const string SKIPWITHOUTVALUE = "[SkipWithoutValue]";

        /// <summary>
        /// Data set directly through CustomData, for example an uploaded data set. While it is
        /// non-null it wins over any data the session provides for this data source's guid.
        /// </summary>
        private string m_CustomData = null;

        // Repeat source variables
        private List<DatasourceQuestion> m_RepeatDependants = null;
        /// <summary>
        /// Backing delegate for ParentFilterChanged. The custom add accessor keeps one copy of each
        /// handler, and Cleanup clears it to drop all subscribers at once.
        /// </summary>
        private event EventHandler m_ParentFilterChanged;

        /// <summary>
        /// Created lazily by the UserFilters getter. It holds field filters restored from the
        /// answer file, which are serialized under the "Fields" element and ANDed into the criteria
        /// by GetCriteria.
        /// </summary>
        private List<UserFilter> m_UserFilters;

        // Store the user input
        private string m_UserEntered = null;

        /// <summary>
        /// Indicates whether the ValueChanged event was raised during on the parent's value changed event.
        /// </summary>
        internal bool ValueChangedWasRaised { get; set; }

        /// <summary>
        /// Obtained from the service locator in the designer constructor, or cloned in Clone.
        /// Nearly every data and selection operation in this class goes through it.
        /// </summary>
        public IDataSource DataSource { get; set; }
        /// <summary>
        /// Set by SetHierarchicalParent from the model's DataSourceHierarchyGuid. Its selection
        /// contributes to this question's cache key, and its ValueChanged event clears this
        /// question's cache and queues a refresh.
        /// </summary>
        public DatasourceQuestion HierarchicalDataParent { get; set; }
        /// <summary>
        /// Row index that the default value last resolved to, or -1 when none has been evaluated.
        /// CheckAndSetDefaultValue compares against it to skip reapplying a referenced default that
        /// still points at the same row.
        /// </summary>
        public int EvaluatedIndex { get; set; }
        /// <summary>
        /// While true, the SelectedIndex getter reports 0 and the SelectedIndices getter hands out
        /// a new empty list once the backing list exists, so reads do not reflect the stored
        /// selection.
        /// </summary>
        public bool UsingOfflineAnswerFileData { get; set; }

        /// <summary>
        /// Backing value for SelectedIndex. -1 means no row is selected; the designer constructor
        /// starts it at 0 only for hidden single-selection questions.
        /// </summary>
        private int m_SelectedIndex = 0;
        /// <summary>
        /// Backing list for SelectedIndices, holding row indices as strings. It can also hold the
        /// single marker "None", or, when the default type is not Value, the raw default text.
        /// </summary>
        private List<string> m_SelectedIndices;
        private bool m_UsingExpiredData;
        /// <summary>
        /// Set when a value change arrives while an answer file is still loading, or when
        /// deserialization swaps in matching provided data. DeserializeDataInternal fires the
        /// deferred OnValueChanged once m_Deserialized is true.
        /// </summary>
        private bool m_PendingEvent;

        /// <summary>
        /// Created on first access through QueryData and kept for the lifetime of the question.
        /// </summary>
        private List<KeyValuePair<double, string>> m_QueryData = null;

        public Filter Filters { get; set; }
        public bool IsResolvingPerRowFormula { get; set; }

        /// <summary>
        /// Text typed by the user, pushed into every filter clause whose parent type is
        /// UserEntered. A new value is stored and pushed only when it differs from the current one
        /// and a filter tree exists.
        /// </summary>
        public string UserEntered 
        {
            get { return m_UserEntered; }
            set
            {
                if ((value != m_UserEntered) && (Filters != null))
                {
                    m_UserEntered = value;
                    UpdateUserEnteredFilterValuesRecursive(Filters);
                }
            }
        }
        /// <summary>
        /// Raises PropertyChanged on every assignment, even when the value is unchanged.
        /// </summary>
        public bool UsingExpiredData
        {
            get { return m_UsingExpiredData; }
            set { m_UsingExpiredData = value; OnPropertyChanged("UsingExpiredData"); }
        }

        /// <summary>
        /// For QA repeater questions, set in SetDefaults to the repeater found by the model's
        /// DataObjectGuid. GetRepeatDefaultRow compares repeat rows' associated nodes against this
        /// instance.
        /// </summary>
        public IRepeatSource ParentRepeatSource { get; set; }
        public int RepeatRowIndex { get; set; } = -1;

        /// <summary>
        /// Set at the end of DeserializeDataInternal. Until then, value changes raised while the
        /// session is in answer-file load mode are only recorded in m_PendingEvent.
        /// </summary>
        private bool m_Deserialized = false;

        public Design.RepeatSourceType RepeatSourceType
        {
            get { return DatasourceQuestionModel.RepeatSourceType; }
        }

        public Guid RepeatSourceGuid
        {
            get { return DatasourceQuestionModel.RepeatSourceGuid; }
        }

        public Guid RepeatSourceAttributeGuid
        {
            get { return DatasourceQuestionModel.RepeatSourceAttributeGuid; }
        }

        /// <summary>
        /// A cache of results for e.g: CountMatches
        /// </summary>
        public List<KeyValuePair<double, string>> QueryData
        {
            // Creates the list on first access, so callers never see null and share one list per
            // question.
            get
            {
                if (m_QueryData == null)
                {
                    m_QueryData = new List<KeyValuePair<double, string>>();
                }

                return m_QueryData;
            }
        }

        /// <summary>
        /// Cleared permanently by the CustomData setter. After an explicit assignment, even a later
        /// null, the getter no longer falls back to session-provided data.
        /// </summary>
        internal bool m_UseWizardProvidedData = true;

        /// <summary>
        /// Parameterless constructor used by Clone. Clone fills in the data source, filters and
        /// selection afterwards.
        /// </summary>
        public DatasourceQuestion()
        {
        }

        public DatasourceQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
            // The data source is resolved per question, and its Question back-reference is set so
            // it can read this question's model, filters and selection.
            DataSource = ServiceLocator.Current.GetInstance<IDataSource>();
            if (DataSource != null)
            {
                DataSource.Question = this;
            }
            // Single selection starts at -1 (nothing chosen) when visible, but at 0 (first row)
            // when hidden, because a hidden question cannot be answered by the user. Multiple
            // selection always starts at -1 and relies on SelectedIndices instead.
            if (questionModel.SelectionType == Cybevex.Model.SelectionType.Single)
            {
                m_SelectedIndex = questionModel.Visibility ? -1 : 0;
            }
            else
            {
                m_SelectedIndex = -1;
            }
            EvaluatedIndex = -1;

            if (((Design.DatasourceQuestion)questionModel).Filters != null)
            {
                // Wraps the design-time filter tree in a runtime Filter whose clause values are
                // filled later by CheckFilters and by the UserEntered setter.
                Filters = new Filter(((Design.DatasourceQuestion)questionModel).Filters);
            }
        }

        public event EventHandler ParentFilterChanged
        {
            add
            {
                // Adds a handler only if an equal delegate, meaning the same target and method, is
                // not already in the invocation list. Repeated wiring therefore does not raise the
                // same handler twice.
                if (m_ParentFilterChanged == null || !m_ParentFilterChanged.GetInvocationList().Contains(value))
                {
                    m_ParentFilterChanged += value;
                }
            }
            remove
            {
                m_ParentFilterChanged -= value;
            }
        }

        public Design.DatasourceQuestion DatasourceQuestionModel
        {
            get { return (Design.DatasourceQuestion)QuestionModel; }
        }

        /// <summary>
        /// Filter parents are registered before the repeater is looked up and wired, and only then
        /// does the base class apply defaults. This way, any value changes raised during defaulting
        /// already reach the filter subscriptions.
        /// </summary>
        public override void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            if (Filters != null)
            {
                Filters.SetParents(WizardFragment, this);
            }

            if (DatasourceQuestionModel.IsQARepeater)
            {
                // Finds the repeater that supplies this question's data object within the current
                // repeat row, then subscribes to its row moves and modifications.
                ParentRepeatSource = this.WizardFragment.FindRepeater(DatasourceQuestionModel.DataObjectGuid, LayoutRepeatParent);
                WireRepeater(ParentRepeatSource);
            }

            base.SetDefaults(currentPage, defaultInfo);
        }

        /// <summary>
        /// Resolves the hierarchical parent within the same repeat row and subscribes to its value
        /// changes. It marks the parent as a parent question, and also as a realtime parent when
        /// this question is visible on the same page. Clone calls it again so the copy binds to the
        /// parent in its own fragment.
        /// </summary>
        internal void SetHierarchicalParent()
        {
            if (DatasourceQuestionModel.DataSourceHierarchyGuid != System.Guid.Empty)
            {
                HierarchicalDataParent = (DatasourceQuestion)WizardFragment.FindQuestion(DatasourceQuestionModel.DataSourceHierarchyGuid, LayoutRepeatParent);
                if (HierarchicalDataParent != null)
                {
                    HierarchicalDataParent.ValueChanged += HierarchicalParent_ValueChanged;
                    HierarchicalDataParent.IsParentQuestion = true;
                    if (this.QuestionModel.Visibility && HierarchicalDataParent.FindPage() == this.FindPage())
                    {
                        HierarchicalDataParent.IsRealtimeParentQuestion = true;
                    }
                }
            }
        }

        /// <summary>
        /// Sets the default value for the dropdown.
        /// </summary>
        /// <param name="determineDefault">Whether or not to calculate the default (used for offline mode)</param>
        public void CheckAndSetDefaultValue(bool determineDefault = true)
        {
            // Three default forms are handled. An integer with the Index type is a 1-based row
            // number. "None" with the Index type means an explicit empty selection. Anything else
            // is treated as an expression, which may reference other questions, and resolved to a
            // key value.
            if (!String.IsNullOrEmpty(this.QuestionModel.DefaultValue))
            {
                if (DatasourceQuestionModel.DefaultType == Cybevex.Model.DefaultValueType.Index && Functions.IsInt(this.QuestionModel.DefaultValue))
                {
                    // Converts the 1-based default to a 0-based row index; a default of "3"
                    // selects row 2.
                    int index = Convert.ToInt32(this.QuestionModel.DefaultValue) - 1;

                    DefaultHasQuestionRef = false;

                    SelectedIndex = index;
                    SelectedIndices = new List<string>(1) { index.ToString() };
                }
                else if (DatasourceQuestionModel.DefaultType == Cybevex.Model.DefaultValueType.Index && this.QuestionModel.DefaultValue == "None")
                {
                    DefaultHasQuestionRef = false;
                    SelectedIndices = new List<string>(1) { "None" };
                    EvaluatedIndex = -1;
                }
                else
                {
                    // A leading '=' is stripped before evaluation. If the resolved text differs
                    // from the raw default, the default is treated as containing a question
                    // reference and is tracked through EvaluatedIndex.
                    string resolvedDefaultValue = AnswerExpressionBuilder.EvaluateValidReferences(this.QuestionModel.DefaultValue.TrimStart('='), this.WizardFragment, LayoutRepeatParent, false);
                    DefaultHasQuestionRef = resolvedDefaultValue != this.QuestionModel.DefaultValue;

                    // Looks up the row whose ValueField matches the resolved key. The final
                    // argument passes through whether the default may be determined now, which is
                    // false for offline and refresh calls.
                    var newIndex = DataSource.GetIndexByKeyValue(resolvedDefaultValue, DatasourceQuestionModel.ValueField, false, determineDefault);
                    if (DefaultHasQuestionRef)
                    {
                        // When a referenced default resolves to the same row as last time, the
                        // method returns early. The current selection is left as is and IsValueSet
                        // is not reset, so a user's choice survives unrelated reference changes.
                        if (this.EvaluatedIndex > -1 && newIndex == this.EvaluatedIndex)
                        {
                            return;
                        }

                        this.EvaluatedIndex = newIndex;
                    }

                    // Only the Value default type turns the found row into a selection. Other
                    // types store the raw default text in SelectedIndices, leaving SelectedIndex
                    // untouched.
                    if (DatasourceQuestionModel.DefaultType == Model.DefaultValueType.Value)
                    {
                        SelectedIndex = newIndex;

                        if (newIndex == -1)
                        {
                            SelectedIndices = new List<string>(1) { "None" };
                        }
                        else
                        {
                            SelectedIndices = new List<string>(1) { newIndex.ToString() };
                        }
                    }
                    else
                    {
                        SelectedIndices = new List<string>(1) { this.QuestionModel.DefaultValue };
                    }

                    this.EvaluatedIndex = newIndex;
                }
            }
            else if (this.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Single)
            {
                // With no default, single selection resets to the constructor's baseline: -1 when
                // visible, 0 when hidden.
                SelectedIndex = this.QuestionModel.Visibility ? -1 : 0;
            }
            else
            {
                SelectedIndices = new List<string>();
            }

            // The SelectedIndex and SelectedIndices setters mark the value as set. Clearing it
            // here makes a defaulted selection count as not user-set, which
            // DataParent_ValueChangedCallback checks before preserving a selection.
            IsValueSet = false;
        }

        /// <summary>
        /// A mandatory question fails when upload is allowed but no custom data exists, or when no
        /// selection is made. After that, every answer that has validation rules is checked, and
        /// the first failing rule or any exception marks the question invalid.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool valid = true;
            if (IsMandatory)
            {
                if (DatasourceQuestionModel.AllowUserUpload && !IsCustomDataSet)
                {
                    LastValidationMessage = Resources.Strings.MandatoryQuestionNotAnswered;
                    valid = false;
                }
                else if (!IsSelectionMade)
                {
                    try
                    {
                        // Fetches the data once in case loading it establishes a selection. Any
                        // error is ignored and the selection is simply checked again.
                        DataSource.GetData(true);
                    }
                    catch (Exception)
                    {
                    }

                    if (!IsSelectionMade)
                    {
                        // The message depends on how the question is shown: a pick prompt for
                        // dropdown and autocomplete, a search prompt for search, and a generic
                        // required message otherwise.
                        if (this.QuestionModel.DisplayType == Model.QuestionDisplayType.Dropdown
                            || this.QuestionModel.DisplayType == Model.QuestionDisplayType.AutoComplete)
                        {
                            LastValidationMessage = Resources.Strings.SelectAnOption;
                        }
                        else if (this.QuestionModel.DisplayType == Model.QuestionDisplayType.Search)
                        {
                            LastValidationMessage = Resources.Strings.SearchAndSelectAnOption;
                        }
                        else
                        {
                            LastValidationMessage = Resources.Strings.RequiredField;
                        }
                        valid = false;
                    }
                }
            }

            if (valid)
            {
                // Answer rules run only when the selection checks passed. Each answer's output
                // value is validated against its own rules and data field.
                foreach (Answer answer in this.Answers)
                {
                    if (answer.AnswerModel.HasValidationRules)
                    {
                        try
                        {
                            var value = answer.OutputValue(false);
                            if (!ValidateRules(value, answer.AnswerModel.Validations, answer.AnswerModel.DataField))
                            {
                                valid = false;
                                break;
                            }
                        }
                        catch
                        {
                            valid = false;
                            break;
                        }
                    }
                }
            }

            return valid;
        }

        /// <summary>
        /// Returns the locally set data first, then the session's provided data for this data
        /// source's guid while fallback is still allowed, otherwise null.
        /// </summary>
        public string CustomData
        {
            get
            {
                if (m_CustomData != null)
                {
                    return m_CustomData;
                }

                if (m_UseWizardProvidedData && this.WizardFragment.WizardSession.ProvidedData.ContainsKey(DatasourceQuestionModel.DataSourceGuid))
                {
                    return this.WizardFragment.WizardSession.ProvidedData[DatasourceQuestionModel.DataSourceGuid];
                }

                return null;
            }
            set
            {
                // A null assigned while nothing is set is ignored. Any other assignment stores the
                // value, turns off the session fallback, clears the data cache and raises a value
                // change, so dependants re-query.
                if (m_CustomData != null || value != null)
                {
                    m_CustomData = value;

                    m_UseWizardProvidedData = false;

                    DataSource.ClearCacheAndExpectChange();

                    this.OnValueChanged(new ValueChangedEventArgs(this));
                }
            }
        }

        /// <summary>
        /// True when either local custom data or session-provided data for this data source exists.
        /// </summary>
        public bool IsCustomDataSet
        {
            get { return CustomData != null; }
        }

        /// <summary>
        /// Opens the data reader and calls the action once per row with a 0-based row index, using
        /// MoveNext so dependants are refreshed for each row. Errors are reported as session
        /// messages and stop the loop. The reader is closed afterwards, including after a caught
        /// error.
        /// </summary>
        public void RepeatSourceForEach(Action<int> func)
        {
            try
            {
                int rowIndex = 0;

                // Set the current Repeat Source row
                this.DataSource.DataReaderOpen();
                while (this.MoveNext())
                {
                    func.Invoke(rowIndex);
                    rowIndex++;
                }
            }
            catch (Exception e)
            {
                this.WizardFragment.WizardSession.AddMessage(NewError(e.Message));
            }
            this.DataSource.DataReaderClose();
        }

        /// <summary>
        /// Async form of RepeatSourceForEach. Each row's task is awaited before the reader
        /// advances, so rows are processed strictly one at a time.
        /// </summary>
        public async Task RepeatSourceForEachAsync(Func<int, Task> func)
        {
            try
            {
                int rowIndex = 0;

                // Set the current Repeat Source row
                this.DataSource.DataReaderOpen();
                while (this.MoveNext())
                {
                    await func.Invoke(rowIndex);
                    rowIndex++;
                }
            }
            catch (Exception e)
            {
                this.WizardFragment.WizardSession.AddMessage(NewError(e.Message));
            }
            this.DataSource.DataReaderClose();
        }

        /// <summary>
        /// Advances the data reader. For a parent question, each successful move notifies every
        /// answer of the new current row and refreshes the static data of questions that depend on
        /// it.
        /// </summary>
        public bool MoveNext()
        {
            bool returnValue = DataSource.DataReaderMoveNext();

            if (returnValue && IsParentQuestion)
            {
                foreach (DatasourceAnswer item in this.Answers)
                {
                    item.OnValueChanged(new ValueChangedEventArgs(item, true));
                }
                
                // Dependants are found only on the first move and then reused for later rows and
                // later loops.
                if (m_RepeatDependants == null)
                {
                    m_RepeatDependants = GetMergeDependants();
                }
                if (m_RepeatDependants.Count > 0)
                {
                    ResetMergeDependants(m_RepeatDependants);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Scans every question on every page of the fragment and keeps the data source questions
        /// that depend on this one, either as hierarchy parent or through a filter reference.
        /// </summary>
        private List<DatasourceQuestion> GetMergeDependants()
        {
            var dependants = new List<DatasourceQuestion>();
            
            foreach (Page page in WizardFragment.Children)
            {
                foreach (Question childQn in page.GetAllChildQuestions())
                {
                    if (childQn is DatasourceQuestion && childQn.IsDependant(this))
                    {
                        dependants.Add((DatasourceQuestion)childQn);
                    }
                }
            }
            
            return dependants;
        }

        private void ResetMergeDependants(List<DatasourceQuestion> dependants)
        {
            foreach (DatasourceQuestion depQ in dependants)
            {
                depQ.DataSource.RefreshStaticData();
            }
        }

        /// <summary>
        /// True when the given question is this question's hierarchical parent, or is referenced by
        /// a non-aggregate comparison anywhere in the filter tree.
        /// </summary>
        public override bool IsDependant(Question parentQuestion)
        {
            return ((this.HierarchicalDataParent != null && parentQuestion.QuestionGuid == this.HierarchicalDataParent.QuestionGuid)
                || IsDependantByFilter(Filters, parentQuestion.QuestionGuid));
        }

        /// <summary>
        /// Walks AllOf and AnyOf groups depth first and returns on the first matching comparison.
        /// Aggregate comparisons never make a question dependant, and a null tree yields false.
        /// </summary>
        private bool IsDependantByFilter(Filter questionFilter, Guid parentQuestionGuid)
        {
            if (questionFilter == null)
            {
                return false;
            }
            if (questionFilter.FilterModel.Type == Model.ClauseType.AllOf || questionFilter.FilterModel.Type == Model.ClauseType.AnyOf)
            {
                foreach (Filter subFilter in questionFilter.SubClauses)
                {
                    if (IsDependantByFilter(subFilter, parentQuestionGuid))
                    {
                        return true;
                    }
                }
            }
            else if (questionFilter.FilterModel.Type == Model.ClauseType.Comparison)
            {
                if (!questionFilter.FilterModel.IsAggregate 
                    && questionFilter.FilterModel.ParentItemGuid == parentQuestionGuid)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Selection is written only for visible questions. Field filters are always written, and
        /// the data itself is written in one of two ways: uploaded data goes into the shared
        /// providedData dictionary, while other data becomes a CSV attribute when the format asks
        /// for data or offline data sources are enabled.
        /// </summary>
        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, String> providedData, XElement questionNode, ref bool forceQuestion)
        {
            if (QuestionModel.Visibility)
            {
                if (QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple)
                {
                    if (SelectedIndices.Count > 0)
                    {
                        // With a value field, a multiple selection is stored as one "sv" element
                        // per selected row's value, so it can be matched by value later. Without
                        // one, the raw indices are joined with commas, for example "0,2,5".
                        if (!String.IsNullOrEmpty(DataSource.Question.DatasourceQuestionModel.ValueField))
                        {
                            if (SelectedIndices[0] == "None")
                            {
                                questionNode.Add(new XAttribute("SelectedIndices", "None"));
                            }
                            else
                            {
                                var dataValues = OutputValues(DatasourceQuestionModel.ValueField, true);
                                foreach (object data in dataValues)
                                {
                                    var nodeSv = new XElement("sv", DatasourceAnswer.ConvertValueToString(data));
                                    questionNode.Add(nodeSv);
                                }
                            }
                        }
                        else
                        {
                            questionNode.Add(new XAttribute("SelectedIndices", String.Join(",", SelectedIndices)));
                        }
                    }
                }
                else
                {
                    if (String.IsNullOrEmpty(DatasourceQuestionModel.ValueField))
                    {
                        // Without a value field, a single selection is stored as its row index.
                        // Otherwise the current row's value-field value is stored, and a lookup
                        // failure is logged as an error message rather than stopping
                        // serialization.
                        questionNode.Add(new XAttribute("SelectedIndex", SelectedIndex.ToString()));
                    }
                    else
                    {
                        try
                        {
                            questionNode.Add(new XAttribute("SelectedValue", DataSource.ColumnValue(DatasourceQuestionModel.ValueField).ToString()));
                        }
                        catch (Exception e)
                        {
                            var errMsg = new Model.Message("Wizard to Answer File: Error retrieving data Q" + ID.ToString() + " - " + e.Message, Model.MessageLevel.Error);
                            this.WizardFragment.WizardSession.AddMessage(errMsg);
                        }
                    }

                    if (!String.IsNullOrEmpty(UserEntered))
                    {
                        questionNode.Add(new XAttribute("UserEntered", UserEntered));
                    }
                }
            }

            XElement fieldsNode = SerializeFieldsData();

            if (fieldsNode != null)
            {
                questionNode.Add(fieldsNode);
            }

            // If towards the end of an Interview, add custom data to providedData so that it persists
            if (DatasourceQuestionModel.AllowUserUpload == true)
            {
                // The first question to register uploaded data for a data source guid wins, and
                // later questions sharing the guid do not overwrite it.
                if (IsCustomDataSet && !providedData.ContainsKey(DatasourceQuestionModel.DataSourceGuid))
                {
                    providedData.Add(DatasourceQuestionModel.DataSourceGuid, CustomData);
                }
            }
            else if (((format & AnswerFileFormat.WriteData) == AnswerFileFormat.WriteData) || this.WizardFragment.WizardSession.OfflineDataSources)
            {
                // If selected and not using custom dataset
                if (DataSource.DataLoaded())
                {
                    StringBuilder dataCsv = new StringBuilder();

                    IDataResult data = DataSource.GetData(false);

                    // Chooses the rows to export. An empty multiple selection exports every row,
                    // "None" exports nothing, listed indices export those rows, and a single
                    // selection exports its row unless it is -1.
                    if (QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple)
                    {
                        if (SelectedIndices.Count > 0)
                        {
                            if (SelectedIndices[0] != "None")
                            {
                                // Just output whatever is selected
                                foreach (string selectedRow in SelectedIndices)
                                {
                                    DataRowForCsv(dataCsv, data, Convert.ToInt32(selectedRow));
                                }
                            }
                        }
                        else
                        {
                            foreach (IDataRow row in data.Rows)
                            {
                                DataRowForCsv(dataCsv, data, row.Index);
                            }
                        }
                    }
                    else if (SelectedIndex != -1)
                    {
                        // Just output whatever is selected
                        DataRowForCsv(dataCsv, data, SelectedIndex);
                    }

                    if (dataCsv.Length > 0)
                    {
                        // Drops the CRLF after the last row. Each row ends with CRLF, so two rows
                        // "a","b" and "c","d" become "a","b"\r\n"c","d" before the header is
                        // prepended.
                        dataCsv.Length -= 2;

                        // Builds a quoted header line from the column names, doubling embedded
                        // quotes. The trailing comma is removed and CRLF is appended so the header
                        // sits on its own first line.
                        StringBuilder header = new StringBuilder();
                        foreach (IDataColumn column in data.Columns)
                        {
                            header.Append('"');
                            header.Append(column.ColumnName.Replace("\"", "\"\""));
                            header.Append("\",");
                        }

                        header.Length -= 1;
                        header.Append("\r\n");
                        dataCsv.Insert(0, header.ToString());

                        questionNode.Add(new XAttribute("DataCsv", dataCsv.ToString()));
                    }
                }
            }
        }

        /// <summary>
        /// Appends one row as quoted CSV fields, doubling embedded quotes. Byte arrays become
        /// Base64, DBNull becomes {NULL}, and null values or read errors produce an empty field.
        /// The trailing comma is swapped for CRLF, so no line is written when there are no columns.
        /// </summary>
        private void DataRowForCsv(StringBuilder dataCsv, IDataResult data, int rowIndex)
        {
            bool hasData = false;
            IDataRow row = data[rowIndex];
            foreach (IDataColumn column in data.Columns)
            {
                try
                {
                    object dataValue = row[column.ColumnName];

                    if (dataValue is byte[])
                    {
                        dataValue = Convert.ToBase64String((byte[])dataValue);
                    }
                    else if (dataValue is System.DBNull)
                    {
                        dataValue = "{NULL}";
                    }

                    if (dataValue != null)
                    {
                        hasData = true;
                        dataCsv.Append('"');
                        dataCsv.Append(dataValue.ToString().Replace("\"", "\"\""));
                        dataCsv.Append("\",");
                    }
                    else
                    {
                        hasData = true;
                        dataCsv.Append(",");
                    }
                }
                catch
                {
                    hasData = true;
                    dataCsv.Append(",");
                }
            }

            if (hasData)
            {
                dataCsv.Length -= 1;
                dataCsv.Append("\r\n");
            }
        }

        /// <summary>
        /// Writes a Field element with id and value for each user filter that has a value. When
        /// none qualify it returns null, so no empty Fields element is added.
        /// </summary>
        private XElement SerializeFieldsData()
        {
            XElement fieldsData = new XElement("Fields");

            foreach (UserFilter f in UserFilters)
            {
                if (f.Value != null)
                {
                    XElement fieldNode = new XElement("Field");
                    fieldNode.Add(new XAttribute("FieldId", f.Id.ToString()));
                    fieldNode.Add(new XAttribute("FieldValue", XmlHelper.GetString(f.Value)));
                    fieldsData.Add(fieldNode);
                }
            }

            if (!fieldsData.HasElements)
            {
                fieldsData = null;
            }

            return fieldsData;
        }

        /// <summary>
        /// Restores, in order: provided data matched by schema, user filters, typed text, offline
        /// row data, and then the selection. Restoring the selection last lets SelectedValue and sv
        /// lookups run against the restored data. A null node applies the default instead.
        /// </summary>
        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            // Only plain questions, neither repeaters nor hierarchical children, adopt leftover
            // provided data. The first unmatched entry whose schema fits this data source replaces
            // the session entry for its guid and is removed from the list, so no other question
            // claims it.
            if ((defaultInfo.UnmatchedProvidedData?.Count > 0) && !DatasourceQuestionModel.IsQARepeater && DatasourceQuestionModel.DataSourceHierarchyGuid == Guid.Empty)
            {
                for (int i = 0; i < defaultInfo.UnmatchedProvidedData.Count; i++)
                {
                    var item = defaultInfo.UnmatchedProvidedData[i];
                    if (DataSource.SchemaMatches(item.Value))
                    {
                        var dsGuid = DatasourceQuestionModel.DataSourceGuid;
                        if (this.WizardFragment.WizardSession.ProvidedData.ContainsKey(dsGuid))
                        {
                            this.WizardFragment.WizardSession.ProvidedData.Remove(dsGuid);
                        }
                        this.WizardFragment.WizardSession.ProvidedData.Add(dsGuid, item.Value);

                        defaultInfo.UnmatchedProvidedData.Remove(item);
                        DataSource.ClearCacheAndExpectChange();
                        // The data changed under an answer file load, so the value change is
                        // deferred and fired at the end of this method.
                        m_PendingEvent = true;

                        break;
                    }
                }
            }

            if (questionNode != null)
            {
                // Attributes are read in document order. FieldId starts a new filter, a non-empty
                // FieldValue adds it to UserFilters, and a FieldName coming after the value still
                // applies because the same object is already in the list.
                foreach (XElement field in questionNode.Descendants("Field"))
                {
                    UserFilter currentFilter = null;
                    for (var fAttribute = field.FirstAttribute; fAttribute != null; fAttribute = fAttribute.NextAttribute)
                    {
                        switch (fAttribute.Name.LocalName.ToLowerInvariant())
                        {
                            case "fieldid":
                                currentFilter = new UserFilter();
                                currentFilter.Id = Convert.ToInt32(fAttribute.Value);
                                break;
                            case "fieldvalue":
                                if (currentFilter != null && !string.IsNullOrEmpty(fAttribute.Value))
                                {
                                    currentFilter.Value = fAttribute.Value;
                                    // When the field element carries no FieldName, the name is
                                    // looked up from the data object's key fields by id. If no key
                                    // field matches, the name stays unset.
                                    if (fAttribute.Parent.Attribute("FieldName") == null)
                                    {
                                        var service = ServiceLocator.Current.GetInstance<Cybevex.QAWizard.Design.IDataService>();
                                        var kf = service.GetKeyFields(DatasourceQuestionModel.DataObjectGuid)
                                                        .FirstOrDefault(kf2 => kf2.KeyFieldId == currentFilter.Id);
                                        if (kf != null)
                                        {
                                            currentFilter.FieldName = kf.Name;
                                        }
                                    }

                                    UserFilters.Add(currentFilter);
                                }
                                break;
                            case "fieldname":
                                if (currentFilter != null)
                                {
                                    currentFilter.FieldName = fAttribute.Value;
                                }
                                break;
                        }
                    }
                }

                var userEnteredAttr = questionNode.Attribute("UserEntered");
                if (userEnteredAttr != null)
                {
                    UserEntered = userEnteredAttr.Value;
                }

                // Load offline data regardless of format
                var dataAttr = questionNode.Attribute("DataCsv");
                // Row data stored as CSV is preferred. The older Data attribute is Base64 text
                // that is decrypted with this question's guid string before being loaded.
                if (dataAttr != null)
                {
                    DataSource.SetDataFromAnswerFile(dataAttr.Value);
                }
                else
                {
                    dataAttr = questionNode.Attribute("Data");
                    if (dataAttr != null)
                    {
                        DataSource.SetDataFromAnswerFile(ServiceLocator.Current.GetInstance<Cybevex.Model.IDataProtect>().Decrypt(Convert.FromBase64String(dataAttr.Value), QuestionGuid.ToString()));
                    }
                }

                for (var qAttribute = questionNode.FirstAttribute; qAttribute != null; qAttribute = qAttribute.NextAttribute)
                {
                    switch (qAttribute.Name.LocalName.ToLowerInvariant())
                    {
                        // Attribute names are matched case-insensitively. SelectedValue selects
                        // the row by value against the data loaded above, and an empty
                        // SelectedIndices attribute leaves the current selection unchanged.
                        case "selectedindex":
                            SelectedIndex = Convert.ToInt32(qAttribute.Value);
                            break;
                        case "selectedvalue":
                            DataSource.SetIndexByValue(qAttribute.Value);
                            break;
                        case "selectedindices":
                            if (!String.IsNullOrEmpty(qAttribute.Value))
                            {
                                List<String> selections = new List<string>();
                                selections.AddRange(qAttribute.Value.Split(','));
                                SelectedIndices = selections;
                            }
                            break;
                    }
                }

                // Read the answer file for 'sv' nodes for Multi-valued datasources within a single row (not a row-per-value)
                if (QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple && !String.IsNullOrEmpty(DataSource.Question.DatasourceQuestionModel.ValueField))
                {
                    List<String> selections = new List<string>();
                    foreach (XElement svNode in questionNode.Elements("sv"))
                    {
                        if (!String.IsNullOrEmpty(svNode.Value))
                        {
                            selections.Add(svNode.Value);
                        }
                    }
                    if (selections.Count > 0)
                    {
                        DataSource.SetIndicesByValue(selections);
                    }
                }
            }
            else
            {
                CheckAndSetDefaultValue(true);
            }

            // Marking the question deserialized before firing the pending event lets
            // OnValueChanged raise it instead of deferring it again.
            m_Deserialized = true;
            if (m_PendingEvent)
            {
                this.OnValueChanged(new ValueChangedEventArgs(WizardFragment));
            }
        }

        public List<UserFilter> UserFilters
        {
            get
            {
                if (m_UserFilters == null)
                {
                    m_UserFilters = new List<UserFilter>();
                }

                return m_UserFilters;
            }
            set
            {
                m_UserFilters = value;
            }
        }

        /// <summary>
        /// Returns 0 while offline answer-file data is in use. The setter compares against the
        /// stored value, stores it through SetSelectedIndexNoEvents and raises a value change only
        /// when the value differs.
        /// </summary>
        public int SelectedIndex
        {
            get
            {
                if  (UsingOfflineAnswerFileData)
                {
                    return 0;
                }

                return m_SelectedIndex;
            }
            set
            {
                if (m_SelectedIndex != value)
                {
                    SetSelectedIndexNoEvents(value);
                    this.OnValueChanged(new ValueChangedEventArgs(WizardFragment));
                }
            }
        }

        /// <summary>
        /// Stores the index and marks the value as set without notifying anyone, for callers that
        /// raise the change themselves or none at all.
        /// </summary>
        public void SetSelectedIndexNoEvents(int index)
        {
            m_SelectedIndex = index;
            IsValueSet = true;
        }

        /// <summary>
        /// The getter never returns null. The setter treats null as an empty list, marks the value
        /// set and raises a value change only for multiple selection when the new list differs in
        /// count or order, for example ["1","2"] replacing ["2","1"].
        /// </summary>
        public List<string> SelectedIndices
        {
            get
            {
                if (m_SelectedIndices == null)
                {
                    m_SelectedIndices = new List<string>();
                }
                else if (UsingOfflineAnswerFileData)
                {
                    return new List<string>();
                }

                return m_SelectedIndices;
            }
            set
            {
                if (value == null)
                {
                    value = new List<string>();
                }
                var modified = !IsSameSelection(value);

                m_SelectedIndices = value;

                // If changed, raise value changed event. This changes the default value
                // so the type doesn't matter.
                if (modified && QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple)
                {
                    IsValueSet = true;
                    this.OnValueChanged(new ValueChangedEventArgs(WizardFragment));
                }
            }
        }

        /// <summary>
        /// Cleared when a filter parent changes. CheckFilters sets it again, and while it is false
        /// IsSelectionMade fetches data first.
        /// </summary>
        public bool CheckedFilters { get; set; }

        /// <summary>
        /// Checks the question's filters for any dependencies and populates
        /// the underlying filter's value with the string representation of
        /// the parent value
        /// </summary>
        public void CheckFilters(bool forceReCheck)
        {
            // Fills filter values from parent questions on the first call, or on every forced
            // call. The hierarchical parent's filters are checked with the same force flag.
            if (!CheckedFilters | forceReCheck)
            {
                if (Filters != null)
                {
                    CheckDataParentRecursive(Filters);
                }

                // Check Hierarchical filter
                if (DatasourceQuestionModel.DataSourceHierarchyGuid != System.Guid.Empty)
                {
                    HierarchicalDataParent.CheckFilters(forceReCheck);
                }
            }

            CheckedFilters = true;
        }

        /// <summary>
        /// Walks AllOf and AnyOf groups and, for each comparison, copies in the current value of
        /// its input or referenced question. Any error while reading a parent is swallowed and
        /// leaves that clause's value unchanged.
        /// </summary>
        private void CheckDataParentRecursive(Filter currentfilter)
        {
            if (currentfilter.FilterModel.Type == Model.ClauseType.AllOf || currentfilter.FilterModel.Type == Model.ClauseType.AnyOf)
            {
                foreach (Filter subFilter in currentfilter.SubClauses)
                {
                    CheckDataParentRecursive(subFilter);
                }
            }
            else if (currentfilter.FilterModel.Type == Model.ClauseType.Comparison)
            {
                try
                {
                    if (currentfilter.FilterModel.ParentType == Design.FilterParentType.Input)
                    {
                        Guid masterGuid = currentfilter.InputGuid;
                        if (masterGuid != System.Guid.Empty)
                        {
                            currentfilter.Value = this.WizardFragment.InputValue(masterGuid, LayoutRepeatParent);
                        }
                    }
                    else if (currentfilter.FilterModel.ParentType == Design.FilterParentType.Reference && currentfilter.FilterModel.ParentItemGuid != System.Guid.Empty)
                    {
                        var parentQn = WizardFragment.FindQuestion(currentfilter.FilterModel.ParentItemGuid, LayoutRepeatParent);
                        // A non-aggregate reference to a question in a different repeated row
                        // collects that question's value from each row along the repeat path and
                        // joins them with '|'. Three rows answering A, B and C give "A|B|C".
                        if (WizardFragment.IsRepeatedObject(parentQn.LayoutRepeatParent)
                            && LayoutRepeatParent != parentQn.LayoutRepeatParent
                            && !currentfilter.FilterModel.IsAggregate)
                        {
                            System.Text.StringBuilder stringResult = new System.Text.StringBuilder();
                            parentQn.LayoutRepeatParent.ForEachPathPartial(LayoutRepeatParent, parentQn.LayoutRepeatParent, false, (currentRow) =>
                            {
                                var question = (Question)currentRow.FindChildObjectDeep(WizardFragment.InstanceId, parentQn.QuestionGuid);
                                string result = GetFilterParentValue(currentfilter, question);

                                stringResult.Append(result);
                                stringResult.Append('|');
                            });

                            if (stringResult.Length > 0)
                            {
                                stringResult.Length -= 1;
                            }
                            currentfilter.Value = stringResult.ToString();
                        }
                        else
                        {
                            currentfilter.Value = GetFilterParentValue(currentfilter, parentQn);
                        }
                    }
                }
                catch
                {

                }
            }
        }

        /// <summary>
        /// Reads the filter value from a parent question according to its type and returns null
        /// when there is nothing to compare. Data source parents need a parent field name, and
        /// logic parents use tag values.
        /// </summary>
        private string GetFilterParentValue(Filter currentFilter, Question parentQn)
        {
            object tempValue = null;
            switch (parentQn.QuestionModel.QuestionTypeID)
            {
                case Design.QuestionType.QuestionTypeEnum.Datasource:
                    if (!string.IsNullOrEmpty(currentFilter.FilterModel.ParentFieldName))
                    {
                        // An aggregate reads the field from every row of the parent's selected
                        // data and joins the values with '|', so rows x and y give "x|y". A skip
                        // result is prefixed with SKIPWITHOUTVALUE, so a skip result with no rows
                        // yields just that marker.
                        if (currentFilter.FilterModel.IsAggregate)
                        {
                            var data = ((DatasourceQuestion)parentQn).DataSource.GetData(true);
                            System.Text.StringBuilder joinedAggregate = new System.Text.StringBuilder();
                            if (data is SkipDataResult)
                            {
                                joinedAggregate.Append(DatasourceQuestion.SKIPWITHOUTVALUE);
                            }
                            foreach (var dataRow in data)
                            {
                                joinedAggregate.Append(dataRow[currentFilter.FilterModel.ParentFieldName]);
                                joinedAggregate.Append('|');
                            }
                            if (joinedAggregate.Length > 0 && joinedAggregate[joinedAggregate.Length - 1] == '|')
                            {
                                joinedAggregate.Length -= 1;
                            }
                            tempValue = joinedAggregate.ToString();
                        }
                        else
                        {
                            // A non-aggregate reads the parent's current row value for this repeat
                            // row, and a database null becomes null.
                            tempValue = ((DatasourceQuestion)parentQn).DataSource.ColumnValue(LayoutRepeatParent, currentFilter.FilterModel.ParentFieldName);
                            if (GeneralFunctions.IsDBNull(tempValue))
                            {
                                return null;
                            }
                        }

                        return tempValue.ToString();
                    }
                    return null;
                case Design.QuestionType.QuestionTypeEnum.UserPrompt:
                case Design.QuestionType.QuestionTypeEnum.Numeric:
                case Design.QuestionType.QuestionTypeEnum.Barcode:
                    // Prompt, numeric and barcode parents supply their own value as text.
                    tempValue = parentQn.Value;
                    if (tempValue == null)
                    {
                        return null;
                    }
                    return tempValue.ToString();
                case Design.QuestionType.QuestionTypeEnum.AddressPrompt:
                case Design.QuestionType.QuestionTypeEnum.Variable:
                case Design.QuestionType.QuestionTypeEnum.Custom:
                case Design.QuestionType.QuestionTypeEnum.Geolocation:
                    // Prompt-like parents with several answers supply the output of the answer
                    // named by the filter's parent attribute guid.
                    tempValue = parentQn.Answers.FindAnswer(currentFilter.FilterModel.ParentAttributeGuid).OutputValue(false);
                    if (tempValue == null)
                    {
                        return null;
                    }
                    return tempValue.ToString();
                case Design.QuestionType.QuestionTypeEnum.GroupLogic:
                    // A named answer gives its tag. Otherwise the tags of all selected answers are
                    // joined with '|', so selected tags a and b give "a|b", and no selected answer
                    // gives null.
                    if (currentFilter.FilterModel.ParentAttributeGuid != System.Guid.Empty)
                    {
                        tempValue = ((Design.GroupLogicAnswer)parentQn.Answers.FindAnswer(currentFilter.FilterModel.ParentAttributeGuid).AnswerModel).TagValue;
                    }
                    else
                    {
                        foreach (Answer answer in parentQn.Answers)
                        {
                            if (answer.Selected)
                            {
                                tempValue = (string)tempValue + ((Design.GroupLogicAnswer)answer.AnswerModel).TagValue + "|";
                            }
                        }

                        if (tempValue != null)
                        {
                            tempValue = ((string)tempValue).Remove(((string)tempValue).Length - 1);
                        }
                    }
                    if (tempValue != null)
                    {
                        return tempValue.ToString();
                    }
                    return null;
                default:
                    // Other question types contribute only when they are logic questions and a
                    // specific answer is named; its tag value is returned.
                    if (currentFilter.FilterModel.ParentAttributeGuid != System.Guid.Empty && parentQn is LogicQuestion)
                    {
                        return ((Design.GroupLogicAnswer)parentQn.Answers.FindAnswer(currentFilter.FilterModel.ParentAttributeGuid).AnswerModel).TagValue;
                    }
                    return null;
            }
        }

        /// <summary>
        /// Constructs a string used to identify a unique dataset, based on what field values are asked for, and
        /// the parent filtering.
        /// </summary>
        /// <param name="cacheKey">The output for the cache key value</param>
        /// <returns>The combined data filter, used to send up the filters to the Server for lookups</returns>
        public Model.DataFilter GetCriteria(List<string> cacheKey, StringBuilder filterDescription)
        {
            Model.DataFilter combinedFilters = null;

            // The hierarchical parent's criteria are gathered first, then its single and multiple
            // selection. Its cache key entries therefore come before this question's own, for
            // example ["X", "2", "1,3", ...] for a parent filtered on X with SelectedIndex 2 and
            // SelectedIndices 1 and 3.
            if (HierarchicalDataParent != null)
            {
                HierarchicalDataParent.GetCriteria(cacheKey, filterDescription);
                cacheKey.Add(HierarchicalDataParent.SelectedIndex.ToString());
                cacheKey.Add(String.Join(",", HierarchicalDataParent.SelectedIndices));
            }

            // Add filters
            if (UserFilters.Count == 0)
            {
                if (Filters != null)
                {
                    combinedFilters = Filters.CloneAsDataFilter();
                }
            }
            else
            {
                combinedFilters = new Model.DataFilter 
                { 
                    DataFilterType = Model.ClauseType.AllOf
                };

                if (Filters != null)
                {
                    combinedFilters.SubFilters.Add(Filters.CloneAsDataFilter());
                }

                // Then add Wizard user filters
                foreach (UserFilter f in UserFilters)
                {
                    if (!String.IsNullOrEmpty(f.Value))
                    {
                        combinedFilters.SubFilters.Add(new Model.DataFilter 
                        {
                            DataFilterType = Model.ClauseType.Comparison,
                            CompareType = Cybevex.Model.ComparisonType.Equals,
                            FieldName = f.FieldName,
                            FieldValue = f.Value,
                        });
                    }
                }
            }

            GetCriteriaRecursive(combinedFilters, cacheKey, filterDescription);

            return combinedFilters;
        }

        // Function to recurse through filters and collect the cache key values and filter description
        private void GetCriteriaRecursive(Model.DataFilter combinedFilters, List<string> cacheKey, StringBuilder filterDescription)
        {
            if (combinedFilters == null)
            {
                return;
            }

            if (combinedFilters.DataFilterType == Model.ClauseType.AllOf || combinedFilters.DataFilterType == Model.ClauseType.AnyOf)
            {
                foreach (Model.DataFilter subFilter in combinedFilters.SubFilters)
                {
                    GetCriteriaRecursive(subFilter, cacheKey, filterDescription);
                }
            }
            else if(combinedFilters.DataFilterType == Model.ClauseType.Comparison)
            {
                cacheKey.Add(combinedFilters.FieldValue);
                    
                if (filterDescription != null)
                {
                    // Add data source filter description as HTML
                    filterDescription.Append(Functions.HtmlEncode(combinedFilters.FieldName));
                    filterDescription.Append(" ");
                    filterDescription.Append(ComparisonTypeIdToText(combinedFilters.CompareType));
                    filterDescription.Append(" ");
                    if (combinedFilters.FieldValue != null)
                    {
                        filterDescription.Append(Functions.HtmlEncode(combinedFilters.FieldValue));
                    }
                    filterDescription.Append(System.Environment.NewLine);
                }
            }
        }

        /// <summary>
        /// Gets whether a selection has been made.
        /// </summary>
        public bool IsSelectionMade
        {
            // Loads data first while filters are unchecked, ignoring errors. No selection is
            // reported for a single selection of -1, a multiple selection of just "None", or an
            // empty multiple selection shown as a dropdown.
            get
            {
                if (!this.CheckedFilters)
                {
                    try
                    {
                        this.DataSource.GetData(false);
                    }
                    catch
                    {
                    }
                }

                if ((this.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Single && SelectedIndex == -1)
                 || (this.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple && SelectedIndices.Count == 1 && SelectedIndices[0] == "None")
                 || (this.QuestionModel.DisplayType == Cybevex.Model.QuestionDisplayType.Dropdown && QuestionModel.SelectionType == Model.SelectionType.Multiple && SelectedIndices.Count == 0))
                {
                    return false;
                }
                
                return true;
            }
        }

        /// <summary>
        /// Gets unable to fetch data string.
        /// </summary>
        public string UnableToFetchDataString
        {
            get
            {
                return Resources.Strings.UnableToFetchData;
            }
        }

        /// <summary>
        /// Gets invalid image string.
        /// </summary>
        public string InvalidImageString
        {
            get
            {
                return Resources.Strings.InvalidImage;
            }
        }

        /// <summary>
        /// Gets extension not installed string.
        /// </summary>
        public string ExtensionNotInstalledString
        {
            get
            {
                return Resources.Strings.ExtensionNotInstalled;
            }
        }

        /// <summary>
        /// Gets extension not licensed string.
        /// </summary>
        public string ExtensionNotLicensedString
        {
            get
            {
                return Resources.Strings.ExtensionNotLicensed;
            }
        }

        /// <summary>
        /// Builds a copy for another fragment or repeat row. The base clone runs first so the copy
        /// has its placement before the hierarchical parent is resolved and the filters are cloned
        /// for the new repeat row.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            DatasourceQuestion question = new DatasourceQuestion();
            Clone(question, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            if (DataSource != null)
            {
                question.DataSource = DataSource.Clone();
                question.DataSource.Question = question;
            }
            question.SetHierarchicalParent();
            question.m_CustomData = m_CustomData;
            question.m_UseWizardProvidedData = m_UseWizardProvidedData;
            question.EvaluatedIndex = EvaluatedIndex;
            question.UsingOfflineAnswerFileData = UsingOfflineAnswerFileData;

            if (Filters != null)
            {
                question.Filters = (Filter)Filters.Clone(layoutRepeatParent);
            }

            if (m_UserFilters != null)
            {
                List<UserFilter> filters = new List<UserFilter>();

                foreach (UserFilter filter in m_UserFilters)
                {
                    // User filters are copied one by one, so edits to the copy's filters do not
                    // reach this question's list.
                    filters.Add(filter.Clone(true));
                }

                question.UserFilters = filters;
            }

            // Goes through the setter, so a copied -1 raises a value change on the copy, whose
            // parameterless constructor left the index at 0.
            question.SelectedIndex = m_SelectedIndex;

            if (m_SelectedIndices != null)
            {
                List<string> items = new List<string>();

                items.AddRange(m_SelectedIndices);

                // A new list is assigned, so the copy and the source never share a selection list.
                question.SelectedIndices = items;
            }

            return question;
        }

        /// <summary>
        /// Return a list of datasource values for a given field
        /// run against the Filters and UserFilters as appropriate
        /// </summary>
        /// <param name="fieldName">Field to return results for</param>
        /// <param name="onlySelectedValues">
        /// Whether to filter the returned results to only the selected indices
        /// </param>
        /// <returns></returns>
        public List<object> OutputValues(String fieldName, bool onlySelectedValues)
        {
            // Returns one value per row of the data, where onlySelectedValues limits the rows to
            // the selection. Under Version2001 compatibility an inactive question returns an empty
            // list, and missing data returns null.
            List<object> results = new List<object>();
            if (this.WizardFragment.IsCompatible(Design.CompatibilityLevel.Version2001))
            {
                if (!this.IsActive)
                {
                    return results;
                }
            }

            IDataResult data = this.DataSource.GetData(onlySelectedValues);
            var fieldExistsInData = true;

            if (data == null)
            {
                return null;
            }

            // The display column applies when an answer display field is set and the request is
            // for "[Answer]" or that field. The field holds an answer guid, and that answer
            // formats each row.
            var displayColumn = !String.IsNullOrEmpty(DatasourceQuestionModel.AnswerDisplayField) &&
                                (fieldName.Equals("[Answer]", StringComparison.OrdinalIgnoreCase) || DatasourceQuestionModel.AnswerDisplayField.Equals(fieldName, StringComparison.OrdinalIgnoreCase));

            if (!displayColumn)
            {
                // A field absent from the data still yields one DBNull per row, so the result
                // count always matches the row count.
                if (String.IsNullOrEmpty(fieldName) || data.Columns.FirstOrDefault(col => col.ColumnName == fieldName) == null)
                {
                    fieldExistsInData = false;
                }
            }

            DatasourceAnswer displayAnswer = null;
            if (displayColumn)
            {
                var answerGuid = new Guid(DatasourceQuestionModel.AnswerDisplayField);
                displayAnswer = (DatasourceAnswer)this.FindAnswer(answerGuid);
            }

            foreach (IDataRow row in data)
            {
                if (displayColumn)
                {
                    if (displayAnswer == null)
                    {
                        results.Add(DBNull.Value);
                    }
                    else
                    {
                        results.Add(displayAnswer.OutputValue(row, false));
                    }
                }
                else if (fieldExistsInData)
                {
                    results.Add(row[fieldName]);
                }
                else
                {
                    results.Add(DBNull.Value);
                }
            }

            return results;
        }


        /// <summary>
        /// Return the value of a given field for the index specified
        /// run against the Filters and UserFilters as appropriate
        /// </summary>
        /// <param name="index">Index of row to return value for</param>
        /// <param name="fieldName">Field to return results for</param>
        /// <param name="onlySelectedValues">
        /// Whether to filter the returned results to only the selected indices
        /// </param>
        /// <returns>Value of Answer</returns>
        public object OutputValue(Int32 index, String fieldName, bool onlySelectedValues)
        {
            // Returns the value at a 0-based row of the data, using the display answer's
            // formatting when requested. The result is null when the question is inactive under
            // Version2001 compatibility or the index is beyond the last row.
            if (this.WizardFragment.IsCompatible(Design.CompatibilityLevel.Version2001))
            {
                if (!this.IsActive)
                {
                    return null;
                }
            }
            IDataResult data = this.DataSource.GetData(onlySelectedValues);
            if (data.Count > 0 && data.Count > index)
            {
                var displayColumn = !String.IsNullOrEmpty(DatasourceQuestionModel.AnswerDisplayField) &&
                                    (fieldName.Equals("[Answer]", StringComparison.OrdinalIgnoreCase) || DatasourceQuestionModel.AnswerDisplayField.Equals(fieldName, StringComparison.OrdinalIgnoreCase));
                Guid answerGuid = Guid.Empty;

                if (displayColumn)
                {
                    answerGuid = new Guid(DatasourceQuestionModel.AnswerDisplayField);
                    var answer = (DatasourceAnswer)this.FindAnswer(answerGuid);
                    return answer.OutputValue(data[index], false);
                }
                else
                {
                    return data[index][fieldName];
                }
            }

            return null;
        }

        /// <summary>
        /// Any failure while counting is reported as 0 rows.
        /// </summary>
        public int RowCount()
        {
            try
            {
                return DataSource.RowCount(true);
            }
            catch 
            {
                return 0;
            }
        }

        #region IRepeatSource methods
        /// <summary>
        /// Gets whether the question is referenced by an object in the hierarchy.
        /// </summary>
        /// <param name="callingRepeatRow">The calling repeat row.</param>
        /// <returns>True if question is referenced by an object.</returns>
        public bool IsRepeatDefault(RepeatRow callingRepeatRow)
        {
            return GetRepeatDefaultRow(callingRepeatRow) != null;
        }

        /// <summary>
        /// Walks from the calling repeat row up through its parent states and returns the first row
        /// whose repeat collection is driven by this question, or null.
        /// </summary>
        public RepeatRow GetRepeatDefaultRow(RepeatRow callingRepeatRow)
        {
            if (callingRepeatRow == null)
            {
                return null;
            }

            for (RepeatRow row = callingRepeatRow; row != null; row = row.RepeatRows.ParentState)
            {
                if (row.RepeatRows.AssociatedQANode.ParentRepeatSource == this)
                {
                    return row;
                }
            }

            return null;
        }

        public void AddRepeatedInstance(int insertIndex, int dataIndex, Object dataValue = null)
        {
        }

        public void AddRepeatedInstance(int insertIndex)
        {
        }

        public void AddRepeatedInstanceNoEvents(int insertIndex, int dataIndex, Object dataValue = null)
        {
        }

        public void RemoveRepeatedInstance(int index)
        {
        }

        public void MoveRepeatedInstance(int moveFromIndex, int moveToIndex)
        {
        }
        #endregion

        /// <summary>
        /// When no selection is made, including a list holding only "None", the list is cleared
        /// first. Adding "2" to ["None"] therefore gives ["2"]. The list is changed in place and
        /// the change is raised once.
        /// </summary>
        public void AddToSelectedIndices(string index)
        {
            if (!this.IsSelectionMade)
            {
                this.SelectedIndices.Clear();
            }

            this.SelectedIndices.Add(index);

            this.OnValueChanged(new ValueChangedEventArgs(WizardFragment));
        }

        /// <summary>
        /// An empty list counts as every row selected, as the CSV export treats it. Removing "1"
        /// from rows 0 to 2 gives ["0","2"]. Emptying a list puts "None" in it instead, so it does
        /// not turn back into "all rows".
        /// </summary>
        public void RemoveFromSelectedIndices(string index)
        {
            if (this.SelectedIndices.Count == 0)
            {
                foreach (IDataRow row in this.DataSource.GetData(true).Rows)
                {
                    if (row.Index.ToString() != index)
                    {
                        this.SelectedIndices.Add(row.Index.ToString());
                    }
                }
            }
            else
            {
                this.SelectedIndices.Remove(index);
                if (this.SelectedIndices.Count == 0)
                {
                    this.SelectedIndices.Add("None");
                }
            }

            this.OnValueChanged(new ValueChangedEventArgs(WizardFragment));
        }

        /// <summary>
        /// Same as the single-index form: the list is cleared first when there is no selection, the
        /// indices are appended in order, and one value change is raised.
        /// </summary>
        public void AddToSelectedIndices(List<string> indicies)
        {
            if (!this.IsSelectionMade)
            {
                this.SelectedIndices.Clear();
            }

            foreach (string index in indicies)
            {
                this.SelectedIndices.Add(index);
            }

            this.OnValueChanged(new ValueChangedEventArgs(WizardFragment));
        }

        /// <summary>
        /// Same rule as the single-index form. From an empty list (all rows) every row not listed
        /// is selected, otherwise the listed indices are removed, and an emptied list becomes
        /// ["None"].
        /// </summary>
        public void RemoveFromSelectedIndices(List<string> indicies)
        {
            if (this.SelectedIndices.Count == 0)
            {
                foreach (IDataRow row in this.DataSource.GetData(true).Rows)
                {
                    if (!indicies.Contains(row.Index.ToString()))
                    {
                        this.SelectedIndices.Add(row.Index.ToString());
                    }
                }
            }
            else
            {
                foreach (string index in indicies)
                {
                    this.SelectedIndices.Remove(index);
                }
                if (this.SelectedIndices.Count == 0)
                {
                    this.SelectedIndices.Add("None");
                }
            }

            OnValueChanged(new ValueChangedEventArgs(WizardFragment));
        }

        public int CurrentIndexOfParent(Guid parentGuid)
        {
            return -1;
        }

        /// <summary>
        /// Compares element by element in order, so the same indices in a different order count as
        /// a different selection.
        /// </summary>
        public bool IsSameSelection(List<string> value)
        {
            List<string> currentSelection = this.SelectedIndices;
            if (currentSelection.Count != value.Count)
            {
                return false;
            }

            for (int i = 0; i < value.Count; i++)
            {
                if (currentSelection[i] != value[i])
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Raises ParentFilterChanged with no event arguments, after a parent-driven refresh.
        /// </summary>
        public void OnParentFilterChanged()
        {
            if (m_ParentFilterChanged != null)
            {
                m_ParentFilterChanged(this, null);
            }
        }

        /// <summary>
        /// While children are already being notified, a nested call does nothing. During an
        /// answer-file load before deserialization the change is only marked pending. Otherwise
        /// each answer of a parent question is notified before ValueChanged is raised to
        /// subscribers.
        /// </summary>
        public override void OnValueChanged(ValueChangedEventArgs e)
        {
            if (!m_NotifyingChildren)
            {
                if (!m_Deserialized && this.WizardFragment.WizardSession.AnswerFileLoadMode)
                {
                    m_PendingEvent = true;
                }
                else
                {
                    m_PendingEvent = false;
                    m_NotifyingChildren = true;

                    // Lets DataParent_ValueChangedCallback know that a change was already raised
                    // during its work, so it does not raise a second one.
                    this.ValueChangedWasRaised = true;

                    if (this.IsParentQuestion)
                    {
                        foreach (Answer item in this.Answers)
                        {
                            item.OnValueChanged();
                        }
                    }

                    this.RaiseValueChanged(e);

                    this.m_NotifyingChildren = false;
                }
            }
        }
        /// <summary>
        /// Parent changes are not handled inline; the callback is queued on the session's event
        /// queue.
        /// </summary>
        private void DataParent_ValueChanged(object sender, EventArgs e)
        {
            WizardFragment.WizardSession.AddToEventQueue(DataParent_ValueChangedCallback, null);
        }

        /// <summary>
        /// Captures the current selection by value while the data source is limited to cached data,
        /// then resolves it against the fresh data. If the selection cannot be kept, the default is
        /// reapplied. A value change is raised if none happened during the work, and
        /// ParentFilterChanged is always raised.
        /// </summary>
        private void DataParent_ValueChangedCallback(object ignored = null)
        {
            List<object> newValues = null;
            this.ValueChangedWasRaised = false;
            try
            {
                DataSource.CacheOnly = true;
                // Only a user-set selection with a value field is preserved. Defaulted selections
                // fall through to CheckAndSetDefaultValue, unless an answer file is loading.
                if (this.IsValueSet && !String.IsNullOrEmpty(DatasourceQuestionModel.ValueField))
                {
                    if (DatasourceQuestionModel.SelectionType == Model.SelectionType.Single)
                    {
                        // A single selection is captured only when it differs from what the
                        // default would give. With an Index default of "2" and SelectedIndex 1
                        // nothing is captured and the default is reapplied, while SelectedIndex 4
                        // is captured by its value.
                        if ((DatasourceQuestionModel.DefaultType == Model.DefaultValueType.None ||
                             String.IsNullOrEmpty(QuestionModel.DefaultValue) ||
                             QuestionModel.DefaultValue == "None") &&
                            ((QuestionModel.Visibility && SelectedIndex != -1) || (!QuestionModel.Visibility && SelectedIndex != 0)) ||
                            (DatasourceQuestionModel.DefaultType == Model.DefaultValueType.Index && Functions.IsInt(this.QuestionModel.DefaultValue) && SelectedIndex != Convert.ToInt32(this.QuestionModel.DefaultValue) - 1) ||
                            (DatasourceQuestionModel.DefaultType == Model.DefaultValueType.Value && QuestionModel.DefaultValue != DataSource.ColumnValue(DatasourceQuestionModel.ValueField).ToString()))
                        {
                            if (SelectedIndex == -1)
                            {
                                newValues = new List<object>(1) { "None" };
                            }
                            else
                            {
                                newValues = new List<object>(1) { DataSource.ColumnValue(DatasourceQuestionModel.ValueField) };
                            }
                        }
                    }
                    else if (DatasourceQuestionModel.SelectionType == Model.SelectionType.Multiple && SelectedIndices.Count > 0)
                    {
                        // More than one selected row is always captured. A lone "None" is captured
                        // as "None", and a lone index is captured only when it differs from the
                        // index or value the default would pick.
                        if (SelectedIndices.Count > 1)
                        {
                            newValues = OutputValues(DatasourceQuestionModel.ValueField, true);
                        }
                        else
                        {
                            if (SelectedIndices[0] == "None")
                            {
                                newValues = new List<object>(1) { "None" };
                            }
                            else if (DatasourceQuestionModel.DefaultType == Model.DefaultValueType.None
                                 || String.IsNullOrEmpty(QuestionModel.DefaultValue)
                                 || QuestionModel.DefaultValue == "None"
                                 || (DatasourceQuestionModel.DefaultType == Model.DefaultValueType.Index && Convert.ToInt32(SelectedIndices[0]) != Convert.ToInt32(this.QuestionModel.DefaultValue) - 1)
                                 || (DatasourceQuestionModel.DefaultType == Model.DefaultValueType.Value 
                                       && DataSource.GetIndexByValue(this.QuestionModel.DefaultValue).ToString() != SelectedIndices[0]))
                            {
                                newValues = OutputValues(DatasourceQuestionModel.ValueField, true);
                            }
                        }
                    }
                }
            }
            finally
            {
                // Always turns off cache-only mode, even if capturing the selection threw.
                DataSource.CacheOnly = false;
            }

            if (newValues != null)
            {
                if (DatasourceQuestionModel.SelectionType == Model.SelectionType.Single)
                {
                    // A captured single value is looked up by key in the new data. A row that no
                    // longer exists gives -1 and the default is applied instead.
                    if (newValues[0].ToString() == "None")
                    {
                        SelectedIndex = -1;
                    }
                    else
                    {
                        SelectedIndex = DataSource.GetIndexByKeyValue(newValues[0].ToString(), DatasourceQuestionModel.ValueField, false, false);

                        if (SelectedIndex == -1)
                        {
                            CheckAndSetDefaultValue(false);
                        }
                    }
                }
                else
                {
                    // An explicit "None" is kept after the data is fetched. Otherwise the captured
                    // values are matched back to row indices, and if none survive the default is
                    // applied.
                    if (newValues.Count == 1 && newValues[0].ToString() == "None")
                    {
                        DataSource.GetData(false);
                        SelectedIndices = new List<string>(1) { "None" };
                    }
                    else
                    {
                        DataSource.SetIndicesByValue(newValues.Select(s => DatasourceAnswer.ConvertValueToString(s)).ToList());
                        if (SelectedIndices.Count == 0)
                        {
                            CheckAndSetDefaultValue(false);
                        }
                    }
                }
            }
            else if (!WizardFragment.WizardSession.AnswerFileLoadMode)
            {
                CheckAndSetDefaultValue(false);
            }

            if (!ValueChangedWasRaised)
            {
                OnValueChanged(new ValueChangedEventArgs(WizardFragment));
            }

            OnParentFilterChanged();
        }
        /// <summary>
        /// The hierarchy parent's change makes this question's cached data stale, so the cache is
        /// cleared before the refresh is queued.
        /// </summary>
        private void HierarchicalParent_ValueChanged(object sender, EventArgs e)
        {
            DataSource.ClearCacheAndExpectChange();
            DataParent_ValueChanged(null, null);
        }

        /// <summary>
        /// Forces filter values to be reread on the next CheckFilters and tells the data source to
        /// expect different data before queuing the refresh.
        /// </summary>
        internal void FilterParent_ValueChanged(object sender, ValueChangedEventArgs e)
        {
            CheckedFilters = false;

            DataSource.DataDiffExpected = true;

            DataParent_ValueChanged(this, null);
        }

        /// <summary>
        /// Same refresh as a filter value change. Rows added to the repeat also get the filter
        /// parents registered for them, so their later changes are tracked.
        /// </summary>
        internal void FilterParent_RepeatModified(RepeatModifiedEventArgs args)
        {
            CheckedFilters = false;

            DataSource.DataDiffExpected = true;

            DataParent_ValueChanged(this, null);

            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                foreach (RepeatRow row in args.Rows)
                {
                    Filters.SetParents(WizardFragment, this, row);
                }
            }
        }

        /// <summary>
        /// A change in any question of the repeated rows this repeater reads clears the cached data
        /// and raises a change right away, without going through the event queue.
        /// </summary>
        private void QAParent_ValueChanged(object sender, ValueChangedEventArgs e)
        {
            DataSource.ClearCacheAndExpectChange();
            OnValueChanged(new ValueChangedEventArgs(this));
        }

        /// <summary>
        /// Added rows have their questions subscribed first, then the cache is cleared and a
        /// refresh is queued.
        /// </summary>
        private void QAParent_RepeatModified(RepeatModifiedEventArgs args)
        {
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(row);
                }
            }
            DataSource.ClearCacheAndExpectChange();
            DataParent_ValueChanged(this, null);
        }

        private void QAParent_RowMoved()
        {
            DataSource.ClearCacheAndExpectChange();
            DataParent_ValueChanged(this, null);
        }


        /// <summary>
        /// On a change from false to true, the flag is pushed up the hierarchy and the filter
        /// parents are registered again. The chain stops because a parent that is already realtime
        /// does nothing.
        /// </summary>
        public override bool IsRealtimeParentQuestion
        {
            get
            {
                return base.IsRealtimeParentQuestion;
            }
            set
            {
                bool oldVal = base.IsRealtimeParentQuestion;
                base.IsRealtimeParentQuestion = value;

                if (value && !oldVal)
                {
                    if (HierarchicalDataParent != null)
                    {
                        HierarchicalDataParent.IsRealtimeParentQuestion = true;
                    }

                    if (Filters != null)
                    {
                        Filters.SetParents(this.WizardFragment, this);
                    }
                }
            }
        }

        /// <summary>
        /// Follows the hierarchy to the topmost ancestor and returns its data object guid. When C's
        /// parent is B and B's parent is A, calling it on C returns A's guid; with no parent it
        /// returns Guid.Empty.
        /// </summary>
        public Guid GetHierarchicalDataObjectGuid()
        {
            Guid dataObject = Guid.Empty;
            DatasourceQuestion currentParent = HierarchicalDataParent;
            
            while (currentParent != null)
            {
                dataObject = currentParent.DatasourceQuestionModel.DataObjectGuid;
                currentParent = currentParent.HierarchicalDataParent;
            }

            return dataObject;
        }

        internal override void WireReferences(RepeatRow changedRow)
        {
            base.WireReferences(changedRow);

            // For QA repeaters, subscribes to every non-label question in the repeated data. With
            // a changed row only that row's questions are subscribed. Without one, the repeater is
            // found, its row events are wired, and all its questions are subscribed.
            if (DatasourceQuestionModel.IsQARepeater)
            {
                var page = FindPage();

                if (changedRow != null)
                {
                    foreach (Question question in changedRow.GetAllNonRepeatingQuestions())
                    {
                        if (!(question is LabelQuestion))
                        {
                            WizardFragment.SubscribeToChangedEvents(question, QAParent_ValueChanged, page, null, null, LayoutRepeatParent, QAParent_RepeatModified, null, true);
                        }
                    }
                }
                else
                {
                    IRepeatSource repeater = WizardFragment.FindRepeater(DatasourceQuestionModel.DataObjectGuid, LayoutRepeatParent);
                    if (repeater != null)
                    {
                        WireRepeater(repeater);
                        foreach (Question question in WizardFragment.GetAllNonRepeatingQuestions(repeater))
                        {
                            if (!(question is LabelQuestion))
                            {
                                WizardFragment.SubscribeToChangedEvents(question, QAParent_ValueChanged, page, null, null, LayoutRepeatParent, QAParent_RepeatModified, null, true);
                            }
                        }
                    }
                }
            }
        }

        public Guid CurrentRowInstanceId { get { return Guid.Empty; } }
        #region Activatable Overrides

        /// <summary>
        /// Becoming active before any data is loaded computes the default, then the base class
        /// handles the change.
        /// </summary>
        protected override void OnActiveChanged(ActiveEventArgs e)
        {
            if (e.Active && !DataSource.DataLoaded())
            {
                CheckAndSetDefaultValue(true);
            }
            base.OnActiveChanged(e);
        }

        #endregion

        /// <summary>
        /// Returns the output value of the answer with the given guid, or null when this question
        /// has no such answer.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            Answer answer = FindAnswer(answerGuid);

            if (answer == null)
            {
                return null;
            }

            return answer.OutputValue(true);
        }

        /// <summary>
        /// Drops all ParentFilterChanged subscribers and the parent flag, and unsubscribes from the
        /// repeater's row events and the hierarchical parent's ValueChanged.
        /// </summary>
        public override void Cleanup()
        {
            base.Cleanup();
            m_ParentFilterChanged = null;
            IsParentQuestion = false;
            if (DatasourceQuestionModel.IsQARepeater)
            {
                var repeater = WizardFragment.FindRepeater(DatasourceQuestionModel.DataObjectGuid, LayoutRepeatParent);
                UnwireRepeater(repeater);
            }
            if (HierarchicalDataParent != null)
            {
                HierarchicalDataParent.ValueChanged -= HierarchicalParent_ValueChanged;
            }
        }

        /// <summary>
        /// Only page and section repeaters expose rows to watch; other repeat sources are left
        /// unwired.
        /// </summary>
        private void WireRepeater(IRepeatSource repeater)
        {
            if (repeater is Page)
            {
                ((Page)repeater).Rows.RowMoved += QAParent_RowMoved;
                ((Page)repeater).Rows.ModifiedRows += QAParent_RepeatModified;
            }
            else if (repeater is Section)
            {
                ((Section)repeater).Rows.RowMoved += QAParent_RowMoved;
                ((Section)repeater).Rows.ModifiedRows += QAParent_RepeatModified;
            }
        }

        private void UnwireRepeater(IRepeatSource repeater)
        {
            if (repeater is Page)
            {
                ((Page)repeater).Rows.RowMoved -= QAParent_RowMoved;
                ((Page)repeater).Rows.ModifiedRows -= QAParent_RepeatModified;
            }
            else if (repeater is Section)
            {
                ((Section)repeater).Rows.RowMoved -= QAParent_RowMoved;
                ((Section)repeater).Rows.ModifiedRows -= QAParent_RepeatModified;
            }
        }

        /// <summary>
        /// Walks the whole filter tree, not only group clauses, and sets every UserEntered clause
        /// to the current typed text.
        /// </summary>
        private void UpdateUserEnteredFilterValuesRecursive(Filter filter)
        {
            if (filter.FilterModel.ParentType == Design.FilterParentType.UserEntered)
            {
                filter.Value = UserEntered;
            }

            foreach (Filter subFilter in filter.SubClauses)
            {
                UpdateUserEnteredFilterValuesRecursive(subFilter);
            }
        }

        /// <summary>
        /// The question is always shown when troubleshooting is set to show data source data.
        /// </summary>
        protected override bool AlwaysDisplay()
        {
            return this.WizardFragment.WizardSession.Troubleshooting.ShowDatasourceData;
        }

        /// <summary>
        /// Text comparisons map to localized words and the rest to operator symbols. Any unlisted
        /// comparison type is shown as "=".
        /// </summary>
        private string ComparisonTypeIdToText(Cybevex.Model.ComparisonType typeId)
        {
            switch (typeId)
            {
                case Cybevex.Model.ComparisonType.BeginsWith:
                    return Resources.Strings.BeginsWith;

                case Cybevex.Model.ComparisonType.Contains:
                    return Resources.Strings.Contains;

                case Cybevex.Model.ComparisonType.NotContain:
                    return Resources.Strings.DoesntContain;

                case Cybevex.Model.ComparisonType.EndsWith:
                    return Resources.Strings.EndsWith;

                case Cybevex.Model.ComparisonType.Equals:
                    return "=";
                case Cybevex.Model.ComparisonType.GreaterThan:
                    return ">";
                case Cybevex.Model.ComparisonType.GreaterThanOrEquals:
                    return ">=";
                case Cybevex.Model.ComparisonType.LessThan:
                    return "<";
                case Cybevex.Model.ComparisonType.LessThanOrEquals:
                    return "<=";
                case Cybevex.Model.ComparisonType.NotEqualTo:
                    return "<>";

                default:
                    return "=";
            }
        }
    }
}
