/*
 * Represents one section of a wizard layout at run time. It builds rows of Column nodes from a
 * design-time section model, keeps one ColumnHeading per design column that collects that column's
 * instances across rows, and can repeat its rows. Active, visible and editable state comes from
 * the section's own conditions combined with whether any child wants that state. Changes go up to
 * LayoutParent through the Tunnel methods and down to children through the Bubble methods, and
 * each step waits for the parent to accept it. The constructor computes no state: SetDefaults
 * wires conditions and answer references and evaluates them, and later Condition callbacks re-run
 * the matching Set method. RepeatSourceForEach makes one row current at a time for Children and
 * CurrentIndexOfParent, and SerializeData writes the rows out as XML.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard.Extensions;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Rows holds one RepeatRow for a non-repeated section and zero or more for a repeated one.
    /// Each row's Children are Column nodes in SectionModel.Children order, and m_ColumnHeadings
    /// uses the same index, so every method that indexes headings by column position depends on
    /// this alignment.
    /// </summary>
    [Serializable]
    public class Section : ILayoutNode, IContainer, IRepeatSource, INotifyPropertyChanged
    {
        /// <summary>
        /// The row that Children, CurrentIndexOfParent and CurrentRowInstanceId refer to.
        /// RepeatSourceForEach and its async form set it to each row in turn and reset it to null
        /// afterwards. While it is null, Children spans all rows.
        /// </summary>
        public RepeatRow RepeatSourceCurrentRow { get; set; }
        /// <summary>
        /// Backing delegate for the PropertyChanged event. The custom accessors add and remove
        /// handlers here, and Cleanup clears it.
        /// </summary>
        private event PropertyChangedEventHandler m_PropertyChanged;

        /// <summary>
        /// Each state has three parts. The Self flag holds only the result of the section's own
        /// condition, which is true when there is none. The HasDesiredChildren flag records whether
        /// any child wants that state. The plain flag is the effective state, set after
        /// LayoutParent accepts the change. All of them start false, and in this class only
        /// TunnelActiveChanged(true) and CloneInit set m_HasActiveDesiredChildren, so the section
        /// cannot become active until a child asks for it.
        /// </summary>
        private bool m_IsActive;
        private bool m_IsActiveSelf;
        private bool m_IsVisible;
        private bool m_IsVisibleSelf;
        private bool m_IsEditable;
        private bool m_IsEditableSelf;
        /// <summary>
        /// Holds only the repeat condition's result, true when there is none. IsRepeatUnlocked
        /// combines it with IsEditable and the model's IsEditableDrivenRepeat.
        /// </summary>
        private bool m_IsRepeatUnlocked;
        private bool m_HasActiveDesiredChildren;
        private bool m_HasVisibleDesiredChildren;
        private bool m_HasEditableDesiredChildren;
        /// <summary>
        /// Built from the model's condition definitions, each bound to the layout repeat parent and
        /// to the handler that re-runs the matching Set method. A field is null when the model
        /// defines no such condition, and the Set methods treat null as satisfied.
        /// </summary>
        private Condition m_ActiveConditions;
        private Condition m_VisibleConditions;
        private Condition m_EditableConditions;
        private Condition m_RepeatConditions;
        private string m_LastValidationError;

        /// <summary>
        /// Design-time definition. Clone passes the same instance to the copy, so the original and
        /// every clone share it.
        /// </summary>
        public Design.Section SectionModel { get; set; }
        /// <summary>
        /// Row of an enclosing repeat that holds this section, or null at top level. It is used to
        /// bind conditions, to evaluate answer references and by CurrentIndexOfParent to ask the
        /// enclosing repeat.
        /// </summary>
        public RepeatRow LayoutRepeatParent { get; set; }
        public RepeatRows Rows { get; set; }
        public IContainer LayoutParent { get; set; }

        public Guid SectionGuid
        {
            get
            {
                return SectionModel.SectionGuid;
            }
        }

        /// <summary>
        /// Rows to iterate when this section acts as a repeat source. Under Version2014
        /// compatibility, an inactive section yields a fresh RepeatRows with no rows added, so
        /// RepeatSourceForEach calls its callback zero times. Otherwise every row is returned,
        /// whether or not the section is active.
        /// </summary>
        public RepeatRows ActiveRows
        {
            get
            {
                if (WizardFragment.IsCompatible(Design.CompatibilityLevel.Version2014) && !IsActive)
                {
                    return new RepeatRows(this);
                }

                return Rows;
            }
        }

        /// <summary>
        /// The setter writes to SectionModel, so it also changes SectionGuid for every section
        /// built on the same model instance.
        /// </summary>
        Guid ILayoutNode.ObjectId
        {
            get
            {
                return SectionModel.SectionGuid;
            }
            set
            {
                SectionModel.SectionGuid = value;
            }
        }

        /// <summary>
        /// Gets or sets the object that starts the parent chain of repeat sources.
        /// </summary>
        /// <value>
        /// The parent repeat source.
        /// </value>
        public IRepeatSource ParentRepeatSource { get; set; }

        /// <summary>
        /// Repeat-source settings are read straight from the model. The constructor uses
        /// RepeatSourceType to decide whether its first row is a data row.
        /// </summary>
        public Design.RepeatSourceType RepeatSourceType
        {
            get
            {
                return SectionModel.RepeatSourceType;
            }
        }

        public Guid RepeatSourceGuid
        {
            get
            {
                return SectionModel.RepeatSourceGuid;
            }
        }

        public Guid RepeatSourceAttributeGuid
        {
            get
            {
                return SectionModel.RepeatSourceAttributeGuid;
            }
        }

        /// <summary>
        /// One heading per design column, in SectionModel.Children order. Each heading collects
        /// that column's Column instance from every row through AddColumnRow and RemoveColumnRow.
        /// </summary>
        private List<ColumnHeading> m_ColumnHeadings = new List<ColumnHeading>();

        /// <summary>
        /// Used by Clone. Rows, SectionModel and WizardFragment stay unset until CloneInit runs.
        /// </summary>
        public Section()
        {

        }

        /// <summary>
        /// Create from the model
        /// </summary>
        public Section(Design.Section sectionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
        {
            SectionModel = sectionModel;
            WizardFragment = wizardFragment;
            LayoutRepeatParent = layoutRepeatParent;
            LayoutParent = layoutParent;

            // A new section always starts with exactly one row. When the model has a repeat source
            // (RepeatSourceType other than None), that row is marked as a data row. SetDefaults
            // may later add or remove rows.
            Rows = new RepeatRows(this);

            if (sectionModel.RepeatSourceType == Cybevex.QAWizard.Design.RepeatSourceType.None)
            {
                Rows.Add(new RepeatRow(sectionModel.Children.Count));
            }
            else
            {
                Rows.Add(new RepeatRow(sectionModel.Children.Count) { IsDataRow = true });
            }

            // Each Condition gets the handler that re-evaluates its state when its result changes.
            // No state is evaluated here; SetDefaults does that after SetParents has attached the
            // conditions.
            if (sectionModel.ActiveConditions != null)
            {
                m_ActiveConditions = new Condition(sectionModel.ActiveConditions, layoutRepeatParent, ActiveConditionChanged);
            }

            if (sectionModel.VisibleConditions != null)
            {
                m_VisibleConditions = new Condition(sectionModel.VisibleConditions, layoutRepeatParent, VisibleConditionChanged);
            }

            if (sectionModel.EditableConditions != null)
            {
                m_EditableConditions = new Condition(sectionModel.EditableConditions, layoutRepeatParent, EditableConditionChanged);
            }

            if (sectionModel.RepeatConditions != null)
            {
                m_RepeatConditions = new Condition(sectionModel.RepeatConditions, layoutRepeatParent, RepeatConditionChanged);
            }

            // A repeated section nested inside another repeat registers its Rows with the
            // enclosing row as a child repeat.
            if (sectionModel.IsRepeated && layoutRepeatParent != null)
            {
                layoutRepeatParent.AddChildRepeat(Rows);
            }

            //Add all the nodes with their design values
            foreach (Design.ILayoutNode node in sectionModel.Children)
            {
                // Every design child is cast to Design.Column, so any child that is not a column
                // throws InvalidCastException. Each column gets one heading, and the inner loop
                // creates that column's instance in each row (only one row exists here) and links
                // it to the heading.
                var column = new ColumnHeading((Design.Column)node, wizardFragment, layoutRepeatParent, this);
                foreach (RepeatRow row in Rows)
                {
                    //If this is an inline repeat, the children will be added to the row handling the repeat
                    if (sectionModel.IsRepeated) layoutRepeatParent = row;

                    var subColumn = new Column((Design.Column)node, wizardFragment, layoutRepeatParent, this);

                    row.Children.Add(subColumn);
                    column.AddColumnRow(subColumn);
                }

                m_ColumnHeadings.Add(column);
            }
        }

        /// <summary>
        /// Create from a clone
        /// </summary>
        internal void CloneInit(Design.Section sectionModel, RepeatRow layoutRepeatParent, bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf, bool isEditable, bool isEditableSelf, bool isRepeatUnlocked, bool hasActiveDesiredChildren, bool hasVisibleDesiredChildren, bool hasEditableDesiredChildren, WizardFragment wizardFragment, Condition activeConditions, Condition visibleConditions, Condition editableConditions, Condition repeatConditions, RepeatRows rows)
        {
            // Completes a Section made by the parameterless constructor. Clone sets LayoutParent
            // before calling it.
            SectionModel = sectionModel;
            LayoutRepeatParent = layoutRepeatParent;

            // The source's computed flags are copied as they are, not re-evaluated from
            // conditions, so the clone starts in the same active, visible, editable and
            // repeat-unlocked state as the original.
            m_IsActive = isActive;
            m_IsActiveSelf = isActiveSelf;
            m_IsVisible = isVisible;
            m_IsVisibleSelf = isVisibleSelf;
            m_IsEditable = isEditable;
            m_IsEditableSelf = isEditableSelf;
            m_IsRepeatUnlocked = isRepeatUnlocked;
            m_HasActiveDesiredChildren = hasActiveDesiredChildren;
            m_HasVisibleDesiredChildren = hasVisibleDesiredChildren;
            m_HasEditableDesiredChildren = hasEditableDesiredChildren;
            WizardFragment = wizardFragment;

            // Rows is rebuilt from scratch. The rows argument is the source section's collection
            // and is only read.
            Rows = new RepeatRows(this);

            if (activeConditions != null)
            {
                // Conditions are cloned against the new repeat parent and bound to this section's
                // handlers, so later changes re-evaluate the clone's state rather than the
                // original's.
                m_ActiveConditions = (Condition)activeConditions.Clone(layoutRepeatParent, ActiveConditionChanged);
            }

            if (visibleConditions != null)
            {
                m_VisibleConditions = (Condition)visibleConditions.Clone(layoutRepeatParent, VisibleConditionChanged);
            }

            if (editableConditions != null)
            {
                m_EditableConditions = (Condition)editableConditions.Clone(layoutRepeatParent, EditableConditionChanged);
            }

            if (repeatConditions != null)
            {
                m_RepeatConditions = (Condition)repeatConditions.Clone(layoutRepeatParent, RepeatConditionChanged);
            }

            if (sectionModel.IsRepeated && layoutRepeatParent != null)
            {
                layoutRepeatParent.AddChildRepeat(Rows);
            }

            //Add all the nodes with their design values
            foreach (Design.ILayoutNode node in sectionModel.Children)
            {
                // Headings are created empty here. They are filled as each cloned child reaches
                // the callback below, using the child's column index.
                var column = new ColumnHeading((Design.Column)node, wizardFragment, layoutRepeatParent, this);
                m_ColumnHeadings.Add(column);
            }

            foreach (RepeatRow row in rows)
            {
                // Each source row becomes a new row that keeps its data-row flag, data index and
                // data value. Its children are cloned from the source row, unlike the main
                // constructor, which builds them from the design.
                var newRow = new RepeatRow(row.Children.Count);
                newRow.IsDataRow = row.IsDataRow;
                newRow.DataIndex = row.DataIndex;
                newRow.DataValue = row.DataValue;

                Rows.Add(newRow);

                // For a repeated section, the new row becomes the repeat parent for the cloned
                // children, as in the main constructor.
                if (sectionModel.IsRepeated) layoutRepeatParent = newRow;

                for (int colIndex = 0; colIndex < row.Children.Count; colIndex++)
                {
                    // Each child's Clone passes its copy to the callback, which appends it to the
                    // new row and registers it with the heading at the same column index.
                    row.Children[colIndex].Clone(wizardFragment, this, layoutRepeatParent,
                        newNode =>
                        {
                            newRow.Children.Add(newNode);
                            m_ColumnHeadings[colIndex].AddColumnRow((Column)newNode);
                        });
                }
            }
        }

        /// <summary>
        /// Adding a handler that is already in the invocation list does nothing, so subscribing
        /// twice still gives one call per change. Removal works like a normal event.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                    m_PropertyChanged += value;
            }
            remove
            {
                m_PropertyChanged -= value;
            }
        }

        /// <summary>
        /// Title with any answers replaced
        /// </summary>
        public string TitleFormatted
        {
            get
            {
                // Recomputed on every read from the model title and the current answers.
                // TitleParentValueChanged raises PropertyChanged for it so that bindings read it
                // again.
                return AnswerExpressionBuilder.EvaluateValidReferences(SectionModel.Title, WizardFragment, LayoutRepeatParent);
            }
        }

        /// <summary>
        /// Description with any answers replaced
        /// </summary>
        public string DescriptionFormatted
        {
            get
            {
                return AnswerExpressionBuilder.EvaluateValidReferences(SectionModel.Description, WizardFragment, LayoutRepeatParent);
            }
        }

        public List<ColumnHeading> ColumnHeadings
        {
            get
            {
                // Returns the live list, not a copy.
                return m_ColumnHeadings;
            }
        }
        /// <summary>
        /// Owning fragment. It supplies the session for validation messages, the compatibility
        /// level and the context for evaluating answer references.
        /// </summary>
        public WizardFragment WizardFragment { get; set; }

        #region Repeat handling

        /// <summary>
        /// Adds another repeated row
        /// </summary>
        public void AddRepeatedInstance(int insertIndex, int dataIndex, object dataValue = null)
        {
            // The four public add methods differ only in two ways. The first is whether the new
            // row is a data row that carries dataIndex and dataValue. The second is whether
            // Rows.OnRowAdded is raised afterwards. All of them set defaults on the new row's
            // children with SetValue true.
            AddRepeatedInstanceInternal(insertIndex, dataIndex, true, dataValue, true);

            Rows.OnRowAdded();
        }

        public void AddRepeatedInstance(int insertIndex)
        {
            // Non-data form: the row gets DataIndex 0 and no data value.
            AddRepeatedInstanceInternal(insertIndex, 0, false, null, true);

            Rows.OnRowAdded();
        }

        /// <summary>
        /// The NoEvents forms skip Rows.OnRowAdded. SetDefaults hands AddRepeatedInstanceNoEvents
        /// to the repeat-data helper as its add callback.
        /// </summary>
        public void AddRepeatedInstanceNoEvents(int insertIndex, int dataIndex, object dataValue = null)
        {
            AddRepeatedInstanceInternal(insertIndex, dataIndex, true, dataValue, true);
        }

        public void AddRepeatedInstanceNoEvents(int insertIndex)
        {
            AddRepeatedInstanceInternal(insertIndex, 0, false, null, true);
        }

        private void AddRepeatedInstanceInternal(int insertIndex, int dataIndex, bool isDataRow, object dataValue, bool setDefaults)
        {
            // Builds one row at insertIndex. Columns are created from SectionModel.Children, each
            // parented to the new row, appended in column order and registered with the heading at
            // the same index. Example: with 3 design columns and a section of 2 rows, insertIndex
            // 1 makes the new row Rows[1], and each of the 3 headings gains a third Column.
            RepeatRow newRow = new RepeatRow(SectionModel.Children.Count);

            newRow.DataIndex = dataIndex;
            newRow.IsDataRow = isDataRow;
            newRow.DataValue = dataValue;

            Rows.Insert(insertIndex, newRow);

            for (int columnIndex = 0; columnIndex < SectionModel.Children.Count; columnIndex++)
            {
                var newColumn = new Column((Design.Column)SectionModel.Children[columnIndex], WizardFragment, newRow, this);
                newRow.Children.Add(newColumn);
                m_ColumnHeadings[columnIndex].AddColumnRow(newColumn);
            }

            // Runs only after the row is in Rows and all its columns exist, so each datasource
            // question sets its hierarchical parent against a complete row.
            foreach (var question in newRow.GetAllChildQuestions())
            {
                if (question is DatasourceQuestion)
                {
                    ((DatasourceQuestion)question).SetHierarchicalParent();
                }
            }

            // setDefaults is false only for the minimum rows that SetDefaults creates. Every
            // public add method passes true.
            if (setDefaults)
            {
                Page currentPage = FindPage();
                foreach (var node in newRow.Children)
                {
                    node.SetDefaults(currentPage, new DefaultInfo() { SetValue = true, PartialAnswerFile = true });
                }
            }
        }

        /// <summary>
        /// Removes a repeated row
        /// </summary>
        public void RemoveRepeatedInstance(int index)
        {
            // Each column is unregistered from its heading before the row is removed, so headings
            // keep no Columns from removed rows. The cast assumes the row's children are Columns
            // in heading order. An index outside Rows throws.
            for (int columnIndex = 0; columnIndex < Rows[index].Children.Count; columnIndex++)
            {
                m_ColumnHeadings[columnIndex].RemoveColumnRow((Column)Rows[index].Children[columnIndex]);
            }
            Rows.RemoveAt(index);
        }

        public void MoveRepeatedInstance(int moveFromIndex, int moveToIndex)
        {
            // Reordering is left entirely to Rows.MoveState. The headings are not updated here.
            Rows.MoveState(moveFromIndex, moveToIndex);
        }

        public void CopyRepeatedInstance(int copyIndex)
        {
            // The copy is always appended after the last row, whatever copyIndex is. It is added
            // to Rows before its children are cloned into it, and it copies none of the source
            // row's data-row settings.
            RepeatRow copyRow = new RepeatRow(SectionModel.Children.Count);
            Rows.Add(copyRow);

            var rowToCopy = (Rows[copyIndex]).Children;
            for (int colIndex = 0; colIndex < rowToCopy.Count; colIndex++)
            {
                // Each cloned child is appended to the copy and registered with the heading at the
                // same column index.
                rowToCopy[colIndex].Clone(WizardFragment, this, copyRow, copyChild =>
                {
                    copyRow.Children.Add(copyChild);
                    m_ColumnHeadings[colIndex].AddColumnRow((Column)copyChild);
                });
            }

            foreach (var question in copyRow.GetAllChildQuestions())
            {
                if (question is DatasourceQuestion)
                {
                    ((DatasourceQuestion)question).SetHierarchicalParent();
                }
            }

            // Defaults run with SetValue false, where new rows pass true. OnRowAdded is raised
            // only after the cloning and the defaults finish.
            foreach (var node in copyRow.Children)
            {
                node.SetDefaults(FindPage(), new DefaultInfo
                {
                    SetValue = false,
                    PartialAnswerFile = true
                });
            }

            Rows.OnRowAdded();
        }

        #endregion

        public IEnumerable<ILayoutNode> Children
        {
            get
            {
                // With exactly one row, that row's children are returned even if
                // RepeatSourceCurrentRow is set. With several rows, a current row narrows the
                // result to its children. With no current row, a read-only view spans every row:
                // for example, 3 rows of 2 columns give a view with Count 6.
                int rowCount = Rows.Count;
                if (rowCount == 1)
                {
                    return Rows[0].Children;
                }

                //Without a current row, return the children from all rows
                if (RepeatSourceCurrentRow == null)
                {
                    // The total is fixed when the view is made, so the view's Count does not
                    // follow rows added or removed later. Its indexer and enumeration read Rows
                    // live.
                    int totalChildCount = 0;
                    for (int i = 0; i < rowCount; i++)
                    {
                        totalChildCount += Rows[i].Children.Count;
                    }

                    return new RowChildrenEnumerable(Rows, totalChildCount);
                }

                return RepeatSourceCurrentRow.Children;
            }
        }

        /// <summary>
        /// Calls func once per row of ActiveRows with a zero-based index, making each row current
        /// in turn, then clears the current row. Example: 3 active rows call func(0), func(1) and
        /// func(2), each while that row is RepeatSourceCurrentRow.
        /// </summary>
        public void RepeatSourceForEach(Action<int> func)
        {
            int currentIndex = 0;

            foreach (RepeatRow row in ActiveRows)
            {
                RepeatSourceCurrentRow = row;
                func(currentIndex);
                currentIndex++;
            }

            RepeatSourceCurrentRow = null;
        }

        /// <summary>
        /// Async form. Rows are processed one at a time, each task awaited before the next row, and
        /// RepeatSourceCurrentRow stays set to the row while its task is pending.
        /// </summary>
        public async Task RepeatSourceForEachAsync(Func<int, Task> func)
        {
            int currentIndex = 0;
            foreach (RepeatRow row in ActiveRows)
            {
                RepeatSourceCurrentRow = row;
                await func(currentIndex);
                currentIndex++;
            }

            RepeatSourceCurrentRow = null;
        }

        /// <summary>
        /// Validate all the nodes in this section
        /// </summary>
        /// <returns>True if all nodes are valid</returns>
        public bool Validate(bool selectTab = true)
        {
            // anyErrors starts true and any failed check sets it false, so a true result means
            // every check passed. Clearing LastValidationMessage first keeps an old message from
            // outliving a new run.
            bool anyErrors = true;
            LastValidationMessage = "";

            // A hidden section counts as valid, and its rows and children are not checked.
            if (!IsVisible)
            {
                return true;
            }

            if (SectionModel.IsRepeated)
            {
                // Row-count limits apply only to repeated sections. Example: MinimumRepeats of 2
                // with 1 row posts an error to the session and makes the result false, but the
                // checks below still run.
                int minRepeats = MinimumRepeats;
                if (Rows.Count < minRepeats)
                {
                    string msg = "";
                    if (!string.IsNullOrEmpty(SectionModel.RepeatName))
                    {
                        msg = string.Format(Resources.Strings.MinimumRepeaterNameRequired, SectionModel.RepeatName, minRepeats);
                    }
                    else
                    {
                        msg = string.Format(Resources.Strings.MinimumRowsInSectionRequired, minRepeats);
                    }

                    WizardFragment.WizardSession.AddMessage(NewError(msg));
                    LastValidationMessage = msg;
                    anyErrors = false;
                }

                // A maximum of 0 means no upper limit. MaximumRepeats also returns 0 when its
                // value cannot be parsed. If both limits fail, the maximum message replaces the
                // minimum one in LastValidationMessage, although both reach the session.
                int maxRepeats = MaximumRepeats;
                if (maxRepeats > 0 && Rows.Count > maxRepeats)
                {
                    string msg = "";

                    if (!string.IsNullOrEmpty(SectionModel.RepeatName))
                    {
                        msg = string.Format(Resources.Strings.MaximumRepeaterNameRequired, SectionModel.RepeatName, maxRepeats);
                    }
                    else
                    {
                        msg = string.Format(Resources.Strings.MaximumRowsInSectionExceeded, maxRepeats);
                    }

                    WizardFragment.WizardSession.AddMessage(NewError(msg));
                    LastValidationMessage = msg;
                    anyErrors = false;
                }
            }

            // Every child in every row is validated, even after a failure, so each node reports
            // its own errors.
            foreach (RepeatRow row in Rows)
            {
                foreach (ILayoutNode node in row.Children)
                {
                    if (!node.Validate(selectTab))
                    {
                        anyErrors = false;
                    }
                }
            }

            return anyErrors;
        }

        public void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            // With CreateMinimumRepeats, rows are added at the end until MinimumRepeats is
            // reached, with no per-row defaults at this point. Example: 1 row and a minimum of 3
            // insert rows at indexes 1 and 2. With 3 or more rows, nothing is added.
            if (SectionModel.IsRepeated && SectionModel.CreateMinimumRepeats)
            {
                int minRepeats = MinimumRepeats;
                int repeatCount = Rows.Count;
                for (int i = repeatCount; i < minRepeats; i++)
                {
                    AddRepeatedInstanceInternal(i, 0, false, null, false);
                }
            }

            // Answer references in the section's own expressions and in each heading are wired to
            // the current page. changedRow is null for this first wiring.
            WireReferences(currentPage, null);

            foreach (var heading in m_ColumnHeadings)
            {
                heading.WireReferences(currentPage, null);
            }

            // The conditions are attached to this section and the current page before any Set
            // method evaluates them.
            if (m_ActiveConditions != null) m_ActiveConditions.SetParents(WizardFragment, this, currentPage, true);

            if (m_VisibleConditions != null) m_VisibleConditions.SetParents(WizardFragment, this, currentPage, true);

            if (m_EditableConditions != null) m_EditableConditions.SetParents(WizardFragment, this, currentPage, true);

            if (m_RepeatConditions != null) m_RepeatConditions.SetParents(WizardFragment, this, currentPage, true);

            // The order matters. IsVisibleSelf includes IsActive, and IsEditableSelf includes
            // IsVisible, so visibility is evaluated after activity and editability after
            // visibility.
            SetActive();
            SetVisible();
            SetEditable();
            SetRepeatCondition();

            if (SectionModel.IsRepeated)
            {
                // For a repeated section, a RepeatRowHelper reconciles the rows with the repeat
                // data. This section's per-row default method, its non-event add method and its
                // remove method are passed as callbacks.
                var result = new RepeatRowHelper(this, WizardFragment, Rows);

                result.SetDefaultRepeatData(defaultInfo, SectionModel.SectionGuid,
                    (page, node, info) => SetDefaultsInternal(page, node, info),
                    (index) => AddRepeatedInstanceNoEvents(index),
                    (index) => RemoveRepeatedInstance(index),
                    SectionModel.IsEditableDrivenRepeat,
                    currentPage);

                // With no rows left, no child can report desire, so the section reports true to
                // itself through each Tunnel method. This marks desired children, so an empty
                // repeat can still become active, visible and editable when its own conditions and
                // the parent allow.
                if (Rows.Count == 0)
                {
                    TunnelActiveChanged(true);
                    TunnelVisibleChanged(true);
                    TunnelEditableChanged(true);
                }
            }
            else
            {
                // A non-repeated section keeps the single row made in the constructor, so Rows[0]
                // holds all its children.
                SetDefaultsInternal(currentPage, Rows[0], defaultInfo);
            }
        }

        /// <summary>
        /// Sets defaults on one row's children. It is also the per-row callback passed to
        /// RepeatRowHelper.
        /// </summary>
        private void SetDefaultsInternal(Page currentPage, RepeatRow currentRow, DefaultInfo defaultInfo)
        {
            foreach (var node in currentRow.Children)
            {
                node.SetDefaults(currentPage, defaultInfo);
            }
        }

        /// <summary>
        /// Subscribes the title, description, minimum and maximum expressions to the answers they
        /// reference. The RepeatModified handlers call it again with each newly added row as
        /// changedRow. Only the minimum and maximum calls pass this section as an argument.
        /// </summary>
        private void WireReferences(Page currentPage, RepeatRow changedRow)
        {
            AnswerExpressionBuilder.WireParentReferences(SectionModel.Title, currentPage, LayoutRepeatParent, TitleParentValueChanged, TitleParentRepeatModified, null, changedRow, true, null, WizardFragment);
            AnswerExpressionBuilder.WireParentReferences(SectionModel.Description, currentPage, LayoutRepeatParent, DescriptionParentValueChanged, DescriptionParentRepeatModified, null, changedRow, true, null, WizardFragment);
            AnswerExpressionBuilder.WireParentReferences(SectionModel.MinimumRepeats, currentPage, LayoutRepeatParent, MinParentValueChanged, MinParentRepeatModified, null, changedRow, true, this, WizardFragment);
            AnswerExpressionBuilder.WireParentReferences(SectionModel.MaximumRepeats, currentPage, LayoutRepeatParent, MaxParentValueChanged, MaxParentRepeatModified, null, changedRow, true, this, WizardFragment);
        }

        /// <summary>
        /// An answer change only raises the notification. TitleFormatted is recomputed when it is
        /// next read.
        /// </summary>
        private void TitleParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("TitleFormatted");
        }

        /// <summary>
        /// When rows are added to a repeat that the title references, references are wired again
        /// for each new row before the notification. WireReferences rewires all four expressions,
        /// not only the title.
        /// </summary>
        private void TitleParentRepeatModified(RepeatModifiedEventArgs args)
        {
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                Page currentPage = FindPage();
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(currentPage, row);
                }
            }

            OnPropertyChanged("TitleFormatted");
        }

        internal void DescriptionParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            // DescriptionFormatted is recomputed on its next read.
            OnPropertyChanged("DescriptionFormatted");
        }

        /// <summary>
        /// Same pattern as TitleParentRepeatModified, but it notifies DescriptionFormatted.
        /// </summary>
        private void DescriptionParentRepeatModified(RepeatModifiedEventArgs args)
        {
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                Page currentPage = FindPage();
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(currentPage, row);
                }
            }

            OnPropertyChanged("DescriptionFormatted");
        }

        internal void MaxParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            // MaximumRepeats is parsed again on every read, so the notification is enough.
            OnPropertyChanged("MaximumRepeats");
        }

        /// <summary>
        /// Same pattern as TitleParentRepeatModified, but it notifies MaximumRepeats.
        /// </summary>
        private void MaxParentRepeatModified(RepeatModifiedEventArgs args)
        {
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                Page currentPage = FindPage();
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(currentPage, row);
                }
            }

            OnPropertyChanged("MaximumRepeats");
        }

        internal void MinParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            // MinimumRepeats is parsed again on every read, so the notification is enough.
            OnPropertyChanged("MinimumRepeats");
        }

        /// <summary>
        /// Same pattern as TitleParentRepeatModified, but it notifies MinimumRepeats.
        /// </summary>
        private void MinParentRepeatModified(RepeatModifiedEventArgs args)
        {
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                Page currentPage = FindPage();
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(currentPage, row);
                }
            }

            OnPropertyChanged("MinimumRepeats");
        }

        internal void SetActive()
        {
            // Acts only when the combined value of the own condition and child desire changes. The
            // change is offered to LayoutParent first. If the parent refuses, m_IsActive stays as
            // it was and nothing is passed to the children.
            bool before = m_IsActiveSelf && m_HasActiveDesiredChildren;
            m_IsActiveSelf = m_ActiveConditions == null || m_ActiveConditions.CheckCondition();

            bool after = m_IsActiveSelf && m_HasActiveDesiredChildren;
            if (before != after)
            {
                if (LayoutParent.TunnelActiveChanged(after))
                {
                    m_IsActive = after;
                    foreach (var row in Rows)
                    {
                        foreach (var child in row.Children)
                        {
                            child.BubbleActiveChanged(after);
                        }
                    }

                    // Deactivation also hides a visible section and tells the parent and the
                    // children. Editability is cleared inside that branch, so it is handled here
                    // only when the section was visible.
                    if (!after)
                    {
                        if (m_IsVisible)
                        {
                            LayoutParent.TunnelVisibleChanged(false);
                            m_IsVisible = false;
                            foreach (var row in Rows)
                            {
                                foreach (var child in row.Children)
                                {
                                    child.BubbleVisibleChanged(false);
                                }
                            }
                            OnPropertyChanged("IsVisible");

                            if (m_IsEditable)
                            {
                                LayoutParent.TunnelEditableChanged(false);
                                m_IsEditable = false;
                                foreach (var row in Rows)
                                {
                                    foreach (var child in row.Children)
                                    {
                                        child.BubbleEditableChanged(false);
                                    }
                                }
                                OnPropertyChanged("IsEditable");
                                OnPropertyChanged("IsRepeatUnlocked");
                                OnPropertyChanged("CanModifyRepeat");
                            }
                        }
                    }
                    else
                    {
                        // Reactivation restores visibility and then editability. Each step needs
                        // its own condition, desiring children and the parent's acceptance, and a
                        // refusal stops the chain at that step.
                        if (IsVisibleSelf && !m_IsVisible && m_HasVisibleDesiredChildren)
                        {
                            if (LayoutParent.TunnelVisibleChanged(true))
                            {
                                m_IsVisible = true;
                                foreach (var row in Rows)
                                {
                                    foreach (var child in row.Children)
                                    {
                                        child.BubbleVisibleChanged(true);
                                    }
                                }
                                OnPropertyChanged("IsVisible");

                                if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                                {
                                    if (LayoutParent.TunnelEditableChanged(true))
                                    {
                                        m_IsEditable = true;
                                        foreach (var row in Rows)
                                        {
                                            foreach (var child in row.Children)
                                            {
                                                child.BubbleEditableChanged(true);
                                            }
                                        }
                                        OnPropertyChanged("IsEditable");
                                        OnPropertyChanged("IsRepeatUnlocked");
                                        OnPropertyChanged("CanModifyRepeat");
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        internal void SetVisible()
        {
            // Same scheme as SetActive, applied to visibility. IsVisibleSelf already includes
            // IsActive, so an inactive section always computes false here.
            bool before = IsVisibleSelf && m_HasVisibleDesiredChildren;
            m_IsVisibleSelf = m_VisibleConditions == null || m_VisibleConditions.CheckCondition();

            bool after = IsVisibleSelf && m_HasVisibleDesiredChildren;
            if (before != after)
            {
                if (LayoutParent.TunnelVisibleChanged(after))
                {
                    m_IsVisible = after;
                    foreach (var row in Rows)
                    {
                        foreach (var child in row.Children)
                        {
                            child.BubbleVisibleChanged(after);
                        }
                    }
                    OnPropertyChanged("IsVisible");

                    // Hiding also removes editability and tells the parent and the children.
                    // Showing tries to restore editability when its condition and child desire
                    // allow and the parent accepts.
                    if (!after)
                    {
                        if (m_IsEditable)
                        {
                            LayoutParent.TunnelEditableChanged(false);
                            m_IsEditable = false;
                            foreach (var row in Rows)
                            {
                                foreach (var child in row.Children)
                                {
                                    child.BubbleEditableChanged(false);
                                }
                            }
                            OnPropertyChanged("IsEditable");
                            OnPropertyChanged("IsRepeatUnlocked");
                            OnPropertyChanged("CanModifyRepeat");
                        }
                    }
                    else
                    {
                        if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                        {
                            if (LayoutParent.TunnelEditableChanged(true))
                            {
                                m_IsEditable = true;
                                foreach (var row in Rows)
                                {
                                    foreach (var child in row.Children)
                                    {
                                        child.BubbleEditableChanged(true);
                                    }
                                }
                                OnPropertyChanged("IsEditable");
                                OnPropertyChanged("IsRepeatUnlocked");
                                OnPropertyChanged("CanModifyRepeat");
                            }
                        }
                    }
                }
            }
        }

        internal void SetEditable()
        {
            // Editable-only version of the same scheme. IsRepeatUnlocked and CanModifyRepeat are
            // notified together with IsEditable because IsRepeatUnlocked depends on IsEditable.
            bool before = IsEditableSelf && m_HasEditableDesiredChildren;
            m_IsEditableSelf = m_EditableConditions == null || m_EditableConditions.CheckCondition();

            bool after = IsEditableSelf && m_HasEditableDesiredChildren;
            if (before != after)
            {
                if (LayoutParent.TunnelEditableChanged(after))
                {
                    m_IsEditable = after;
                    foreach (var row in Rows)
                    {
                        foreach (var child in row.Children)
                        {
                            child.BubbleEditableChanged(after);
                        }
                    }
                    OnPropertyChanged("IsEditable");
                    OnPropertyChanged("IsRepeatUnlocked");
                    OnPropertyChanged("CanModifyRepeat");
                }
            }
        }

        private void SetRepeatCondition()
        {
            // The repeat condition has no parent or child handshake. Its result is stored, and
            // IsRepeatUnlocked is notified only when the value flips.
            var before = m_IsRepeatUnlocked;
            m_IsRepeatUnlocked = m_RepeatConditions == null || m_RepeatConditions.CheckCondition();

            if (before != m_IsRepeatUnlocked)
            {
                OnPropertyChanged("IsRepeatUnlocked");
            }
        }

        #region Binding Support

        /// <summary>
        /// These handlers are given to the Condition objects and run when a condition reports a
        /// change.
        /// </summary>
        private void ActiveConditionChanged()
        {
            SetActive();
        }

        private void VisibleConditionChanged()
        {
            SetVisible();
        }

        private void EditableConditionChanged()
        {
            SetEditable();
        }

        private void RepeatConditionChanged()
        {
            SetRepeatCondition();
        }
        #endregion

        public bool IsActive { get { return m_IsActive; } }
        /// <summary>
        /// True when the section's own active condition holds and at least one child in any row
        /// wants to be active. With no rows it is false.
        /// </summary>
        private bool IsActiveSelfAndChildren()
        {
            if (IsActiveSelf)
            {
                foreach (var row in Rows)
                {
                    foreach (var node in row.Children)
                    {
                        if (node.IsActiveDesired) return true;
                    }
                }
            }
            return false;
        }
        public bool IsActiveSelf { get { return m_IsActiveSelf; } }
        public bool IsActiveDesired { get { return IsActiveSelfAndChildren(); } }

        public bool IsVisible
        {
            get
            {
                // A repeated section with no rows has no children to drive the desire flags. It
                // therefore relies on its own visible and active conditions and on the parent's
                // visibility. Otherwise, the stored flag is further gated by IsActive.
                if (SectionModel.IsRepeated && Rows.Count == 0)
                {
                    return IsVisibleSelf && IsActiveSelf && LayoutParent.IsVisible;
                }
                return m_IsVisible && this.IsActive;
            }
        }

        private bool IsVisibleSelfAndChildren()
        {
            if (IsVisibleSelf)
            {
                foreach (var row in Rows)
                {
                    foreach (var node in row.Children)
                    {
                        if (node.IsVisibleDesired) return true;
                    }
                }
            }
            return false;
        }
        public bool IsVisibleDesired { get { return IsVisibleSelfAndChildren(); } }
        /// <summary>
        /// The own visible condition counts only while the section is active. This is how activity
        /// gates visibility throughout the class.
        /// </summary>
        public bool IsVisibleSelf { get { return m_IsVisibleSelf && IsActive; } }

        public bool IsEditable
        {
            get
            {
                // The same empty-repeat rule as IsVisible. Here the own editable and visible
                // conditions and the parent's editability decide.
                if (SectionModel.IsRepeated && Rows.Count == 0)
                {
                    return IsEditableSelf && IsVisibleSelf && LayoutParent.IsEditable;
                }
                return m_IsEditable && this.IsVisible;
            }
        }
        private bool IsEditableSelfAndChildren()
        {
            if (IsEditableSelf)
            {
                foreach (var row in Rows)
                {
                    foreach (var node in row.Children)
                    {
                        if (node.IsEditableDesired) return true;
                    }
                }
            }
            return false;
        }
        public bool IsEditableDesired { get { return IsEditableSelfAndChildren(); } }
        /// <summary>
        /// The own editable condition counts only while the section is visible.
        /// </summary>
        public bool IsEditableSelf { get { return m_IsEditableSelf && IsVisible; } }

        #region IContainer Implementation

        /// <summary>
        /// Processes the active change from a child node
        /// </summary>
        /// <param name="isChildActive">Whether the child is active</param>
        /// <returns>True if the value was set</returns>
        public bool TunnelActiveChanged(bool isChildActive)
        {
            // Called by a child when its active state wants to change. A child going false clears
            // desire only if no child in any row still wants to be active, and losing active
            // desire also clears visible and editable desire. A child going true marks desire at
            // once.
            if (!isChildActive)
            {
                var desired = false;
                foreach (var row in Rows)
                {
                    foreach (var node in row.Children)
                    {
                        // only require one child to continue being active, check if we haven't explicitly said we are false
                        desired = node.IsActiveDesired;
                        if (desired) break;
                    }
                    if (desired) break;
                }

                if (!desired)
                {
                    m_HasActiveDesiredChildren = false;
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }
            else
            {
                m_HasActiveDesiredChildren = true;
            }

            // If the section should now be active but is not, it asks its own parent, returns that
            // answer, and on acceptance tries visibility and editability too. If no child wants
            // activity but the section is active, it deactivates fully and returns true. A child
            // asking for activity while the section stays inactive gets false. Anything else is
            // accepted.
            if (m_HasActiveDesiredChildren && IsActiveSelf && !m_IsActive)
            {
                if (LayoutParent.TunnelActiveChanged(true))
                {
                    m_IsActive = true;
                    if (IsVisibleSelf && !m_IsVisible && m_HasVisibleDesiredChildren)
                    {
                        if (LayoutParent.TunnelVisibleChanged(true))
                        {
                            m_IsVisible = true;
                            OnPropertyChanged("IsVisible");

                            if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                            {
                                if (LayoutParent.TunnelEditableChanged(true))
                                {
                                    m_IsEditable = true;
                                    OnPropertyChanged("IsEditable");
                                    OnPropertyChanged("IsRepeatUnlocked");
                                    OnPropertyChanged("CanModifyRepeat");
                                }
                            }
                        }
                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else if (!m_HasActiveDesiredChildren && m_IsActive)
            {
                // The parent is told about active, visible and editable in turn, and its answers
                // are ignored.
                LayoutParent.TunnelActiveChanged(false);
                m_IsActive = false;
                LayoutParent.TunnelVisibleChanged(false);
                m_IsVisible = false;
                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;

                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");
                return true;
            }
            else if (isChildActive && !m_IsActive)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Processes the active change from a parent node
        /// </summary>
        /// <param name="isParentActive">Whether the parent is active</param>
        public void BubbleActiveChanged(bool isParentActive)
        {
            // Called by LayoutParent. When the parent loses activity, all three effective flags
            // are cleared and pushed down to the children, whatever the own conditions say. When
            // it gains activity, the section becomes active without asking the parent, but only if
            // its own condition holds and a child wants it. It then tries visibility and
            // editability through the parent.
            if (!isParentActive && m_IsActive)
            {
                m_IsActive = false;
                DoBubbleActive(false);
                m_IsVisible = false;
                OnPropertyChanged("IsVisible");
                DoBubbleVisible(false);

                m_IsEditable = false;

                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");

                DoBubbleEditable(false);
            }
            else if (isParentActive && IsActiveSelf && m_HasActiveDesiredChildren)
            {
                m_IsActive = true;
                DoBubbleActive(true);
                if (IsVisibleSelf && m_HasVisibleDesiredChildren)
                {
                    if (LayoutParent.TunnelVisibleChanged(true))
                    {
                        m_IsVisible = true;
                        OnPropertyChanged("IsVisible");
                        DoBubbleVisible(true);
                        if (IsEditableSelf && m_HasEditableDesiredChildren)
                        {
                            if (LayoutParent.TunnelEditableChanged(true))
                            {
                                m_IsEditable = true;
                                OnPropertyChanged("IsEditable");
                                OnPropertyChanged("IsRepeatUnlocked");
                                OnPropertyChanged("CanModifyRepeat");
                                DoBubbleEditable(true);
                            }
                        }
                    }
                }
            }
        }

        private void DoBubbleActive(bool active)
        {
            // Passes the new state to every child of every row.
            foreach (var row in Rows)
            {
                foreach (var child in row.Children)
                {
                    child.BubbleActiveChanged(active);
                }
            }
        }

        /// <summary>
        /// Processes the IsVisible change from a child node
        /// </summary>
        /// <param name="isChildVisible">Whether the child is visible</param>
        /// <returns>True if the value was set</returns>
        public bool TunnelVisibleChanged(bool isChildVisible)
        {
            // Same structure as TunnelActiveChanged, applied to visibility. Losing visible desire
            // also clears editable desire but leaves active desire alone.
            if (!isChildVisible)
            {
                var desired = false;
                foreach (RepeatRow row in Rows)
                {
                    foreach (var node in row.Children)
                    {
                        // only require one child to continue being visible, check if we haven't explicitly said we are false
                        desired = node.IsVisibleDesired;
                        if (desired) break;
                    }
                    if (desired) break;
                }

                if (!desired)
                {
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }
            else
            {
                m_HasVisibleDesiredChildren = true;
            }

            // If the section should now be visible but is not, the parent is asked and its answer
            // returned; on acceptance, editability is tried too. If no child wants visibility but
            // the section is visible, it hides and drops editability, telling the parent. A child
            // asking to be shown while the section stays hidden gets false.
            if (m_HasVisibleDesiredChildren && IsVisibleSelf && !m_IsVisible)
            {
                if (LayoutParent.TunnelVisibleChanged(true))
                {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");
                    if (m_HasEditableDesiredChildren && IsEditableSelf && !m_IsEditable)
                    {
                        if (LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;
                            OnPropertyChanged("IsEditable");
                            OnPropertyChanged("IsRepeatUnlocked");
                            OnPropertyChanged("CanModifyRepeat");
                        }
                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else if (!m_HasVisibleDesiredChildren && m_IsVisible)
            {
                LayoutParent.TunnelVisibleChanged(false);
                m_IsVisible = false;
                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;

                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");
                return true;
            }
            else if (isChildVisible && !m_IsVisible)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Processes the IsVisible change from a parent node
        /// </summary>
        /// <param name="isParentVisible">Whether the parent is visible</param>
        public void BubbleVisibleChanged(bool isParentVisible)
        {
            // When the parent is hidden, the section hides and drops editability, then pushes both
            // down. When the parent is shown, the section shows itself without asking, if its own
            // condition and child desire allow, then tries editability through the parent.
            if (!isParentVisible && m_IsVisible)
            {
                m_IsVisible = false;
                OnPropertyChanged("IsVisible");
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");
                DoBubbleVisible(false);
                DoBubbleEditable(false);
            }
            else if (isParentVisible && IsVisibleSelf && m_HasVisibleDesiredChildren)
            {
                m_IsVisible = true;
                OnPropertyChanged("IsVisible");
                DoBubbleVisible(true);
                if (IsEditableSelf && m_HasEditableDesiredChildren)
                {
                    if (LayoutParent.TunnelEditableChanged(true))
                    {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
                        OnPropertyChanged("IsRepeatUnlocked");
                        OnPropertyChanged("CanModifyRepeat");
                        DoBubbleEditable(true);
                    }
                }
            }
        }

        private void DoBubbleVisible(bool visible)
        {
            foreach (var row in Rows)
            {
                foreach (var child in row.Children)
                {
                    child.BubbleVisibleChanged(visible);
                }
            }
        }

        /// <summary>
        /// Processes the editable change from a child node
        /// </summary>
        /// <param name="isChildEditable">Whether the child is editable</param>
        /// <returns>True if the value was set</returns>
        public bool TunnelEditableChanged(bool isChildEditable)
        {
            // Editable-only version of the Tunnel scheme. Clearing desire touches only the
            // editable flag.
            if (!isChildEditable)
            {
                var desired = false;
                foreach (var row in Rows)
                {
                    foreach (var node in row.Children)
                    {
                        // only require one child to continue being editable, check if we haven't explicitly said we are false
                        desired = node.IsEditableDesired;
                        if (desired) break;
                    }
                    if (desired) break;
                }

                if (!desired)
                {
                    m_HasEditableDesiredChildren = false;
                }
            }
            else
            {
                m_HasEditableDesiredChildren = true;
            }

            // Needs editable desire, the own editable condition and the parent's acceptance to
            // turn on. If no child wants editability any more, editability is dropped and true is
            // returned.
            if (m_HasEditableDesiredChildren && IsEditableSelf && !m_IsEditable)
            {
                if (LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
                    OnPropertyChanged("IsRepeatUnlocked");
                    OnPropertyChanged("CanModifyRepeat");
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else if (!m_HasEditableDesiredChildren && m_IsEditable)
            {
                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;

                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");
                return true;
            }
            else if (isChildEditable && !m_IsEditable)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Processes the editable change from a parent node
        /// </summary>
        /// <param name="isParentEditable">Whether the parent is editable</param>
        public void BubbleEditableChanged(bool isParentEditable)
        {
            // When the parent loses editability, the section and its children follow. When the
            // parent gains it, the section becomes editable without asking if its own condition
            // and child desire allow.
            if (!isParentEditable && m_IsEditable)
            {
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");
                DoBubbleEditable(false);
            }
            else if (isParentEditable && IsEditableSelf && m_HasEditableDesiredChildren)
            {
                m_IsEditable = true;
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                OnPropertyChanged("CanModifyRepeat");
                DoBubbleEditable(true);
            }
        }

        private void DoBubbleEditable(bool visible)
        {
            // Passes the new editable state to every child of every row.
            foreach (var row in Rows)
            {
                foreach (var child in row.Children)
                {
                    child.BubbleEditableChanged(visible);
                }
            }
        }

        #endregion
        public bool IsRepeatUnlocked
        {
            get
            {
                // Rows can be changed only when the repeat condition holds, the section is
                // editable and the model marks the repeat as editable-driven.
                return m_IsRepeatUnlocked && IsEditable && SectionModel.IsEditableDrivenRepeat;
            }
        }

        public bool HasValidationErrors()
        {
            // Stops at the first child that reports errors. Row-count limits are checked only by
            // Validate, not here.
            foreach (var row in Rows)
            {
                foreach (var node in row.Children)
                {
                    if (node.HasValidationErrors()) return true;
                }
            }

            return false;
        }

        public XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData)
        {
            // A repeated section writes one repeat element whose c attribute is the row count,
            // with one qs element per row. Example: 2 rows, the second a data row with DataIndex 4
            // and DataValue "x", give c="2", then qs i="0" and qs i="1" with dataIndex="4" and
            // dv="x", each holding its children's elements.
            if (SectionModel.IsRepeated)
            {
                var repeatNode = new XElement("repeat");
                repeatNode.Add(new XAttribute("c", Rows.Count.ToString()));
                repeatNode.Add(new XAttribute("guid", SectionGuid.ToString()));
                foreach (RepeatRow row in Rows)
                {
                    var allChildNodes = new List<XElement>();
                    foreach (var node in row.Children)
                    {
                        allChildNodes.AddRange(node.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData));
                    }

                    var repeatInstance = new XElement("qs");
                    // The index is the row's position in its own RepeatRows collection, not a loop
                    // counter.
                    repeatInstance.Add(new XAttribute("i", row.RepeatRows.IndexOf(row).ToString()));
                    repeatInstance.Add(new XAttribute("guid", row.InstanceId.ToString()));
                    if (row.IsDataRow)
                    {
                        repeatInstance.Add(new XAttribute("dataIndex", row.DataIndex.ToString()));
                        if (row.DataValue != null)
                        {
                            repeatInstance.Add(new XAttribute("dv", row.DataValue.ToString()));
                        }
                    }

                    foreach (var child in allChildNodes) repeatInstance.Add(child);

                    repeatNode.Add(repeatInstance);
                }

                return new XElement[] { repeatNode };
            }
            else
            {
                // A non-repeated section adds no wrapper element. Its children's elements are
                // returned directly, in column order.
                var allChildNodes = new List<XElement>();
                foreach (var node in Rows[0].Children)
                {
                    allChildNodes.AddRange(node.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData));
                }

                return allChildNodes.ToArray();
            }
        }

        protected void OnPropertyChanged(string name)
        {
            // The delegate is copied to a local before the null check, so the call uses the same
            // delegate that was checked.
            PropertyChangedEventHandler handler = m_PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }

        public Page FindPage()
        {
            // Asks LayoutParent, so LayoutParent must be set.
            return LayoutParent.FindPage();
        }

        /// <summary>
        /// Read-only list and enumerator in one struct that shows every row's children as a single
        /// sequence, row by row, and throws NotSupportedException from each member that would
        /// change or search it. Because it is a struct, GetEnumerator boxes a copy of its current
        /// state. The view itself is never advanced, so each enumeration begins before the first
        /// item.
        /// </summary>
        struct RowChildrenEnumerable : IList<ILayoutNode>, IEnumerator<ILayoutNode>
        {
            private int m_Count;
            private RepeatRows m_Rows;

            private int m_CurrentRowIndex;
            private int m_CurrentChildIndex;

            public RowChildrenEnumerable(RepeatRows rows, int count)
            {
                m_Count = count;
                m_Rows = rows;
                // Both positions start at -1, so the first MoveNext lands on the first child of
                // the first row.
                m_CurrentRowIndex = -1;
                m_CurrentChildIndex = -1;
            }

            public ILayoutNode this[int index]
            {
                get
                {
                    // Walks the rows, subtracting each row's child count until the index falls
                    // inside one. Example: rows of 2 and 2 children with index 3 skip the first
                    // row (3 becomes 1) and return the second row's child at 1. An index beyond
                    // all rows throws IndexOutOfRangeException.
                    int rowCount = m_Rows.Count;
                    for (int rowIndex = 0; rowIndex < rowCount; rowIndex++)
                    {
                        var row = m_Rows[rowIndex];
                        int childCount = row.Children.Count;
                        if (index < childCount) return row.Children[index];
                        index -= childCount;
                    }

                    throw new IndexOutOfRangeException();
                }

                set
                {
                    throw new NotSupportedException();
                }
            }

            public int Count
            {
                get
                {
                    return m_Count;
                }
            }

            public ILayoutNode Current
            {
                get
                {
                    return m_Rows[m_CurrentRowIndex].Children[m_CurrentChildIndex];
                }
            }

            public bool IsReadOnly
            {
                get
                {
                    return true;
                }
            }

            object IEnumerator.Current
            {
                get
                {
                    return m_Rows[m_CurrentRowIndex].Children[m_CurrentChildIndex];
                }
            }

            public void Add(ILayoutNode item)
            {
                throw new NotSupportedException();
            }

            public void Clear()
            {
                throw new NotSupportedException();
            }

            public bool Contains(ILayoutNode item)
            {
                throw new NotSupportedException();
            }

            public void CopyTo(ILayoutNode[] array, int arrayIndex)
            {
                throw new NotSupportedException();
            }

            public void Dispose()
            {
            }

            public IEnumerator<ILayoutNode> GetEnumerator()
            {
                return this;
            }

            public int IndexOf(ILayoutNode item)
            {
                throw new NotSupportedException();
            }

            public void Insert(int index, ILayoutNode item)
            {
                throw new NotSupportedException();
            }

            public bool MoveNext()
            {
                // Moves to the next child and, when the current row runs out, to index 0 of the
                // next row. Example: rows with 2 and 1 children yield (0,0), (0,1) and (1,0), then
                // false. With no rows, it returns false at once.
                if (m_CurrentRowIndex == -1)
                {
                    if (m_Rows.Count == 0) return false;
                    m_CurrentRowIndex = 0;
                }

                m_CurrentChildIndex++;
                if (m_CurrentChildIndex >= m_Rows[m_CurrentRowIndex].Children.Count)
                {
                    m_CurrentRowIndex++;
                    m_CurrentChildIndex = 0;
                    if (m_CurrentRowIndex >= m_Rows.Count) return false;
                }
                return true;
            }

            public bool Remove(ILayoutNode item)
            {
                throw new NotSupportedException();
            }

            public void RemoveAt(int index)
            {
                throw new NotSupportedException();
            }

            public void Reset()
            {
                // Returns to the starting position, so the next MoveNext begins at the first child
                // again.
                m_CurrentRowIndex = -1;
                m_CurrentChildIndex = -1;
            }

            IEnumerator IEnumerable.GetEnumerator()
            {
                return this;
            }
        }

        public ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            // The copy gets LayoutParent and is handed to addFunction before CloneInit fills it.
            // It receives this section's current flags, conditions and rows, so it mirrors this
            // section's state.
            var clone = new Section();
            clone.LayoutParent = layoutParent;
            addFunction(clone);
            clone.CloneInit(SectionModel, layoutRepeatParent, m_IsActive, m_IsActiveSelf, m_IsVisible, m_IsVisibleSelf, m_IsEditable, m_IsEditableSelf, m_IsRepeatUnlocked, m_HasActiveDesiredChildren, m_HasVisibleDesiredChildren, m_HasEditableDesiredChildren, wizardFragment, m_ActiveConditions, m_VisibleConditions, m_EditableConditions, m_RepeatConditions, this.Rows);

            return clone;
        }

        public string LastValidationMessage
        {
            get
            {
                return m_LastValidationError;
            }
            set
            {
                // Notifies only when the value actually changes.
                if (m_LastValidationError != value)
                {
                    m_LastValidationError = value;
                    OnPropertyChanged("LastValidationMessage");
                }
            }
        }

        internal Message NewError(string message)
        {
            // The section title is appended as " (s: Title)". The message starts at Error level
            // and is set to Warning when the wizard model's EnforceValidation is true.
            var msg = new Message(message + " (s: " + SectionModel.Title + ")", MessageLevel.Error, "ValidationMessage");
            if (WizardFragment.WizardSession.WizardModel.EnforceValidation)
            {
                msg.Severity = MessageLevel.Warning;
            }

            return msg;
        }

        public int CurrentIndexOfParent(Guid parentGuid)
        {
            // When the GUID is this section's, it returns the position of the current row, or 0
            // when no row is current. Otherwise the question goes to the enclosing repeat's node,
            // and it returns -1 at top level. Example: during RepeatSourceForEach on the third
            // row, asking with this section's GUID returns 2.
            if (SectionGuid == parentGuid)
            {
                if (RepeatSourceCurrentRow == null)
                {
                    return 0;
                }

                return Rows.IndexOf(RepeatSourceCurrentRow);
            }

            if (LayoutRepeatParent == null) return -1;

            return LayoutRepeatParent.RepeatRows.AssociatedQANode.CurrentIndexOfParent(parentGuid);
        }

        public int MaximumRepeats
        {
            get
            {
                // Parsed on every read: first as a literal integer, then after answer references
                // are replaced, and 0 when neither works. Example: "5" gives 5, an expression that
                // evaluates to "12" gives 12, and anything still not a number gives 0, which
                // Validate treats as no maximum.
                int maxRepeats;
                if (Int32.TryParse(SectionModel.MaximumRepeats, out maxRepeats)) return maxRepeats;

                if (Int32.TryParse(AnswerExpressionBuilder.EvaluateValidReferences(SectionModel.MaximumRepeats, WizardFragment, LayoutRepeatParent), out maxRepeats)) return maxRepeats;

                return 0;
            }
        }

        public int MinimumRepeats
        {
            get
            {
                // Parsed the same way. A result of 0 means Validate enforces no minimum and
                // SetDefaults creates no extra rows.
                int minRepeats;
                if (Int32.TryParse(SectionModel.MinimumRepeats, out minRepeats)) return minRepeats;

                if (Int32.TryParse(AnswerExpressionBuilder.EvaluateValidReferences(SectionModel.MinimumRepeats, WizardFragment, LayoutRepeatParent), out minRepeats)) return minRepeats;

                return 0;
            }
        }

        public bool HasColumnHeadings
        {
            get
            {
                // True as soon as any design column has a non-empty title.
                foreach (var column in SectionModel.Children)
                {
                    if (!String.IsNullOrEmpty(((Design.Column)column).Title)) return true;
                }
                return false;
            }
        }

        public Guid CurrentRowInstanceId
        {
            get
            {
                // Valid only while RepeatSourceCurrentRow is set, as inside RepeatSourceForEach.
                // Otherwise it throws NullReferenceException.
                return RepeatSourceCurrentRow.InstanceId;
            }
        }

        public void Cleanup()
        {
            // Releases the rows through Rows.Cleanup and then drops every PropertyChanged
            // subscriber.
            Rows.Cleanup();

            m_PropertyChanged = null;
        }
    }
}
