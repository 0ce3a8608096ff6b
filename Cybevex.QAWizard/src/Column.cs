/*
 * Models one column of a wizard layout. It builds child layout nodes from a design model and
 * tracks three nested states: active, visible and editable. Each state comes from the column's own
 * condition and from whether any child wants that state. Changes move both ways: the Tunnel
 * methods are called by a child and ask LayoutParent for permission, while the Bubble methods push
 * a parent's new state down into the children. Condition callbacks re-run SetActive, SetVisible or
 * SetEditable. SetDefaults binds the conditions and computes the first states, and validation,
 * serialization and cleanup walk the children in list order.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Linq;
using System.ComponentModel;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Editable implies visible and visible implies active: each computed getter below folds in the
    /// state one level up, and each Set/Tunnel/Bubble method cascades changes down that chain.
    /// </summary>
    [Serializable]
    public class Column : IContainer, ILayoutNode, INotifyPropertyChanged
    {
        /// <summary>
        /// Cached states that have been announced to LayoutParent and the children. They can differ
        /// from the computed IsActive/IsVisible/IsEditable when a parent refuses a change.
        /// </summary>
        private bool m_IsActive;
        /// <summary>
        /// Result of the column's own condition; a null condition counts as true.
        /// </summary>
        private bool m_IsActiveSelf;
        private bool m_IsVisible;
        private bool m_IsVisibleSelf;
        private bool m_IsEditable;
        private bool m_IsEditableSelf;

        /// <summary>
        /// True while at least one child wants the state. A child's true sets it directly; a
        /// child's false clears it only after a scan of all children finds none still wanting it.
        /// </summary>
        private bool m_HasActiveDesiredChildren;
        private bool m_HasVisibleDesiredChildren;
        private bool m_HasEditableDesiredChildren;
        /// <summary>
        /// Children in design-model order; validation, serialization and cleanup follow this order.
        /// </summary>
        private List<ILayoutNode> m_LayoutNodes;
        /// <summary>
        /// Null when the design model has no condition of that kind, which makes the matching self
        /// flag true on evaluation.
        /// </summary>
        private Condition m_ActiveConditions;
        private Condition m_VisibleConditions;
        private Condition m_EditableConditions;

        #region Public Properties
        public Cybevex.QAWizard.Design.Column ColumnModel { get; set; }

        public RepeatRow LayoutRepeatParent { get; set; }

        /// <summary>
        /// Receives every Tunnel call and FindPage; SetDefaults also requires it to be a Section.
        /// </summary>
        public IContainer LayoutParent { get; set; }

        public Guid ColumnGuid
        {
            get { return ColumnModel.ColumnGuid; }
        }

        public WizardFragment WizardFragment { get; set; }
        #region ILayoutNode

        Guid ILayoutNode.ObjectId
        {
            get { return ColumnModel.ColumnGuid; }
            // Writes through to ColumnModel, which Clone shares by reference, so every column
            // built from the same model sees the new id.
            set { ColumnModel.ColumnGuid = value; }
        }
        #endregion
        #endregion

        /// <summary>
        /// Leaves every flag false and no conditions; Clone uses this and then fills the column in
        /// through CloneInit.
        /// </summary>
        public Column()
        {
            m_LayoutNodes = new List<ILayoutNode>();
        }

        /// <summary>
        /// Every flag starts false, so the column reports inactive until SetDefaults evaluates its
        /// conditions or a child tunnels up. Each condition gets the handler for its own state, so
        /// a condition change re-evaluates only that state.
        /// </summary>
        public Column(Cybevex.QAWizard.Design.Column columnModel, WizardFragment wizardFragment,
            RepeatRow layoutRepeatParent, IContainer layoutParent)
        {
            ColumnModel = columnModel;
            WizardFragment = wizardFragment;
            LayoutRepeatParent = layoutRepeatParent;
            LayoutParent = layoutParent;
            m_LayoutNodes = new List<ILayoutNode>(columnModel.Children.Count);

            if (columnModel.ActiveConditions != null)
            {
                m_ActiveConditions = new Condition(columnModel.ActiveConditions, layoutRepeatParent, ActiveConditionChanged);
            }

            if (columnModel.VisibleConditions != null)
            {
                m_VisibleConditions = new Condition(columnModel.VisibleConditions, layoutRepeatParent, VisibleConditionChanged);
            }

            if (columnModel.EditableConditions != null)
            {
                m_EditableConditions = new Condition(columnModel.EditableConditions, layoutRepeatParent, EditableConditionChanged);
            }

            foreach (var childModel in columnModel.Children)
            {
                // Children are created with this column as their layout parent, so their Tunnel
                // calls land on this instance.
                var childNode = LayoutNodeFactory.Create(childModel, wizardFragment, layoutRepeatParent, this);
                m_LayoutNodes.Add(childNode);
            }
        }

        /// <summary>
        /// Copies the source's flags as given instead of re-evaluating conditions, so the copy
        /// starts in the same state. LayoutParent is not set here; Clone sets it before calling.
        /// </summary>
        internal void CloneInit(Design.Column columnModel, RepeatRow layoutRepeatParent, bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf,
            bool isEditable, bool isEditableSelf, bool hasActiveDesiredChildren, bool hasVisibleDesiredChildren, bool hasEditableDesiredChildren, WizardFragment wizardFragment, 
            Condition activeConditions, Condition visibleConditions, Condition editableConditions, List<ILayoutNode> layoutNodes)
        {
            ColumnModel = columnModel;
            LayoutRepeatParent = layoutRepeatParent;

            m_IsActive = isActive;
            m_IsActiveSelf = isActiveSelf;
            m_IsVisible = isVisible;
            m_IsVisibleSelf = isVisibleSelf;
            m_IsEditable = isEditable;
            m_IsEditableSelf = isEditableSelf;

            m_HasActiveDesiredChildren = hasActiveDesiredChildren;
            m_HasVisibleDesiredChildren = hasVisibleDesiredChildren;
            m_HasEditableDesiredChildren = hasEditableDesiredChildren;

            WizardFragment = wizardFragment;

            // Conditions are cloned against the new repeat row and rewired to this instance's
            // handlers, so the copy reacts to its own row rather than the source's.
            if (activeConditions != null)
                m_ActiveConditions = (Condition)activeConditions.Clone(layoutRepeatParent, ActiveConditionChanged);

            if (visibleConditions != null)
                m_VisibleConditions = (Condition)visibleConditions.Clone(layoutRepeatParent, VisibleConditionChanged);

            if (editableConditions != null)
                m_EditableConditions = (Condition)editableConditions.Clone(layoutRepeatParent, EditableConditionChanged);

            foreach (ILayoutNode child in layoutNodes)
            {
                // The callback appends whatever node the child's Clone passes to it into this
                // column's list.
                child.Clone(wizardFragment, this, layoutRepeatParent, (ILayoutNode newNode) => { m_LayoutNodes.Add(newNode); });
            }
        }

        #region Events
        event PropertyChangedEventHandler m_PropertyChanged;
        /// <summary>
        /// Handles the PropertyChanged event.
        /// </summary>
        /// <remarks>
        /// 
        ///  Events do not always need to be explicitly implemented.
        ///  The C# compiler automatically provides the implementation when a class provides a public event.
        ///  In this case the compiler generated event implementation is identical to manually providing the event.
        ///  However, this class provides custom code in the add and remove event accessors. These event accessors 
        ///  are the standard accessors since .Net framework 2.
        ///  This code has been added in to prevent duplicate events from being raised when there multiple
        ///  listeners of the same event - see "best practice" http://msdn.microsoft.com/en-us/library/8627sbea.aspx 
        ///  for further details.
        /// </remarks>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                    m_PropertyChanged += value;
            }

            // Removal is unguarded; removing a handler that is not subscribed leaves the delegate
            // unchanged.
            remove { m_PropertyChanged -= value; }
        }
        #endregion

        #region GetContents
        public IEnumerable<ILayoutNode> Children
        {
            // Returns the live list itself, exposed only as an enumerable.
            get { return m_LayoutNodes; }
        }
        #endregion

        #region validation
        /// <summary>
        /// Validates the column on to determine whether there are any error present in the 
        /// child nodes 
        /// </summary>
        /// <param name="selectTab">Specifies whether the tab needs to be validated</param>
        /// <returns></returns>
        public bool Validate(bool selectTab = true)
        {
            // Every child is validated even after one fails, unlike HasValidationErrors, which
            // stops at the first error. A column with no children is valid.
            bool isColumnValid = true;

            foreach (ILayoutNode node in m_LayoutNodes)
            {
                if (!node.Validate(selectTab))
                    isColumnValid = false;
            }
            return isColumnValid;
        }
        #endregion

        #region Page Defaults

        public void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            // The casts to Section throw InvalidCastException when the parent is any other
            // container. Each condition is bound to the section's fragment, this column and the
            // current page before it is evaluated.
            if (m_ActiveConditions != null) m_ActiveConditions.SetParents(((Section)LayoutParent).WizardFragment, this, currentPage, true);
            if (m_VisibleConditions != null) m_VisibleConditions.SetParents(((Section)LayoutParent).WizardFragment, this, currentPage, true);
            if (m_EditableConditions != null) m_EditableConditions.SetParents(((Section)LayoutParent).WizardFragment, this, currentPage, true);

            // Order matters: IsVisibleSelf depends on IsActive, and IsEditableSelf depends on
            // IsVisible. Active must therefore be settled before visible, and visible before
            // editable. Children receive their defaults afterwards.
            SetActive();
            SetVisible();
            SetEditable();

            foreach (ILayoutNode node in m_LayoutNodes)
            {
                node.SetDefaults(currentPage, defaultInfo);
            }
        }
        #endregion

        #region Settings visibility and editable for conditions

        /// <summary>
        /// Sets the active status for this column
        /// </summary>
        internal void SetActive()
        {

            // Compares the desired state before and after re-evaluating the condition and acts
            // only on a flip. For example, self going false→true with one active child gives old
            // false and new true.
            bool oldActive = m_IsActiveSelf && m_HasActiveDesiredChildren;
            m_IsActiveSelf = (m_ActiveConditions == null || m_ActiveConditions.CheckCondition(false));
            bool newActive = m_IsActiveSelf && m_HasActiveDesiredChildren;

            if (oldActive != newActive)
            {
                // The parent may refuse; then m_IsActive and the children stay unchanged, though
                // m_IsActiveSelf keeps its new value.
                if (LayoutParent.TunnelActiveChanged(newActive))
                {
                    m_IsActive = newActive;

                    foreach (ILayoutNode node in m_LayoutNodes)
                    {
                        node.BubbleActiveChanged(newActive);
                    }

                    // Losing active also removes visibility, and removes editability only if the
                    // column was visible, because editable implies visible.
                    if (!newActive)
                    {
                        if (m_IsVisible)
                        {
                            LayoutParent.TunnelVisibleChanged(false);
                            m_IsVisible = false;

                            foreach (ILayoutNode node in m_LayoutNodes)
                            {
                                node.BubbleVisibleChanged(false);
                            }
                            OnPropertyChanged("IsVisible");

                            if (m_IsEditable)
                            {
                                LayoutParent.TunnelEditableChanged(false);
                                m_IsEditable = false;

                                foreach (ILayoutNode node in m_LayoutNodes)
                                {
                                    node.BubbleEditableChanged(false);
                                }
                                OnPropertyChanged("IsEditable");
                            }
                        }
                    }
                    else if (this.IsVisibleSelf && !m_IsVisible && m_HasVisibleDesiredChildren)
                    {
                        if (LayoutParent.TunnelVisibleChanged(true))
                        {
                            m_IsVisible = true;

                            foreach (ILayoutNode node in m_LayoutNodes)
                            {
                                node.BubbleVisibleChanged(true);
                            }
                            OnPropertyChanged("IsVisible");

                            if (this.IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                            {
                                if (LayoutParent.TunnelEditableChanged(true))
                                {
                                    m_IsEditable = true;

                                    foreach (ILayoutNode node in m_LayoutNodes)
                                    {
                                        node.BubbleEditableChanged(true);
                                    }
                                    OnPropertyChanged("IsEditable");
                                }
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Sets the visible status for this column
        /// </summary>
        internal void SetVisible()
        {
            // Same pattern as SetActive one level down. IsVisibleSelf already includes IsActive,
            // so a column whose IsActive is false cannot turn visible here.
            bool oldVisible = this.IsVisibleSelf && m_HasVisibleDesiredChildren;
            m_IsVisibleSelf = (m_VisibleConditions == null || m_VisibleConditions.CheckCondition(false));
            bool newVisible = this.IsVisibleSelf && m_HasVisibleDesiredChildren;

            if (oldVisible != newVisible)
            {
                if (LayoutParent.TunnelVisibleChanged(newVisible))
                {
                    m_IsVisible = newVisible;

                    foreach (ILayoutNode node in m_LayoutNodes)
                    {
                        node.BubbleVisibleChanged(newVisible);
                    }

                    OnPropertyChanged("IsVisible");

                    // Hiding forces editable off; the other branch tries to restore editable once
                    // visibility is granted.
                    if (!newVisible)
                    {
                        if (m_IsEditable)
                        {
                            LayoutParent.TunnelEditableChanged(false);
                            m_IsEditable = false;

                            foreach (ILayoutNode node in m_LayoutNodes)
                            {
                                node.BubbleEditableChanged(false);
                            }
                            OnPropertyChanged("IsEditable");
                        }
                    }
                    else if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                    {
                        if (LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;

                            foreach (ILayoutNode node in m_LayoutNodes)
                            {
                                // newVisible is true in this branch.
                                node.BubbleEditableChanged(newVisible);
                            }

                            OnPropertyChanged("IsEditable");
                        }
                    }

                }
            }
        }


        /// <summary>
        /// Sets the editable status for this column
        /// </summary>
        internal void SetEditable()
        {
            // Bottom of the chain: no dependent state to cascade, so only the parent is asked and
            // the children told.
            bool oldEditable = IsEditableSelf && m_HasEditableDesiredChildren;
            m_IsEditableSelf = (m_EditableConditions == null || m_EditableConditions.CheckCondition(false));
            bool newEditable = IsEditableSelf && m_HasEditableDesiredChildren;

            if (oldEditable != newEditable)
            {
                if (LayoutParent.TunnelEditableChanged(newEditable))
                {
                    m_IsEditable = newEditable;

                    foreach (ILayoutNode node in m_LayoutNodes)
                    {
                        node.BubbleEditableChanged(newEditable);
                    }

                    OnPropertyChanged("IsEditable");
                }
            }
        }

        /// <summary>
        /// Callbacks passed to the Condition objects; each re-runs only its own Set method.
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
        #endregion

        #region ILayoutNode

        /// <summary>
        /// Computed from the self flag and child desire, not from m_IsActive, so it reports what
        /// the column wants even when the parent refused. IsActiveDesired uses the same expression.
        /// </summary>
        public bool IsActive
        {
            get { return IsActiveSelf && m_HasActiveDesiredChildren; }
        }

        public bool IsActiveSelf
        {
            get { return m_IsActiveSelf; }
        }

        public bool IsActiveDesired
        {
            get { return IsActiveSelf && m_HasActiveDesiredChildren; }
        }

        public bool IsVisible
        {
            get { return IsActive && IsVisibleSelf && m_HasVisibleDesiredChildren; }
        }

        /// <summary>
        /// False for an inactive column whatever its own condition says.
        /// </summary>
        public bool IsVisibleSelf
        {
            get { return m_IsVisibleSelf && IsActive; }
        }

        public bool IsVisibleDesired
        {
            get { return IsActive && IsVisibleSelf && m_HasVisibleDesiredChildren; }
        }

        public bool IsEditable
        {
            get { return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren; }
        }

        /// <summary>
        /// False for a hidden column whatever its own condition says.
        /// </summary>
        public bool IsEditableSelf
        {
            get { return m_IsEditableSelf && IsVisible; }
        }

        public bool IsEditableDesired
        {
            get { return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren; }
        }

        /// <summary>
        /// Called by a child whose active desire changed; the result tells the child whether it may
        /// take the new state. Example: own condition true, m_IsActive false, and a child tunnels
        /// true. The flag is set, the parent is asked and, if it agrees, the column activates and
        /// returns true. With its own condition false, the third branch returns false, yet the
        /// desire flag stays set, so a later SetActive can activate.
        /// </summary>
        public bool TunnelActiveChanged(bool isChildActive)
        {
            if (isChildActive)
            {
                m_HasActiveDesiredChildren = true;
            }
            else
            {
                // A Column child updates its self flag before tunnelling, so this scan sees its
                // new state. With no active child left, the visible and editable desires are
                // cleared too, since neither can hold without active.
                bool isActive = false;

                foreach (ILayoutNode node in m_LayoutNodes)
                {
                    isActive = node.IsActiveDesired;
                    if (isActive) break;
                }

                if (!isActive)
                {
                    m_HasActiveDesiredChildren = false;
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }

            // Activation cascades upward to visible and editable where wanted but does not bubble
            // into the children.
            if (m_HasActiveDesiredChildren != false && IsActiveSelf && !m_IsActive)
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
                                }
                            }
                        }
                    }

                    return true;
                }
                return false;
            }
            else if (m_HasActiveDesiredChildren == false && m_IsActive)
            {
                // hide all
                LayoutParent.TunnelActiveChanged(false);
                // The parent's answers are ignored; deactivation proceeds and reports success.
                m_IsActive = false;

                LayoutParent.TunnelVisibleChanged(false);
                m_IsVisible = false;

                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;

                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");
                return true;
            }
            else if (isChildActive && !m_IsActive)
            {
                // The child wants to be active but this column is not, for example because its own
                // condition is false, so the child is refused.
                return false;
            }

            // Remaining cases need no change, such as a child reporting false while another child
            // still wants to be active.
            return true;
        }

        /// <summary>
        /// Called by the parent. When the column is active, a false clears all three cached states
        /// and tells the children each time. A true activates only if the column's own condition
        /// and at least one child want it. Visibility and editability are then requested through
        /// LayoutParent before being pushed down.
        /// </summary>
        public void BubbleActiveChanged(bool isParentActive)
        {
            if (!isParentActive && m_IsActive == true)
            {
                // the parent is telling us to become inactive

                m_IsActive = false;
                DoBubbleActive(false);

                m_IsVisible = false;
                OnPropertyChanged("IsVisible");
                DoBubbleVisible(false);

                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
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
                                DoBubbleEditable(true);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Pushes the active state to every child; each child decides for itself whether to change.
        /// </summary>
        private void DoBubbleActive(bool active)
        {
            foreach (ILayoutNode node in m_LayoutNodes)
            {
                node.BubbleActiveChanged(active);
            }
        }

        /// <summary>
        /// Mirrors TunnelActiveChanged one level down. A child losing visibility with no other
        /// visible child also clears the editable desire. A child asking to show is refused while
        /// this column stays hidden, for example because it is inactive.
        /// </summary>
        public bool TunnelVisibleChanged(bool isChildVisible)
        {
            if (isChildVisible)
            {
                m_HasVisibleDesiredChildren = true;
            }
            else
            {
                bool isVisible = false;

                foreach (ILayoutNode node in m_LayoutNodes)
                {
                    isVisible = node.IsVisibleDesired;
                    if (isVisible) break;
                }

                if (!isVisible)
                {
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }

            if (m_HasVisibleDesiredChildren != false && IsVisibleSelf && !m_IsVisible)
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
                        }
                    }

                    return true;
                }
                return false;
            }
            else if (m_HasVisibleDesiredChildren == false && m_IsVisible)
            {
                // hide all
                LayoutParent.TunnelVisibleChanged(false);
                // Parent answers are ignored; hiding also drops editability, because editable
                // implies visible.
                m_IsVisible = false;

                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;

                OnPropertyChanged("IsVisible");
                OnPropertyChanged("IsEditable");
                return true;
            }
            else if (isChildVisible && !m_IsVisible)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Hiding clears editable too before telling the children. Showing happens only when the
        /// column itself wants to show and some child wants to be visible; editable is then
        /// requested from the parent.
        /// </summary>
        public void BubbleVisibleChanged(bool isParentVisible)
        {
            if (!isParentVisible && m_IsVisible == true)
            {
                // the parent is telling us to become invisible

                m_IsVisible = false;
                OnPropertyChanged("IsVisible");

                m_IsEditable = false;
                OnPropertyChanged("IsEditable");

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
                        DoBubbleEditable(true);
                    }
                }
            }
        }

        /// <summary>
        /// Pushes the visible state to every child.
        /// </summary>
        private void DoBubbleVisible(bool visible)
        {
            foreach (ILayoutNode node in m_LayoutNodes)
            {
                node.BubbleVisibleChanged(visible);
            }
        }

        /// <summary>
        /// Last level of the chain: it tracks child desire and asks the parent, with no dependent
        /// state to cascade. A child asking for editable is refused while this column is not
        /// editable.
        /// </summary>
        public bool TunnelEditableChanged(bool isChildEditable)
        {
            if (isChildEditable)
            {
                m_HasEditableDesiredChildren = true;
            }
            else
            {
                bool isEditable = false;

                foreach (ILayoutNode node in m_LayoutNodes)
                {
                    isEditable = node.IsEditableDesired;
                    if (isEditable) break;
                }

                if (!isEditable)
                {
                    m_HasEditableDesiredChildren = false;
                }
            }

            if (m_HasEditableDesiredChildren != false && IsEditableSelf && !m_IsEditable)
            {
                if (LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
                    return true;
                }
                return false;
            }
            else if (m_HasEditableDesiredChildren == false && m_IsEditable)
            {
                // hide all
                LayoutParent.TunnelEditableChanged(false);
                m_IsEditable = false;

                OnPropertyChanged("IsEditable");
                return true;
            }
            else if (isChildEditable && !m_IsEditable)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Turning off needs only the column to be editable; turning on also needs its own
        /// condition and a child that wants editing.
        /// </summary>
        public void BubbleEditableChanged(bool isParentEditable)
        {
            if (!isParentEditable && m_IsEditable == true)
            {
                // the parent is telling us to become non editable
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

        /// <summary>
        /// Pushes the editable state to every child.
        /// </summary>
        private void DoBubbleEditable(bool editable)
        {
            foreach (ILayoutNode node in m_LayoutNodes)
            {
                node.BubbleEditableChanged(editable);
            }
        }
        #endregion

        public bool HasValidationErrors()
        {
            // Stops at the first child reporting errors; false for a column with no children.
            return m_LayoutNodes.Any(node => node.HasValidationErrors());
        }

        /// <summary>
        /// This functions returns the contents of the route in the answer file format
        /// </summary>
        /// <param name="format">The format used in the quested.</param>
        /// <returns>An contents of the route node in the answer file format.</returns>
        public XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode,
            Dictionary<Guid, string> providedData)
        {
            // The column adds no element of its own: it flattens each child's elements in child
            // order and returns an empty array when there are no children.
            List<XElement> retVal = new List<XElement>();

            foreach (ILayoutNode node in m_LayoutNodes)
            {
                retVal.AddRange(node.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData));                
            }

            return retVal.ToArray();
        }

        protected void OnPropertyChanged(string name)
        {
            // Copying the delegate first means a concurrent unsubscribe between the null check and
            // the call cannot leave a null handler.
            PropertyChangedEventHandler handler = m_PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }

        public Page FindPage()
        {
            // Delegates upward, so LayoutParent must be set.
            return LayoutParent.FindPage();
        }

        public ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            // The copy shares ColumnModel with this column. It is passed to addFunction before its
            // children are cloned, so the caller holds it by the time CloneInit runs.
            var column = new Column();
            column.LayoutParent = layoutParent;
            column.ColumnModel = this.ColumnModel;
            addFunction(column);

            column.CloneInit(ColumnModel, layoutRepeatParent, m_IsActive, m_IsActiveSelf, m_IsVisible, m_IsVisibleSelf, m_IsEditable, m_IsEditableSelf, 
                m_HasActiveDesiredChildren, m_HasVisibleDesiredChildren, m_HasEditableDesiredChildren, wizardFragment, m_ActiveConditions, m_VisibleConditions,
                m_EditableConditions, m_LayoutNodes);
            return column;
        }

        public void Cleanup()
        {
            // Children are cleaned first; then every PropertyChanged subscriber is dropped, so
            // later state changes notify nobody.
            foreach (ILayoutNode node in Children)
            {
                node.Cleanup();
            }
            m_PropertyChanged = null;
        }
    }
}
