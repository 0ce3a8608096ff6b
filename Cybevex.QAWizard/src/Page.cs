/*
 * Runtime form of a wizard page: it wraps a Design.Page model and keeps one or more repeat rows of
 * child layout nodes built from that model. It tracks whether the page is active, visible and
 * editable. Each of the three states combines the page's own condition result, whether any child
 * still wants that state, and the parent's consent. Changes travel up through the Tunnel methods
 * and down through the Bubble methods, and flags that change are announced through
 * PropertyChanged. SetDefaults must run after construction or cloning to bind conditions, create
 * minimum repeats, compute the first states and wire name and repeat-count expressions. The page
 * also validates its children, serialises answers to XML, and searches its tree for questions and
 * repeat sources on the caller's repeat path.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

using Cybevex.Model;

using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Extensions;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// As an IContainer and ILayoutNode the page sits in the same tree as sections and questions,
    /// and as an IRepeatSource it can itself repeat, with one PageRepeatRow per instance in Rows.
    /// </summary>
    [Serializable()]
    public class Page : IContainer, ILayoutNode, IRepeatSource, INotifyPropertyChanged
    {
        /// <summary>
        /// Effective active flag, changed only by the state methods after the parent agreed through
        /// TunnelActiveChanged or pushed a change through BubbleActiveChanged; m_IsActiveSelf holds
        /// only the result of the page's own active condition, which counts as true when there is
        /// none.
        /// </summary>
        protected bool m_IsActive;
        protected bool m_IsActiveSelf;

        /// <summary>
        /// Same pairing for visibility; IsVisible and IsVisibleSelf also require the page to be
        /// active, so a raw true here does not by itself make the page visible.
        /// </summary>
        protected bool m_IsVisible;
        protected bool m_IsVisibleSelf;

        /// <summary>
        /// Same pairing for editability; IsEditable also requires IsVisible, and IsEditableSelf
        /// also requires the session not to be read-only.
        /// </summary>
        protected bool m_IsEditable;
        protected bool m_IsEditableSelf;

        /// <summary>
        /// Whether at least one child in any row still wants to be active, visible or editable. A
        /// flag becomes true when a child tunnels up a true change. It is cleared only when a scan
        /// of every row finds no child still wanting that state. Clearing the active flag also
        /// clears the other two, and clearing the visible flag also clears the editable one.
        /// </summary>
        protected bool m_HasActiveDesiredChildren;
        protected bool m_HasVisibleDesiredChildren;
        protected bool m_HasEditableDesiredChildren;

        /// <summary>
        /// Result of the repeat condition, true when there is none; IsRepeatUnlocked also needs the
        /// page to be editable and the model to be an editable-driven repeat.
        /// </summary>
        private bool m_IsRepeatUnlocked;

        /// <summary>
        /// Runtime conditions built from the model, each given a callback that reruns the matching
        /// Set method; null when the model defines no such condition, which the Set methods treat
        /// as satisfied.
        /// </summary>
        private Condition m_ActiveConditions;
        private Condition m_VisibleConditions;
        private Condition m_EditableConditions;
        private Condition m_RepeatConditions;

        /// <summary>
        /// Backing store for LastValidationMessage.
        /// </summary>
        private string m_LastValidationError;
        /// <summary>
        /// Cached validation outcome; null means not yet validated, so IsValid runs Validate on
        /// first read and again after ClearValidation.
        /// </summary>
        private bool? m_IsValid;

        /// <summary>
        /// Row that RepeatSourceForEach is currently visiting, or null outside such a loop; while
        /// set, Children and the model-based lookups see only this row.
        /// </summary>
        public RepeatRow RepeatSourceCurrentRow { get; set; }
        /// <summary>
        /// Design model this instance is built from; PageGuid, the repeat-source properties and the
        /// min/max expressions all read through it, so it must be set before they are used.
        /// </summary>
        public Design.Page PageModel { get; set; }
        /// <summary>
        /// Row of an enclosing repeat that this page instance belongs to; it is the repeat path
        /// used when evaluating name and min/max expressions and when cloning conditions.
        /// </summary>
        public RepeatRow LayoutRepeatParent { get; set; }
        /// <summary>
        /// One PageRepeatRow per page instance; a non-repeated page is built with a single row and
        /// its defaults and serialisation use index 0.
        /// </summary>
        public RepeatRows Rows { get; set; }

        public Guid PageGuid
        {
            get
            {
                return PageModel.PageGuid;
            }
        }

        /// <summary>
        /// Container that receives this page's Tunnel calls; when null, SetActive, SetVisible,
        /// SetEditable and the Tunnel methods accept a change without asking anyone.
        /// </summary>
        public IContainer LayoutParent { get; set; }
        public bool HasValidated { get; set; }

        /// <summary>
        /// Rows exposed to repeat-source iteration. Under the 2014 compatibility level an inactive
        /// page yields a fresh RepeatRows with no rows added, so RepeatSourceForEach runs zero
        /// times. Otherwise every row is returned whatever the active state.
        /// </summary>
        public RepeatRows ActiveRows
        {
            get
            {
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                {
                    return new RepeatRows(this);
                }

                return Rows;
            }
        }

        private event PropertyChangedEventHandler m_PropertyChanged;
        /// <summary>
        /// A handler already in the invocation list is not added again, so a subscriber wired twice
        /// is still called once per change; removal follows normal delegate rules.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                {
                    m_PropertyChanged += value;
                }
            }
            remove
            {
                m_PropertyChanged -= value;
            }
        }

        /// <summary>
        /// Layout identity is the model's page GUID; setting it writes to the Design.Page, which
        /// clones share with this instance through the same model reference.
        /// </summary>
        Guid ILayoutNode.ObjectId
        {
            get
            {
                return PageModel.PageGuid;
            }

            set
            {
                PageModel.PageGuid = value;
            }
        }

        public IRepeatSource ParentRepeatSource { get; set; }

        /// <summary>
        /// Repeat-source details come straight from the model; the source type also decides in the
        /// constructor whether the first row is marked as a data row.
        /// </summary>
        public RepeatSourceType RepeatSourceType
        {
            get
            {
                return PageModel.RepeatSourceType;
            }
        }

        public Guid RepeatSourceGuid
        {
            get
            {
                return PageModel.RepeatSourceGuid;
            }
        }

        public Guid RepeatSourceAttributeGuid
        {
            get
            {
                return PageModel.RepeatSourceAttributeGuid;
            }
        }

        public string NameFormatted
        {
            get
            {
                // Page name with its answer references resolved on this page's repeat path;
                // WireReferences arranges a NameFormatted notification when a referenced answer
                // changes.
                return AnswerExpressionBuilder.EvaluateValidReferences(PageModel.Name, WizardFragment, LayoutRepeatParent, false);
            }
        }

        /// <summary>
        /// Parameterless constructor used by Clone; Rows, PageModel and the conditions stay unset
        /// until CloneInit runs.
        /// </summary>
        public Page()
        {
        }

        /// <summary>
        /// Builds a fresh instance from the model with exactly one row, marked as a data row when
        /// the model has any repeat source type other than None. Conditions are created here but
        /// are not bound to this page's tree until SetDefaults calls SetParents on them.
        /// </summary>
        public Page(Design.Page pageModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent)
        {
            this.PageModel = pageModel;
            this.WizardFragment = wizardFragment;
            this.LayoutRepeatParent = layoutRepeatParent;
            Rows = new RepeatRows(this);

            // If no repeats, just create one row immediately
            if (pageModel.RepeatSourceType == RepeatSourceType.None)
            {
                Rows.Add(new PageRepeatRow(pageModel.Children.Count));
            }
            else
            {
                Rows.Add(new PageRepeatRow(pageModel.Children.Count) { IsDataRow = true });
            }

            if (pageModel.ActiveConditions != null)
            {
                // The callback passed here is how this condition reaches SetActive; the visible,
                // editable and repeat conditions below follow the same pattern with their own Set
                // methods.
                m_ActiveConditions = new Condition(pageModel.ActiveConditions, null, new System.Action(ActiveConditionChanged));
            }

            if (pageModel.VisibleConditions != null)
            {
                m_VisibleConditions = new Condition(pageModel.VisibleConditions, null, new System.Action(VisibleConditionChanged));
            }

            if (pageModel.EditableConditions != null)
            {
                m_EditableConditions = new Condition(pageModel.EditableConditions, null, new System.Action(EditableConditionChanged));
            }

            if (pageModel.RepeatConditions != null)
            {
                m_RepeatConditions = new Condition(pageModel.RepeatConditions, null, new System.Action(RepeatConditionChanged));
            }


            // Only one row exists at this point, so this loop builds a single set of children.
            foreach (var newRow in Rows)
            {
                // For a repeated page the row itself becomes the repeat parent of its children, so
                // each child's repeat path includes this page instance; a non-repeated page passes
                // on the repeat parent it was given.
                if (this.PageModel.IsRepeated)
                {
                    layoutRepeatParent = newRow;
                }

                // Need to keep a reference to each child element for
                // easy modification
                foreach (var childModel in pageModel.Children)
                {
                    // Each child is created against this row's repeat parent, and the explicit
                    // assignment below stores that parent on the node as well.
                    ILayoutNode newNode = LayoutNodeFactory.Create(childModel, WizardFragment, layoutRepeatParent, this);
                    newNode.LayoutRepeatParent = layoutRepeatParent;
                    newRow.Children.Add(newNode);
                }
            }
        }

        /// <summary>
        /// Clone initialiser for cloning in GetNextPages
        /// </summary>
        /// <param name="pageModel"></param>
        /// <param name="isActive"></param>
        /// <param name="isActiveSelf"></param>
        /// <param name="isVisible"></param>
        /// <param name="isVisibleSelf"></param>
        /// <param name="isEditable"></param>
        /// <param name="isEditableSelf"></param>
        /// <param name="hasActiveDesiredChildren"></param>
        /// <param name="hasVisibleDesiredChildren"></param>
        /// <param name="hasEditableDesiredChildren"></param>
        /// <param name="wizardFragment"></param>
        internal void CloneInit(Design.Page pageModel, RepeatRow layoutRepeatParent, bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf, bool isEditable, bool isEditableSelf, bool isRepeatUnlocked, bool hasActiveDesiredChildren, bool hasVisibleDesiredChildren, bool hasEditableDesiredChildren, WizardFragment wizardFragment, Condition activeConditions, Condition visibleConditions, Condition editableConditions, Condition repeatConditions, RepeatRows rows)
        {
            // The effective, self and desired-children flags are copied as they stood on the
            // source, so the clone starts in the same state without running any condition or
            // tunnel logic.
            this.PageModel = pageModel;
            this.LayoutRepeatParent = layoutRepeatParent;

            this.m_IsActive = isActive;
            this.m_IsActiveSelf = isActiveSelf;

            this.m_IsVisible = isVisible;
            this.m_IsVisibleSelf = isVisibleSelf;

            this.m_IsEditable = isEditable;
            this.m_IsEditableSelf = isEditableSelf;

            this.m_IsRepeatUnlocked = isRepeatUnlocked;

            this.m_HasActiveDesiredChildren = hasActiveDesiredChildren;
            this.m_HasVisibleDesiredChildren = hasVisibleDesiredChildren;
            this.m_HasEditableDesiredChildren = hasEditableDesiredChildren;

            this.WizardFragment = wizardFragment;

            // Rows starts empty and is refilled below from the source rows; the source RepeatRows
            // object itself is not reused.
            Rows = new RepeatRows(this);

            if (activeConditions != null)
            {
                // Each condition is cloned against the new repeat parent and bound to this
                // instance's callbacks, so its changes rerun this page's Set methods.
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

            // A repeated page inside an enclosing repeat row registers its rows with that row
            // before any of them are filled.
            if (pageModel.IsRepeated && layoutRepeatParent != null)
            {
                layoutRepeatParent.AddChildRepeat(Rows);
            }

            // Each source row becomes a new PageRepeatRow keeping the data-row flag, data index
            // and data value; its children are then cloned with that new row as their repeat
            // parent when the page repeats.
            foreach (RepeatRow row in rows)
            {
                PageRepeatRow newRow = new PageRepeatRow(row.Children.Count);
                newRow.IsDataRow = row.IsDataRow;
                newRow.DataIndex = row.DataIndex;
                newRow.DataValue = row.DataValue;

                Rows.Add(newRow);

                if (this.PageModel.IsRepeated)
                {
                    layoutRepeatParent = newRow;
                }

                for (var childIndex = 0; childIndex < row.Children.Count; childIndex++)
                {
                    // Each cloned node reaches the callback, which appends it, so the new row's
                    // children are added in the order this loop visits the source children.
                    row.Children[childIndex].Clone(wizardFragment, this, layoutRepeatParent, (newNode) =>
                    {
                        newRow.Children.Add(newNode);
                    });
                }
            }
        }

        public WizardFragment WizardFragment { get; set; }

        /// <summary>
        /// Checks the row count of a repeated page against MinimumRepeats and MaximumRepeats; a
        /// non-repeated page passes. On failure it adds an error to the session, stores the text as
        /// LastValidationMessage and returns false. Example: minimum 2 with one row fails on the
        /// minimum; a maximum of 0 sets no upper limit, so 10 rows pass once the minimum is met.
        /// The minimum is tested first, so when both limits are broken only its message appears.
        /// </summary>
        public bool IsMinMaxRepeatValid()
        {
            if (PageModel.IsRepeated)
            {
                int min = MinimumRepeats;

                if (Rows.Count < min)
                {
                    string msg = string.Format(Resources.Strings.MinimumPagesRequired, min);
                    WizardFragment.WizardSession.AddMessage(NewError(msg));
                    this.LastValidationMessage = msg;
                    return false;
                }

                int max = MaximumRepeats;
                if (max > 0 && Rows.Count > max)
                {
                    string msg = string.Format(Resources.Strings.MaximumPagesExceeded, max);
                    WizardFragment.WizardSession.AddMessage(NewError(msg));
                    this.LastValidationMessage = msg;
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Reads the cached result, running the parameterless Validate, which selects tabs, only
        /// when nothing is cached.
        /// </summary>
        public bool IsValid
        {
            get
            {
                if (!m_IsValid.HasValue)
                {
                    Validate();
                }

                return m_IsValid.Value;
            }
        }

        /// <summary>
        /// Drops the cached result so the next IsValid read validates again.
        /// </summary>
        public void ClearValidation()
        {
            m_IsValid = new bool?();
        }

        /// <summary>
        /// Validate data embedded in question definitions.
        /// </summary>
        /// <returns>If the page validation passes.</returns>
        public bool Validate(int repeatIndex, bool isNextPage = false, bool clearMessage = true)
        {
            // For a repeated page only the children of Rows[repeatIndex] are checked, each asked
            // to select its tab, and every child is visited even after one fails.
            if (this.PageModel.IsRepeated)
            {
                m_IsValid = true;
                foreach (ILayoutNode child in Rows[repeatIndex].Children)
                {
                    if (!child.Validate(true))
                    {
                        m_IsValid = false;
                    }
                }

                // Row success clears the page message unless clearMessage is false. The
                // repeat-count limits are checked only when moving to the next page from the last
                // row of a visible page. Example: with three rows, validating row 2 with
                // isNextPage also runs IsMinMaxRepeatValid, while validating row 0 does not.
                if (m_IsValid.Value)
                {
                    if (clearMessage)
                    {
                        this.LastValidationMessage = "";
                    }

                    if (isNextPage && repeatIndex == Rows.Count - 1 && IsVisible)
                    {
                        m_IsValid = IsMinMaxRepeatValid();
                    }
                }

                return m_IsValid.Value;
            }

            // A non-repeated page falls through to the whole-page check, which ignores
            // repeatIndex, isNextPage and clearMessage.
            return Validate();
        }

        /// <summary>
        /// Validate data embedded in question definitions.
        /// </summary>
        /// <returns>If the page validation passes.</returns>
        public bool Validate(bool selectTab = true)
        {
            // Every child is validated even after one fails, so each can record its own error.
            // Children depends on RepeatSourceCurrentRow, so inside a repeat-source loop only the
            // current row is checked. The repeat limits are tested only when all children pass and
            // the page is visible, so a hidden or inactive page never fails on its row count.
            m_IsValid = true;
            foreach (ILayoutNode child in this.Children)
            {
                if (!child.Validate(selectTab))
                {
                    m_IsValid = false;
                }
            }

            if (m_IsValid.Value && IsVisible)
            {
                m_IsValid = IsMinMaxRepeatValid();
            }

            return m_IsValid.Value;
        }


        /// <summary>
        /// Outside a repeat-source loop a single row's own list is returned directly, while several
        /// rows are flattened into a new list in row order, which is empty when there are no rows.
        /// During a loop only the current row's children are returned, so the state methods and
        /// Bubble helpers reach every row only when no loop is running.
        /// </summary>
        public IEnumerable<ILayoutNode> Children
        {
            get
            {
                if (RepeatSourceCurrentRow == null)
                {
                    if (Rows.Count == 1)
                    {
                        return Rows[0].Children;
                    }
                    List<ILayoutNode> nodes = new List<ILayoutNode>();
                    foreach (RepeatRow row in Rows)
                    {
                        nodes.AddRange(row.Children);
                    }
                    return nodes;
                }
                else
                {
                    return RepeatSourceCurrentRow.Children;
                }
            }
        }

        /// <summary>
        /// Re-evaluates the active condition and acts only when the desired state flips, that is
        /// the own condition together with some child wanting to be active. The parent is asked
        /// first, and if it refuses nothing else changes, though m_IsActiveSelf keeps the new
        /// result. On acceptance the new state is pushed to every child. Losing activity also turns
        /// visibility off, and then editability, telling parent and children each time. Gaining it
        /// re-tries visibility, and then editability, when they are wanted and not already on.
        /// </summary>
        void SetActive()
        {
            // Example: the condition goes from false to true while m_HasActiveDesiredChildren is
            // true, giving old false and new true, so the parent is asked; with no desired
            // children both are false and nothing happens.
            bool oldState = m_IsActiveSelf && m_HasActiveDesiredChildren;
            m_IsActiveSelf = (m_ActiveConditions == null || m_ActiveConditions.CheckCondition(false));
            bool newState = m_IsActiveSelf && m_HasActiveDesiredChildren;

            if (oldState != newState)
            {
                // Ask parent if we can update our state
                if (LayoutParent == null || LayoutParent.TunnelActiveChanged(newState))
                {
                    m_IsActive = newState;
                    foreach (var child in this.Children)
                    {
                        child.BubbleActiveChanged(newState);
                    }

                    if (!newState)
                    {
                        if (m_IsVisible)
                        {
                            if (LayoutParent != null)
                            {
                                LayoutParent.TunnelVisibleChanged(false);
                            }
                            m_IsVisible = false;
                            foreach (var child in this.Children)
                            {
                                child.BubbleVisibleChanged(false);
                            }
                            OnPropertyChanged("IsVisible");

                            if (m_IsEditable)
                            {
                                if (LayoutParent != null)
                                {
                                    LayoutParent.TunnelEditableChanged(false);
                                }
                                m_IsEditable = false;
                                foreach (var child in this.Children)
                                {
                                    child.BubbleEditableChanged(false);
                                }
                                OnPropertyChanged("IsEditable");
                                OnPropertyChanged("IsRepeatUnlocked");
                            }
                        }
                    }
                    else if (IsVisibleSelf && m_HasVisibleDesiredChildren && !m_IsVisible)
                    {
                        if (LayoutParent == null || LayoutParent.TunnelVisibleChanged(true))
                        {
                            m_IsVisible = true;
                            foreach (var child in this.Children)
                            {
                                child.BubbleVisibleChanged(true);
                            }
                            OnPropertyChanged("IsVisible");

                            if (IsEditableSelf && m_HasEditableDesiredChildren && !m_IsEditable)
                            {
                                if (LayoutParent == null || LayoutParent.TunnelEditableChanged(true))
                                {
                                    m_IsEditable = true;
                                    foreach (var child in this.Children)
                                    {
                                        child.BubbleEditableChanged(true);
                                    }
                                    OnPropertyChanged("IsEditable");
                                    OnPropertyChanged("IsRepeatUnlocked");
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same flip test for visibility. IsVisibleSelf already includes IsActive, so an inactive
        /// page computes false for both old and new and leaves visibility alone. Hiding also turns
        /// editability off, while showing re-tries editability.
        /// </summary>
        void SetVisible()
        {
            bool oldState = IsVisibleSelf && m_HasVisibleDesiredChildren;
            m_IsVisibleSelf = (m_VisibleConditions == null || m_VisibleConditions.CheckCondition(false));
            bool newState = IsVisibleSelf && m_HasVisibleDesiredChildren;

            if (oldState != newState)
            {
                // Ask parent if we can update our state
                if (LayoutParent == null || LayoutParent.TunnelVisibleChanged(newState))
                {
                    m_IsVisible = newState;
                    foreach (var child in this.Children)
                    {
                        child.BubbleVisibleChanged(newState);
                    }
                    OnPropertyChanged("IsVisible");

                    if (!newState)
                    {
                        if (m_IsEditable)
                        {
                            if (LayoutParent != null)
                            {
                                LayoutParent.TunnelEditableChanged(false);
                            }
                            m_IsEditable = false;
                            foreach (var child in this.Children)
                            {
                                child.BubbleEditableChanged(false);
                            }
                            OnPropertyChanged("IsEditable");
                            OnPropertyChanged("IsRepeatUnlocked");
                        }
                    }
                    else if (IsEditableSelf && m_HasEditableDesiredChildren && !m_IsEditable)
                    {
                        if (LayoutParent == null || LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;
                            foreach (var child in this.Children)
                            {
                                child.BubbleEditableChanged(true);
                            }
                            OnPropertyChanged("IsEditable");
                            OnPropertyChanged("IsRepeatUnlocked");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same flip test for editability. IsEditableSelf already requires the page to be visible
        /// and the session not read-only, so while hidden or read-only this only stores the
        /// condition result.
        /// </summary>
        void SetEditable()
        {
            bool oldState = IsEditableSelf && m_HasEditableDesiredChildren;
            m_IsEditableSelf = (m_EditableConditions == null || m_EditableConditions.CheckCondition(false));
            bool newState = IsEditableSelf && m_HasEditableDesiredChildren;

            if (oldState != newState)
            {
                // Ask parent if we can update our state
                if (LayoutParent == null || LayoutParent.TunnelEditableChanged(newState))
                {
                    m_IsEditable = newState;
                    foreach (var child in this.Children)
                    {
                        child.BubbleEditableChanged(newState);
                    }
                    OnPropertyChanged("IsEditable");
                    OnPropertyChanged("IsRepeatUnlocked");
                }
            }
        }

        /// <summary>
        /// Stores the repeat condition result and raises IsRepeatUnlocked only when it changes; no
        /// parent or child takes part.
        /// </summary>
        void SetRepeatConditions()
        {
            bool oldState = m_IsRepeatUnlocked;
            m_IsRepeatUnlocked = (m_RepeatConditions == null || m_RepeatConditions.CheckCondition(false));

            if (oldState != m_IsRepeatUnlocked)
            {
                OnPropertyChanged("IsRepeatUnlocked");
            }
        }

        /// <summary>
        /// Public entry that always goes on to default the children as well.
        /// </summary>
        public virtual void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            SetDefaults(currentPage, defaultInfo, true);
        }

        /// <summary>
        /// Prepares a constructed or cloned page for use. Missing minimum rows are added first,
        /// without their own defaults, so the row loop below covers them. Conditions are then bound
        /// to this page. The state methods run active, visible, editable, repeat, because
        /// visibility reads IsActive and editability reads IsVisible. References are wired next.
        /// Child answers are defaulted last, through RepeatRowHelper for a repeated page.
        /// </summary>
        internal void SetDefaults(Page currentPage, DefaultInfo defaultInfo, bool setChildren)
        {
            // Create the minimum number of repeats
            if (PageModel.IsRepeated && PageModel.CreateMinimumRepeats)
            {
                int currentCount = Rows.Count;
                int min = MinimumRepeats;
                // Example: a minimum of 3 with one existing row adds rows at indexes 1 and 2, each
                // a non-data row with data index 0, and no OnInsertRow event is fired for them.
                for (int index = currentCount; index < min; index++)
                {
                    AddRepeatedInstanceInternal(index, 0, false, setDefaults: false);
                }
            }

            if (m_ActiveConditions != null)
            {
                m_ActiveConditions.SetParents(WizardFragment, this, true);
            }

            if (m_VisibleConditions != null)
            {
                m_VisibleConditions.SetParents(WizardFragment, this, true);
            }

            if (m_EditableConditions != null)
            {
                m_EditableConditions.SetParents(WizardFragment, this, true);
            }

            if (m_RepeatConditions != null)
            {
                m_RepeatConditions.SetParents(WizardFragment, this, true);
            }

            // Every row, including the ones just added, gets its row-level defaults; the cast
            // expects each row to be a PageRepeatRow.
            foreach(var row in Rows)
            {
                ((PageRepeatRow)row).SetDefaults();
            }

            SetActive();
            SetVisible();
            SetEditable();
            SetRepeatConditions();

            // Null wires against the page's own repeat path rather than a newly added row of a
            // referenced repeat.
            WireReferences(null);

            if (setChildren)
            {
                if (PageModel.IsRepeated)
                {
                    // Set the defaults via the repeat helper
                    RepeatRowHelper repeatRowHelper = new RepeatRowHelper(this, WizardFragment, Rows);

                    // The helper receives this page's own methods for defaulting a row, adding a
                    // row without insert events and removing a row, so it can add, remove and
                    // default rows through this page.
                    repeatRowHelper.SetDefaultRepeatData(defaultInfo, PageModel.PageGuid, SetDefaultsInternal, AddRepeatedInstanceNoEvents, RemoveRepeatedInstance, PageModel.IsEditableDrivenRepeat, this);
                }
                else
                {
                    // A non-repeated page has just its first row defaulted.
                    SetDefaultsInternal(this, Rows[0], defaultInfo);
                }
            }
        }

        /// <summary>
        /// Defaults every child of one row, passing the page on; used by the repeat helper as a
        /// callback and by the non-repeated path.
        /// </summary>
        private void SetDefaultsInternal(Page currentPage, RepeatRow currentRow, DefaultInfo defaultInfo)
        {
            foreach (var child in currentRow.Children)
            {
                child.SetDefaults(currentPage, defaultInfo);
            }
        }

        /// <summary>
        /// Find an object by GUID.
        /// </summary>
        /// <param name="objectId">GUID of the object.</param>
        /// <param name="parentNode">The object to start searching from.</param>
        /// <returns>The found object.</returns>
        public ILayoutNode FindChildObject(Guid objectId, ILayoutNode parentNode = null)
        {
            // A null start means searching from this page. The walk is recursive and depth-first
            // and returns the first node whose ObjectId matches. It does not enter SubFragmentNode
            // containers and sees only the current row while a repeat-source loop runs. Any
            // exception thrown during the walk ends it with null.
            if (parentNode == null)
            {
                parentNode = this;
            }

            try
            {
                if (parentNode.ObjectId == objectId)
                {
                    return parentNode;
                }

                if (parentNode is IContainer && !(parentNode is SubFragmentNode))
                {
                    foreach (ILayoutNode child in ((IContainer)parentNode).Children)
                    {
                        ILayoutNode node = FindChildObject(objectId, child);

                        if (node != null)
                        {
                            return node;
                        }
                    }
                }
            }
            catch { }

            return null;
        }

        /// <summary>
        /// Condition callbacks; each simply reruns the matching state evaluation.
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
            SetRepeatConditions();
        }

        /// <summary>
        /// Adds a new page repeat with the indicated data.
        /// </summary>
        /// <param name="insertIndex">The location to insert at.</param>
        /// <param name="dataIndex">The data index to insert.</param>
        /// <param name="dataValue">The value of the data as processed by the question.</param>
        public void AddRepeatedInstance(int insertIndex, int dataIndex, object dataValue = null)
        {
            // The row is built and defaulted before OnInsertRow fires, so listeners see a
            // populated row.
            AddRepeatedInstanceInternal(insertIndex, dataIndex, true, dataValue);
            Rows.OnInsertRow(insertIndex);
        }

        /// <summary>
        /// Adds a new page repeat but without firing the OnInsertRow
        /// event.
        /// </summary>
        /// <param name="insertIndex">The location to insert at.</param>
        /// <param name="dataIndex">The data index to insert.</param>
        /// <param name="dataValue">The value of the data as processed by the question.</param>
        public void AddRepeatedInstanceNoEvents(int insertIndex, int dataIndex, object dataValue = null)
        {
            AddRepeatedInstanceInternal(insertIndex, dataIndex, true, dataValue);
        }

        /// <summary>
        /// Adds a new page repeat. This index does not represent any data source.
        /// </summary>
        /// <param name="insertIndex">The location to insert at.</param>
        public void AddRepeatedInstance(int insertIndex)
        {
            // Rows added by this overload are not data rows and carry data index 0.
            AddRepeatedInstanceInternal(insertIndex, 0, false);
            Rows.OnInsertRow(insertIndex);
        }


        /// <summary>
        /// Adds a new page repeat but without firing the OnInsertRow
        /// event. This index does not represent any data source.
        /// </summary>
        /// <param name="insertIndex">The location to insert at.</param>
        public void AddRepeatedInstanceNoEvents(int insertIndex)
        {
            AddRepeatedInstanceInternal(insertIndex, 0, false);
        }

        /// <summary>
        /// Adds a new page repeat but without firing the OnInsertRow
        /// event.
        /// </summary>
        /// <param name="insertIndex">The location to insert at.</param>
        /// <param name="dataIndex">The data index to insert.</param>
        /// <param name="dataValue">The value of the data as processed by the question.</param>
        private void AddRepeatedInstanceInternal(int insertIndex, int dataIndex, bool isDataRow, object dataValue = null, bool setDefaults = true)
        {
            // Create a new blank repeat
            PageRepeatRow newRow = new PageRepeatRow(PageModel.Children.Count);
            // The new row carries the data identity it stands for and is placed at insertIndex
            // before its children are created.
            newRow.DataIndex = dataIndex;
            newRow.IsDataRow = isDataRow;
            newRow.DataValue = dataValue;
            Rows.Insert(insertIndex, newRow);

            // Children are created from the model, not copied from another row, with the new row
            // as their repeat parent.
            foreach (var childModel in PageModel.Children)
            {
                ILayoutNode newNode = LayoutNodeFactory.Create(childModel, WizardFragment, newRow, this);
                newRow.Children.Add(newNode);
            }

            // Need to set the individual hierarchical parents for this new
            // row only, just in case the user has used direct references
            // to specific answers.
            foreach (Question question in newRow.GetAllChildQuestions())
            {
                if (question is DatasourceQuestion)
                {
                    ((DatasourceQuestion)question).SetHierarchicalParent();
                }
            }

            // Set defaults later to any forward reference functions will be able
            // to reference questions where the row index is larger than the current
            // row count.
            if (setDefaults)
            {
                // Row defaults come first, then each child is defaulted with SetValue and
                // PartialAnswerFile both true; SetDefaults passes false for setDefaults so that
                // its own row loop and the repeat helper do this work instead.
                newRow.SetDefaults();

                // Set defaults via repeat state to restore in-progress repeat
                // pages
                foreach (var defaultItem in newRow.Children)
                {
                    defaultItem.SetDefaults(this, new DefaultInfo() { SetValue = true, PartialAnswerFile = true});
                }
            }

            // IsVisible requires at least one row, so going from zero rows to one can make the
            // page visible and is announced.
            if (Rows.Count == 1)
            {
                OnPropertyChanged("IsVisible");
            }
        }

        /// <summary>
        /// Removes an existing page repeat.
        /// </summary>
        /// <param name="index">Index of the repeat to remove.</param>
        public void RemoveRepeatedInstance(int index)
        {
            Rows.RemoveAt(index);

            // Removing the last row makes IsVisible false whatever the flags, so the change is
            // announced.
            if (Rows.Count == 0)
            {
                OnPropertyChanged("IsVisible");
            }
        }

        /// <summary>
        /// Moves an existing repeat page.
        /// </summary>
        /// <param name="moveFromIndex">Source repeat index.</param>
        /// <param name="moveToIndex">Target repeat index.</param>
        public void MoveRepeatedInstance(int moveFromIndex, int moveToIndex)
        {
            // Reordering, and any events for it, are left entirely to the row collection.
            Rows.MoveState(moveFromIndex, moveToIndex);
        }

        /// <summary>
        /// Copies an existing repeat page by cloning its children into a
        /// new row appended to the rows.
        /// </summary>
        /// <param name="copyIndex">Source repeat index.</param>
        public void CopyRepeatedInstance(int copyIndex)
        {
            // The copy is appended after the last row whatever copyIndex is. None of the source
            // row's data index, data value or data-row flag is copied onto it. Example: with rows
            // 0 to 2, copying row 0 adds row 3 holding clones of row 0's children.
            PageRepeatRow copyRow = new PageRepeatRow(this.PageModel.Children.Count);
            this.Rows.Add(copyRow);

            // The source row is read after the append; since the new row went to the end,
            // copyIndex still points at the source, even when copying the last row.
            var row = this.Rows[copyIndex].Children;
            for (var childIndex = 0; childIndex < row.Count; childIndex++)
            {
                row[childIndex].Clone(WizardFragment, this, copyRow, (copyChild) =>
                {
                    copyRow.Children.Add(copyChild);
                });
            }

            // Need to set the individual hierarchical parents for this new
            // row only, just in case the user has used direct references
            // to specific answers.
            foreach (Question question in copyRow.GetAllChildQuestions())
            {
                if (question is DatasourceQuestion)
                {
                    ((DatasourceQuestion)question).SetHierarchicalParent();
                }
            }

            // Set defaults after, to account for Forward References
            foreach (var childModel in copyRow.Children)
            {
                copyRow.SetDefaults();
                // Each child is defaulted with SetValue false and PartialAnswerFile true, with
                // FindPage supplying this page.
                childModel.SetDefaults(FindPage(), new DefaultInfo() { SetValue = false, PartialAnswerFile = true });
            }

            // Listeners hear about the copy through OnRowAdded rather than OnInsertRow.
            Rows.OnRowAdded();
        }

        /// <summary>
        /// Visits each row of ActiveRows with its zero-based index, setting RepeatSourceCurrentRow
        /// so code run by func sees that row through Children and the lookups. The current row is
        /// set back to null after the last row. Under the 2014 level an inactive page yields no
        /// rows, so func is not called.
        /// </summary>
        public void RepeatSourceForEach(Action<int> func)
        {
            int i = 0;
            foreach (var row in ActiveRows)
            {
                RepeatSourceCurrentRow = row;
                func(i++);
            }
            RepeatSourceCurrentRow = null;
        }

        /// <summary>
        /// Async form: each call is awaited before RepeatSourceCurrentRow moves on, so rows are
        /// visited one at a time in order.
        /// </summary>
        public async Task RepeatSourceForEachAsync(Func<int, Task> func)
        {
            int i = 0;
            foreach (var row in ActiveRows)
            {
                RepeatSourceCurrentRow = row;
                await func(i);
                i++;
            }
            RepeatSourceCurrentRow = null;
        }

        /// <summary>
        /// Effective active flag as last set by the state methods; no event is raised under the
        /// name IsActive, only for IsVisible, IsEditable and IsRepeatUnlocked.
        /// </summary>
        public bool IsActive
        {
            get
            {
                return m_IsActive;
            }
        }

        public bool IsActiveSelf
        {
            get
            {
                return m_IsActiveSelf;
            }
        }

        /// <summary>
        /// What this page wants, read by a parent's TunnelActiveChanged when it scans its children:
        /// its own condition passes and some child wants to be active.
        /// </summary>
        public bool IsActiveDesired
        {
            get
            {
                return IsActiveSelf && m_HasActiveDesiredChildren;
            }
        }

        /// <summary>
        /// Gets if the block is active, has a visible child row 
        /// and has a visible conditional state.
        /// </summary>
        public bool IsVisible
        {
            get
            {
                // The row count test makes a repeated page with no rows invisible even when every
                // flag is set, which is why adding the first row and removing the last both raise
                // IsVisible.
                return m_IsVisible && IsActive && Rows.Count > 0;
            }
        }

        /// <summary>
        /// Read by a parent when it scans for children that still want to be visible.
        /// </summary>
        public bool IsVisibleDesired
        {
            get
            {
                return IsActive && IsVisibleSelf && m_HasVisibleDesiredChildren;
            }
        }

        public bool IsVisibleSelf
        {
            get
            {
                // Visible condition result, forced false while the page is inactive.
                return m_IsVisibleSelf && IsActive;
            }
        }

        /// <summary>
        /// Called by a child whose desired active state changed; the return value tells the child
        /// whether the page lets it be active. A true report simply marks that some child wants
        /// activity. A false one scans every row and clears all three desired-children flags only
        /// if no child is still IsActiveDesired. Example: children A and B are both desired and A
        /// reports false; the scan finds B and the flags stay set.
        /// </summary>
        public bool TunnelActiveChanged(bool isChildActive)
        {
            if (isChildActive)
            {
                m_HasActiveDesiredChildren = true;
            }
            else
            {
                // Check if this is the only active repeat row
                bool foundActive = false;
                foreach (RepeatRow row in Rows)
                {
                    foreach (ILayoutNode child in row.Children)
                    {
                        foundActive = child.IsActiveDesired;
                        if (foundActive)
                        {
                            break;
                        }
                    }

                    if (foundActive)
                    {
                        break;
                    }
                }

                if (!foundActive)
                {
                    m_HasActiveDesiredChildren = false;
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }

            // If the page should now be active it asks its own parent first, turns active and
            // re-tries visibility and editability only with consent, and returns whether it
            // succeeded; unlike SetActive, this path does not push the change down to children.
            if (m_HasActiveDesiredChildren && IsActiveSelf && !m_IsActive)
            {
                if (LayoutParent == null ||
                    LayoutParent.TunnelActiveChanged(true))
                {
                    m_IsActive = true;
                    
                    if (IsVisibleSelf && m_HasVisibleDesiredChildren && !m_IsVisible)
                    {
                        if (LayoutParent == null || LayoutParent.TunnelVisibleChanged(true))
                        {
                            m_IsVisible = true;
                            OnPropertyChanged("IsVisible");

                            if (IsEditableSelf && m_HasEditableDesiredChildren && !m_IsEditable)
                            {
                                if (LayoutParent == null || LayoutParent.TunnelEditableChanged(true))
                                {
                                    m_IsEditable = true;
                                    OnPropertyChanged("IsEditable");
                                    OnPropertyChanged("IsRepeatUnlocked");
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
                // No child wants activity any more, so the page turns off in all three states,
                // telling its parent about each, and accepts the child's report.
                if (LayoutParent != null)
                {
                    LayoutParent.TunnelActiveChanged(false);
                }
                m_IsActive = false;

                if (LayoutParent != null)
                {
                    LayoutParent.TunnelVisibleChanged(false);
                }
                m_IsVisible = false;

                if (LayoutParent != null)
                {
                    LayoutParent.TunnelEditableChanged(false);
                }
                m_IsEditable = false;

                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                return true;
            }
            else if (isChildActive && !m_IsActive)
            {
                // Reached only when the page's own active condition fails, so a child asking to be
                // active is refused.
                return false;
            }

            // The page's state already matches what its children want.
            return true;
        }

        public void BubbleActiveChanged(bool isParentActive)
        {
            // Losing the parent turns this page off in all three states, raising events and
            // pushing each change down to its children.
            if (!isParentActive && m_IsActive)
            {
                m_IsActive = false;

                DoBubbleActive(false);

                // Visible recheck
                m_IsVisible = false;
                OnPropertyChanged("IsVisible");
                DoBubbleVisible(false);

                // Editable recheck
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                DoBubbleEditable(false);
            }
            else if (isParentActive && IsActiveSelf && m_HasActiveDesiredChildren)
            {
                // Gaining the parent reactivates the page only when its own condition passes and
                // some child wants it; visibility and then editability are turned on only when
                // wanted and the parent agrees.
                m_IsActive = true;
                DoBubbleActive(true);

                if (IsVisibleSelf && m_HasVisibleDesiredChildren && LayoutParent.TunnelVisibleChanged(true))
                {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");
                    DoBubbleVisible(true);

                    if (IsEditableSelf && m_HasEditableDesiredChildren && LayoutParent.TunnelEditableChanged(true))
                    {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
                        DoBubbleEditable(true);
                    }
                }
            }
        }

        private void DoBubbleActive(bool active)
        {
            // Pushes a state down to each node in Children.
            foreach (ILayoutNode childNode in Children)
            {
                childNode.BubbleActiveChanged(active);
            }
        }

        /// <summary>
        /// Visibility counterpart of TunnelActiveChanged. A false report clears the visible and
        /// editable desired flags only when no child in any row is still IsVisibleDesired, and it
        /// leaves the active desired flag alone. IsVisibleSelf includes IsActive, so an inactive
        /// page cannot turn visible here.
        /// </summary>
        public bool TunnelVisibleChanged(bool isChildVisible)
        {
            if (isChildVisible)
            {
                m_HasVisibleDesiredChildren = true;
            }
            else
            {
                // Check if this is the only visible repeat row
                bool foundVisible = false;
                foreach (RepeatRow row in Rows)
                {
                    foreach (ILayoutNode child in row.Children)
                    {
                        foundVisible = child.IsVisibleDesired;
                        if (foundVisible)
                        {
                            break;
                        }
                    }

                    if (foundVisible)
                    {
                        break;
                    }
                }

                if (!foundVisible)
                {
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }

            // Becoming visible needs the parent's consent and then re-tries editability; the
            // method returns false when the parent refuses.
            if (m_HasVisibleDesiredChildren && IsVisibleSelf && !m_IsVisible)
            {
                if (LayoutParent == null || 
                    LayoutParent.TunnelVisibleChanged(true))
                {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");

                    if (IsEditableSelf && m_HasEditableDesiredChildren && !m_IsEditable)
                    {
                        if (LayoutParent == null || 
                            LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;
                            OnPropertyChanged("IsEditable");
                            OnPropertyChanged("IsRepeatUnlocked");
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
                // No child wants visibility any more, so the page hides and drops editability,
                // telling its parent about both.
                if (LayoutParent != null)
                {
                    LayoutParent.TunnelVisibleChanged(false);
                }
                m_IsVisible = false;

                if (LayoutParent != null)
                {
                    LayoutParent.TunnelEditableChanged(false);
                }
                m_IsEditable = false;

                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                return true;
            }
            else if (isChildVisible && !m_IsVisible)
            {
                // Reached when a child wants to be visible but this page's own visibility, which
                // includes being active, is false.
                return false;
            }

            return true;
        }

        public void BubbleVisibleChanged(bool isParentVisible)
        {
            // Hiding also clears editability and pushes both changes down to the children.
            if (!isParentVisible && m_IsVisible)
            {
                m_IsVisible = false;
                OnPropertyChanged("IsVisible");

                // Editable recheck
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                DoBubbleVisible(false);
                DoBubbleEditable(false);
            }
            else if (isParentVisible && IsVisibleSelf && m_HasVisibleDesiredChildren)
            {
                // Showing needs the page's own visible condition and a child wanting visibility;
                // editability is then turned on only if wanted and the parent agrees.
                m_IsVisible = true;
                OnPropertyChanged("IsVisible");
                DoBubbleVisible(true);

                if (IsEditableSelf && m_HasEditableDesiredChildren && LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
                    DoBubbleEditable(true);
                }
            }
        }

        private void DoBubbleVisible(bool visible)
        {
            foreach (ILayoutNode childNode in Children)
            {
                childNode.BubbleVisibleChanged(visible);
            }
        }

        public bool IsEditable
        {
            get
            {
                // Editable only while also visible, which in turn needs the page to be active and
                // to have at least one row.
                return m_IsEditable && IsVisible;
            }
        }

        public bool IsEditableDesired
        {
            get
            {
                // Read by a parent when it scans for children that still want to be editable.
                return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren;
            }
        }

        public bool IsEditableSelf
        {
            get
            {
                // A read-only session forces this false, so nothing in this class can make the
                // page editable while the session is read-only.
                return m_IsEditableSelf && !WizardFragment.WizardSession.ReadOnly && IsVisible;
            }
        }

        /// <summary>
        /// Parent-driven editability change; turning on needs the page's own editable condition and
        /// a child wanting editability, with no further question to the parent.
        /// </summary>
        public void BubbleEditableChanged(bool isParentEditable)
        {
            if (!isParentEditable && m_IsEditable)
            {
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                DoBubbleEditable(false);
            }
            else if (isParentEditable && IsEditableSelf && m_HasEditableDesiredChildren)
            {
                m_IsEditable = true;
                OnPropertyChanged("IsEditable");
                DoBubbleEditable(true);
            }
        }

        private void DoBubbleEditable(bool editable)
        {
            foreach (ILayoutNode childNode in Children)
            {
                childNode.BubbleEditableChanged(editable);
            }
        }

        /// <summary>
        /// Editability counterpart of the other Tunnel methods: a false report clears only the
        /// editable desired flag, and only when no child in any row still wants editability.
        /// Turning on asks the parent and turning off tells it. A child asking for editability
        /// while the page cannot be editable, whether hidden, read-only or failing its condition,
        /// is refused.
        /// </summary>
        public bool TunnelEditableChanged(bool isChildEditable)
        {
            if (isChildEditable)
            {
                m_HasEditableDesiredChildren = true;
            }
            else
            {
                // Check if this is the only editable repeat row
                bool foundEditable = false;
                foreach (RepeatRow row in Rows)
                {
                    foreach (ILayoutNode child in row.Children)
                    {
                        foundEditable = child.IsEditableDesired;
                        if (foundEditable)
                        {
                            break;
                        }
                    }


                    if (foundEditable)
                    {
                        break;
                    }
                }

                if (!foundEditable)
                {
                    m_HasEditableDesiredChildren = false;
                }
            }

            if (m_HasEditableDesiredChildren && IsEditableSelf && !m_IsEditable)
            {
                if (LayoutParent == null || 
                    LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
                    OnPropertyChanged("IsRepeatUnlocked");
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else if (!m_HasEditableDesiredChildren && m_IsEditable)
            {
                if (LayoutParent != null)
                {
                    LayoutParent.TunnelEditableChanged(false);
                }
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                OnPropertyChanged("IsRepeatUnlocked");
                return true;
            }
            else if (isChildEditable && !m_IsEditable)
            {
                return false;
            }

            return true;
        }

        public bool IsRepeatUnlocked
        {
            get
            {
                // Adding or removing repeats is allowed only when the repeat condition passes, the
                // page is editable and the model makes the repeat editable-driven.
                return m_IsRepeatUnlocked && IsEditable && PageModel.IsEditableDrivenRepeat;
            }
        }

        public bool HasValidationErrors()
        {
            // Checks every row whatever RepeatSourceCurrentRow is and stops at the first child
            // reporting errors; a page with no rows reports none.
            foreach (RepeatRow row in Rows)
            {
                foreach (ILayoutNode child in row.Children)
                {
                    if (child.HasValidationErrors())
                    {
                        return true;
                    }
                }
            }

            return false;
        }


        /// <summary>
        /// Serialise user answers into the given format.
        /// </summary>
        /// <param name="format"></param>
        /// <returns></returns>
        public virtual XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData)
        {
            // Builds one p element tagged with the page GUID. A repeated page nests a repeat
            // element holding the row count, the page GUID and one qs element per row. Each qs
            // carries its index and the row instance GUID, plus the data index and any data value
            // as text for data rows. Example with two rows: p, then repeat with c set to 2, then
            // qs with i 0 and qs with i 1. A non-repeated page holds its first row's qs element
            // directly.
            XElement pageItem;
            XElement childrenItem = null;

            pageItem = new XElement("p");
            pageItem.Add(new XAttribute("pid", PageModel.PageGuid.ToString()));

            if (PageModel.IsRepeated)
            {
                int pageIndex = 0;
                XElement repeatEntryItem = new XElement("repeat");
                repeatEntryItem.Add(new XAttribute("c", Rows.Count.ToString()));
                repeatEntryItem.Add(new XAttribute("guid", PageModel.PageGuid.ToString()));

                foreach (RepeatRow row in Rows)
                {
                    childrenItem = SerializeDataInternal(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData, row, true);

                    childrenItem.Add(new XAttribute("i", pageIndex.ToString()));
                    childrenItem.Add(new XAttribute("guid", row.InstanceId.ToString()));
                    if (row.IsDataRow)
                    {
                        childrenItem.Add(new XAttribute("dataIndex", row.DataIndex.ToString()));
                        if (row.DataValue != null)
                        {
                            childrenItem.Add(new XAttribute("dv", row.DataValue.ToString()));
                        }
                    }

                    repeatEntryItem.Add(childrenItem);
                    pageIndex++;
                }

                // Repeated rows always produce a qs element, even an empty one, so the repeat
                // element has no children only when there are no rows.
                if (repeatEntryItem.HasElements)
                {
                    childrenItem = repeatEntryItem;
                }
                else
                {
                    childrenItem = null;
                }
            }
            else
            {
                childrenItem = SerializeDataInternal(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData, Rows[0], false);
            }

            // With nothing to write the result is a one-element array whose element is null, not
            // an empty array.
            if (childrenItem == null)
            {
                return new XElement[1];
            }
            else
            {
                pageItem.Add(childrenItem);
            }

            return new[] { pageItem };
        }

        private XElement SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, RepeatRow currentRow, bool repeating)
        {
            // Collects the output of one row's children into a qs element, skipping children that
            // return null. An empty row gives an empty qs when repeating, so the caller can still
            // attach its index and GUID attributes, and null otherwise.
            var serializedItems = new List<XElement>();
            foreach (var node in currentRow.Children)
            {
                // If we have a case where we cannot serialize a node, we can return null.
                XElement[] nodeItems = node.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData);
                if (nodeItems != null)
                {
                    serializedItems.AddRange(nodeItems);
                }
            }

            // Subitems.
            if (serializedItems.Any())
            {
                // Add in the q element.
                var nodeAnswers = new XElement("qs");
                foreach (var nodeAnswer in serializedItems)
                {
                    nodeAnswers.Add(nodeAnswer);
                }

                return nodeAnswers;
            }
            else
            {
                if (repeating)
                {
                    return new XElement("qs");
                }
            }

            return null;
        }

        protected void OnPropertyChanged(string name)
        {
            // The handler is copied before the null test and call. For IsVisible the wizard
            // session is also told, so it learns of every visibility change this page announces,
            // including those from adding or removing rows.
            PropertyChangedEventHandler handler = m_PropertyChanged;

            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }

            if (name == "IsVisible")
            {
                this.WizardFragment.WizardSession.OnPageVisibleChanged();
            }
        }

        public Page FindPage()
        {
            // Ends a FindPage walk: a page returns itself.
            return this;
        }

        public Question FindChildQuestion(int id, RepeatRow state)
        {
            // Looks up the question model by id in this page's model, then finds its runtime
            // question on the caller's repeat path; null when the page has no such model or no
            // instance lies on that path.
            var model = PageModel.Questions.ItemById(id);
            if (model == null) return null;

            return FindChildQuestionByModel(model, state);
        }

        public Question FindChildQuestion(Guid id, RepeatRow state)
        {
            var model = PageModel.Questions.ItemById(id);
            if (model == null) return null;

            return FindChildQuestionByModel(model, state);
        }

        private Question FindChildQuestionByModel(Design.Question model, RepeatRow state)
        {
            bool containsModel;
            // A repeated page with no current row is searched row by row; otherwise the search
            // starts from the page itself, and Children limits it to the current row when one is
            // set.
            if (PageModel.IsRepeated && RepeatSourceCurrentRow == null) // Check for "for each" style repeat
            {
                return FindChildQuestionByModelInRepeater(Rows, model, state, out containsModel);
            }
            else
            {
                return FindChildQuestionByModel((RepeatRow)null, model, state, out containsModel);
            }
        }

        private Question FindChildQuestionByModelInRepeater(RepeatRows repeaterRows, Design.Question model, RepeatRow state, out bool containsModel)
        {
            // Searches each row in turn, reusing one stack, and returns at once on a hit. A miss
            // where the model was not seen at all ends the scan with null. A miss where the model
            // was seen off the repeat path moves on to the next row. An empty row collection
            // reports containsModel true.
            containsModel = false;

            if (repeaterRows.Count > 0) // Check that it's not an empty row
            {
                Stack<object> children = new Stack<object>(8);

                for (int i = 0; i < repeaterRows.Count; i++)
                {
                    children.Clear();
                    // Check the underlying model for each row
                    var foundQuestion = FindChildQuestionByModel(children, repeaterRows[i], model, state, out containsModel);
                    if (foundQuestion != null)
                    {
                        return foundQuestion;
                    }
                    else if (!containsModel)
                    {
                        return null;
                    }
                }
            }
            else
            {
                containsModel = true;
            }
            return null;
        }

        private IRepeatSource FindChildRepeatByModelInRepeater(RepeatRows repeaterRows, Design.IRepeatSource model, RepeatRow state, out bool containsModel)
        {
            // Same row-by-row search, looking for a repeat source instead of a question.
            containsModel = false;

            if (repeaterRows.Count > 0) // Check that it's not an empty row
            {
                Stack<object> children = new Stack<object>(8);

                for (int i = 0; i < repeaterRows.Count; i++)
                {
                    children.Clear();
                    // Check the underlying model for each row
                    var foundRepeat = FindChildRepeatByModel(children, repeaterRows[i], model, state, out containsModel);
                    if (foundRepeat != null)
                    {
                        return foundRepeat;
                    }
                    else if (!containsModel)
                    {
                        return null;
                    }
                }
            }
            else
            {
                containsModel = true;
            }
            return null;
        }

        public Question FindChildQuestionByModel(RepeatRow currentRow, Design.Question model, RepeatRow state, out bool containsModel)
        {
            // Starts a fresh search from the given row's children, or from the page itself when
            // currentRow is null.
            var children = new Stack<object>(8);
            return FindChildQuestionByModel(children, currentRow, model, state, out containsModel);
        }

        private Question FindChildQuestionByModel(Stack<object> children, RepeatRow currentRow, Design.Question model, RepeatRow state, out bool containsModel)
        {
            // Iterative depth-first search over an explicit stack. A question whose model is the
            // same object as model is returned only if its repeat parent lies on the path of
            // state. Otherwise containsModel is set and the search stops with null, so the first
            // instance found decides. Repeated sections with no current row are searched row by
            // row, and other containers except SubFragmentNode are opened.
            containsModel = false;

            if (currentRow == null)
            {
                children.Push(this);
            }
            else
            {
                // Go through the current repeat row
                foreach (ILayoutNode child in currentRow.Children)
                {
                    children.Push(child);
                }
            }

            while (children.Count > 0)
            {
                object obj = children.Pop();

                if (obj is Question child)
                {
                    // Check if this is the question we're looking for
                    if (object.ReferenceEquals(child.QuestionModel, model))
                    {
                        // Check if we're in the same repeat path
                        if (Cybevex.QAWizard.WizardFragment.IsInRepeatPath(child.LayoutRepeatParent, state))
                        {
                            return child;
                        }
                        else
                        {
                            // We found the question, but it's not in the path  Return null.
                            containsModel = true;
                            return null;
                        }
                    }
                }
                else
                {
                    IEnumerable<ILayoutNode> childrenNodes = null;

                    if (obj is Section section)
                    {
                        // If it's a repeat source in "for-each" style (not repeat rows), recursively check the sub rows
                        if (section.SectionModel.IsRepeated && section.RepeatSourceCurrentRow == null)
                        {
                            // process the repeater
                            var foundRepeater = FindChildQuestionByModelInRepeater(section.Rows, model, state, out bool innerContainsModel);

                            // Set our out var
                            containsModel = containsModel || innerContainsModel;

                            if (foundRepeater != null)
                            {
                                return foundRepeater;
                            }
                        }
                        else
                        {
                            childrenNodes = section.Children;
                        }
                    }
                    else if (obj is IContainer container && !(obj is SubFragmentNode))
                    {
                        childrenNodes = container.Children;
                    }

                    if (childrenNodes != null)
                    {
                        // Children are pushed from the last one back, so the first child is popped
                        // and examined first and the walk follows layout order.
                        if (childrenNodes is IList<ILayoutNode> list)
                        {
                            for (int i = list.Count - 1; i >= 0; i--)
                            {
                                children.Push(list[i]);
                            }
                        }
                        else
                        {
                            foreach (var childNode in childrenNodes.Reverse())
                            {
                                children.Push(childNode);
                            }
                        }
                    }
                }
            }

            return null;
        }


        /// <summary>
        /// Enumerate over the page and try and find the given repeat source.
        /// </summary>
        public IRepeatSource FindChildRepeatByModel(RepeatRow currentRow, Design.IRepeatSource model, RepeatRow state, out bool containsModel)
        {
            // Start at the current page and search for children.
            var children = new Stack<object>(8);
            return FindChildRepeatByModel(children, currentRow, model, state, out containsModel);
        }

        private IRepeatSource FindChildRepeatByModel(Stack<object> children, RepeatRow currentRow, Design.IRepeatSource model, RepeatRow state, out bool containsModel)
        {
            // Same stack walk, but matching a Section or Page whose model is the same object as
            // model, again subject to the repeat path of state. A section's own match is tested
            // before the for-each branch, so a repeated section can be found as a whole. A page
            // that does not match is opened through its Children.
            containsModel = false;

            if (currentRow == null)
            {
                children.Push(this);
            }
            else
            {
                // Go through the current repeat row
                foreach (ILayoutNode child in currentRow.Children)
                {
                    children.Push(child);
                }
            }

            while (children.Count > 0)
            {
                object obj = children.Pop();

                IEnumerable<ILayoutNode> childrenNodes = null;

                // If it's a section, recursively check the sub rows
                if (obj is Section section)
                {
                    if (object.ReferenceEquals(section.SectionModel, model))
                    {
                        // We found the repeat source, return it.
                        if (Cybevex.QAWizard.WizardFragment.IsInRepeatPath(section.LayoutRepeatParent, state))
                        {
                            return section;
                        }
                        else
                        {
                            containsModel = true;
                            return null;
                        }
                    }

                    // If it's a repeat source in "for-each" style (not repeat rows), recursively check the sub rows
                    if (section.SectionModel.IsRepeated && section.RepeatSourceCurrentRow == null)
                    {
                        // process the repeater
                        var foundRepeater = FindChildRepeatByModelInRepeater(section.Rows, model, state, out bool innerContainsModel);

                        // Set our out var
                        containsModel = containsModel || innerContainsModel;

                        if (foundRepeater != null)
                        {
                            return foundRepeater;
                        }
                    }
                    else
                    {
                        childrenNodes = section.Children;
                    }
                }
                else if (obj is Page page)
                {
                    // See if the page is our repeat source, and short circuit if so.
                    if (object.ReferenceEquals(page.PageModel, model))
                    {
                        if (Cybevex.QAWizard.WizardFragment.IsInRepeatPath(page.LayoutRepeatParent, state))
                        {
                            return page;
                        }
                        else
                        {
                            containsModel = true;
                            return null;
                        }
                    }
                    else
                    {
                        childrenNodes = page.Children;
                    }
                }
                else if (obj is IContainer container && !(obj is SubFragmentNode))
                {
                    childrenNodes = container.Children;
                }


                if (childrenNodes != null)
                {
                    if (childrenNodes is IList<ILayoutNode> list)
                    {
                        for (int i = list.Count - 1; i >= 0; i--)
                        {
                            children.Push(list[i]);
                        }
                    }
                    else
                    {
                        foreach (var child in childrenNodes.Reverse())
                        {
                            children.Push(child);
                        }
                    }
                }
            }

            return null;
        }

        public IEnumerable<Question> GetAllChildQuestions()
        {
            // Collecting questions is delegated to the wizard fragment, starting from this page.
            return WizardFragment.GetAllChildQuestions(this);
        }

        public Question FindQuestionDeep(Guid fragmentGuid, Guid id, RepeatRow state)
        {
            // Start at the current page and search for children.
            // Children are any item that is a Container (page, section, grid, etc)
            var children = new Stack<object>(8);
            children.Push(this);

            while (children.Count > 0)
            {
                object obj = children.Pop();

                Question childQuestion;
                if ((childQuestion = obj as Question) != null)
                {
                    // Check if this is the question we're looking for
                    if (childQuestion.QuestionModel.QuestionGuid == id &&
                        childQuestion.WizardFragment.InstanceId == fragmentGuid)
                    {
                        // Check if we're in the same repeat path
                        if (WizardFragment.IsInRepeatPath(childQuestion.LayoutRepeatParent, state))
                        {
                            return childQuestion;
                        }
                    }
                }
                else if (obj is IContainer)
                {
                    // If the object can contain other objects, get them to look.
                    foreach (var child in ((IContainer)obj).Children)
                    {
                        children.Push(child);
                    }
                }
            }

            return null;
        }

        public virtual ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            // The new node is passed to addFunction before CloneInit fills it, so the caller holds
            // it while its rows are still empty; rows, conditions and state flags are then copied
            // from this instance under the new fragment.
            Page newNode = new Page();
            newNode.LayoutParent = layoutParent;
            newNode.PageModel = PageModel;
            addFunction(newNode);
            newNode.CloneInit(PageModel, layoutRepeatParent, this.m_IsActive, this.m_IsActiveSelf, this.m_IsVisible, this.m_IsVisibleSelf, this.m_IsEditable, this.m_IsEditableSelf, this.m_IsRepeatUnlocked, this.m_HasActiveDesiredChildren, this.m_HasVisibleDesiredChildren, this.m_HasEditableDesiredChildren, wizardFragment, this.m_ActiveConditions, this.m_VisibleConditions, this.m_EditableConditions, this.m_RepeatConditions, this.Rows);
            return newNode;
        }

        /// <summary>
        /// Gets or sets the last validation error message.
        /// </summary>
        public string LastValidationMessage
        {
            get
            {
                return m_LastValidationError;
            }
            set
            {
                // Only a real change raises the event, so setting the same message again notifies
                // no one.
                if (m_LastValidationError != value)
                {
                    m_LastValidationError = value;
                    OnPropertyChanged("LastValidationMessage");
                }
            }
        }

        internal Message NewError(string message)
        {
            // The resolved page name is appended in parentheses, so message M on a page named
            // Details reads "M (Details)"; the error becomes Fatal when the wizard enforces
            // validation.
            Message m = new Message(message + " (" + NameFormatted + ")", MessageLevel.Error, "ValidationMessage");
            if (WizardFragment.WizardSession.WizardModel.EnforceValidation)
                m.Severity = MessageLevel.Fatal;
            return m;
        }

        /// <summary>
        /// Find the index of the current row of this repeat source.
        /// </summary>
        /// <param name="parentGuid"></param>
        /// <returns></returns>
        public int CurrentIndexOfParent(Guid parentGuid)
        {
            // Position of the row being visited by RepeatSourceForEach within Rows.
            return Rows.IndexOf(RepeatSourceCurrentRow);
        }

        internal virtual void WireReferences(RepeatRow changedRow)
        {
            // Wire up events from question names that are referencing other questions
            AnswerExpressionBuilder.WireParentReferences(
                PageModel.Name,
                this,
                LayoutRepeatParent,
                NameParentValueChanged,
                NameParentRepeatModified,
                null,
                changedRow,
                true,
                this,  // Use a reference, because weakrefs don't like value references
                WizardFragment);

            AnswerExpressionBuilder.WireParentReferences(
                PageModel.MinimumRepeats,
                this,
                LayoutRepeatParent,
                MinParentValueChanged,
                MinParentRepeatModified,
                null,
                changedRow,
                true,
                this,  // Use a reference, because weakrefs don't like value references
                WizardFragment);

            AnswerExpressionBuilder.WireParentReferences(
                PageModel.MaximumRepeats,
                this,
                LayoutRepeatParent,
                MaxParentValueChanged,
                MaxParentRepeatModified,
                null,
                changedRow,
                true,
                this,  // Use a reference, because weakrefs don't like value references
                WizardFragment);
        }

        internal void MaxParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("MaximumRepeats");
        }

        private void MaxParentRepeatModified(RepeatModifiedEventArgs args)
        {
            // When a referenced repeat gains rows, all three expressions are wired again for each
            // new row so its answers are followed too; every modification type still announces the
            // new maximum.
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                // Wire up any new rows added
                foreach (var row in args.Rows)
                {
                    WireReferences(row);
                }
            }

            OnPropertyChanged("MaximumRepeats");
        }

        internal void MinParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("MinimumRepeats");
        }

        private void MinParentRepeatModified(RepeatModifiedEventArgs args)
        {
            // Same rewiring on added rows, announcing the new minimum for every modification type.
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                // Wire up any new rows added
                foreach (var row in args.Rows)
                {
                    WireReferences(row);
                }
            }

            OnPropertyChanged("MinimumRepeats");
        }

        internal void NameParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("NameFormatted");
        }

        private void NameParentRepeatModified(RepeatModifiedEventArgs args)
        {
            // Same rewiring on added rows, announcing the new formatted name for every
            // modification type.
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                // Wire up any new rows added
                foreach (var row in args.Rows)
                {
                    WireReferences(row);
                }
            }

            OnPropertyChanged("NameFormatted");
        }

        /// <summary>
        /// Gets the maximum number of repeats allowed.
        /// </summary>
        public int MaximumRepeats
        {
            get
            {
                // A plain integer is used directly. Otherwise the text is evaluated as an
                // expression on this page's repeat path and then parsed. Anything else gives 0,
                // which IsMinMaxRepeatValid treats as no upper limit. Example: "5" gives 5 with no
                // evaluation.
                if (int.TryParse(PageModel.MaximumRepeats, out int output))
                {
                    return output;
                }
                else if (int.TryParse(AnswerExpressionBuilder.EvaluateValidReferences(PageModel.MaximumRepeats, WizardFragment, LayoutRepeatParent, false), out output))
                {
                    return output;
                }

                return 0;
            }
        }

        /// <summary>
        /// Gets the minimum number of repeats allowed.
        /// </summary>
        public int MinimumRepeats
        {
            get
            {
                // Parsed the same way as the maximum; 0 means no minimum, and SetDefaults then
                // creates no extra rows.
                if (int.TryParse(PageModel.MinimumRepeats, out int output))
                {
                    return output;
                }
                else if (int.TryParse(AnswerExpressionBuilder.EvaluateValidReferences(PageModel.MinimumRepeats, WizardFragment, LayoutRepeatParent, false), out output))
                {
                    return output;
                }

                return 0;
            }
        }

        /// <summary>
        /// Gets instance ID.
        /// </summary>
        public Guid CurrentRowInstanceId
        {
            get
            {
                // Meaningful only while RepeatSourceCurrentRow is set, as during
                // RepeatSourceForEach.
                return RepeatSourceCurrentRow.InstanceId;
            }
        }

        public void Cleanup()
        {
            // Releases the rows through the row collection and then drops every PropertyChanged
            // subscriber.
            Rows.Cleanup();

            // Destroy properties
            m_PropertyChanged = null;
        }
    }
}
