/*
 * Represents one tab page in a wizard's layout tree: it builds its child layout nodes from a
 * design model and tracks three chained states (active, then visible, then editable), where each
 * later state requires the one before it. Each state combines the page's own condition result (the
 * "Self" flag) with whether any child wants that state (the "HasDesiredChildren" flag). SetActive,
 * SetVisible and SetEditable re-evaluate conditions, the Tunnel methods carry a child's request up
 * to LayoutParent (which may refuse it), and the Bubble methods push a parent's change down to
 * every child. Conditions call back into the Set methods when their inputs change. Validation,
 * defaults, serialization and cleanup are forwarded to each child in list order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Linq;
using System.Linq;
using Cybevex.Common.Extensions;

using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Represents a single TabPage in a Wizard.
    /// </summary>
    [Serializable]
    public class TabPage : IContainer, ILayoutNode, INotifyPropertyChanged
    {
        /// <summary>
        /// Applied states. The public IsActive, IsVisible and IsEditable getters recompute their
        /// values from the Self and desired flags; these fields record what was last applied, so
        /// the Tunnel and Bubble methods can detect a transition and skip repeated work.
        /// </summary>
        private bool m_IsActive = false;
        /// <summary>
        /// Latest result of the page's own conditions; SetActive, SetVisible and SetEditable set
        /// each one to true when the matching condition is null.
        /// </summary>
        private bool m_IsActiveSelf = false;
        private bool m_IsVisible = false;
        private bool m_IsVisibleSelf = false;
        private bool m_IsEditable = false;
        private bool m_IsEditableSelf = false;
        /// <summary>
        /// Set to true when a child tunnels a true request, and cleared only when a false request
        /// finds that no child still wants the state. All start false, so a new page is neither
        /// active, visible nor editable until a child asks for it.
        /// </summary>
        private bool m_HasActiveDesiredChildren = false;
        private bool m_HasVisibleDesiredChildren = false;
        private bool m_HasEditableDesiredChildren = false;
        /// <summary>
        /// Child nodes in model order, filled either by the model constructor or by the Clone
        /// callbacks in CloneInit.
        /// </summary>
        private List<ILayoutNode> m_LayoutNodes = null;
        /// <summary>
        /// A null condition means the page's own part of that state counts as true.
        /// </summary>
        private Condition m_ActiveConditions = null;
        private Condition m_VisibleConditions = null;
        private Condition m_EditableConditions = null;

        /// <summary>
        /// Kept out of serialization so subscribers are not serialized along with the
        /// [Serializable] page; the custom PropertyChanged accessors below wrap this field.
        /// </summary>
        [field: NonSerialized]
        private event PropertyChangedEventHandler m_PropertyChanged;

        #region Properties

        /// <summary>
        /// The model that this TabPage is based on.
        /// </summary>
        public Design.TabPage TabPageModel { get; set; }

        public WizardFragment WizardFragment { get; set; }

        public RepeatRow LayoutRepeatParent { get; set; }

        public Guid TabPageGuid
        {
            // Reads through TabPageModel, so this throws NullReferenceException while the model is
            // unset, as it is on a page made by the parameterless constructor before CloneInit
            // runs.
            get { return TabPageModel.TabPageGuid; }
        }

        public IContainer LayoutParent { get; set; }

        /// <summary>
        /// ObjectId is an alias for the model's TabPageGuid, so setting it writes into the design
        /// model object held by TabPageModel.
        /// </summary>
        Guid ILayoutNode.ObjectId
        {
            get { return TabPageModel.TabPageGuid; }
            set { TabPageModel.TabPageGuid = value; }
        }

        #endregion

        /// <summary>
        /// Used by Clone: model, fragment and conditions stay unset until CloneInit fills them.
        /// </summary>
        public TabPage()
        {
            m_LayoutNodes = new List<ILayoutNode>();
        }

        public TabPage(Design.TabPage tabPageModel, WizardFragment wizardFragment, 
            RepeatRow layoutRepeatParent, IContainer layoutParent)
        {
            TabPageModel = tabPageModel;
            WizardFragment = wizardFragment;
            LayoutRepeatParent = layoutRepeatParent;
            LayoutParent = layoutParent;

            // Sized up front to the model's child count, since exactly one node is added per model
            // child below.
            m_LayoutNodes = new List<ILayoutNode>(tabPageModel.Children.Count);
            // Each condition receives the repeat parent and a callback; when the condition
            // changes, the callback re-runs the matching Set method on this page.
            if (tabPageModel.ActiveConditions != null)
            {
                m_ActiveConditions =
                    new Condition(tabPageModel.ActiveConditions, layoutRepeatParent, ActiveConditionChanged);
            }

            if (tabPageModel.VisibleConditions != null)
            {
                m_VisibleConditions =
                    new Condition(tabPageModel.VisibleConditions, layoutRepeatParent, VisibleConditionChanged);
            }

            if (tabPageModel.EditableConditions != null)
            {
                m_EditableConditions = 
                    new Condition(tabPageModel.EditableConditions, layoutRepeatParent, EditableConditionChanged);
            }

            // Children are created after the conditions and receive this page as their layout
            // parent; LayoutNodeFactory chooses the node type from each sub-model.
            foreach (var subModel in tabPageModel.Children)
            {
                ILayoutNode node = LayoutNodeFactory.Create(subModel, WizardFragment, layoutRepeatParent, this);
                m_LayoutNodes.Add(node);
            }
        }

        internal void CloneInit(Design.TabPage tabPageModel, RepeatRow layoutRepeatParent,
             bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf, bool isEditable,
             bool isEditableSelf, bool hasActiveDesiredChildren, bool hasVisibleDesiredChildren, bool hasEditableDesiredChildren,
             WizardFragment wizardFragment, Condition activeConditions, Condition visibleConditions, 
             Condition editableConditions, List<ILayoutNode> layoutNodes)
        {
            // State flags are copied as they are, so a clone starts in the same computed state
            // without re-evaluating conditions or tunnelling to its parent.
            TabPageModel = tabPageModel;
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

            // Conditions are cloned against the new repeat parent and bound to this page's
            // callbacks, so the clone reacts to changes in its own conditions.
            if (activeConditions != null) m_ActiveConditions =
                (Condition)activeConditions.Clone(layoutRepeatParent, ActiveConditionChanged);

            if (visibleConditions != null) m_VisibleConditions =
                (Condition)visibleConditions.Clone(layoutRepeatParent, VisibleConditionChanged);

            if (editableConditions != null) m_EditableConditions =
                (Condition)editableConditions.Clone(layoutRepeatParent, EditableConditionChanged);

            // Each child clones itself with this page as parent and adds itself through the
            // callback, which keeps m_LayoutNodes in the source order.
            foreach (ILayoutNode node in layoutNodes)
            {
                node.Clone(WizardFragment, this,
                    layoutRepeatParent, (ILayoutNode newNode) =>
                    {
                        m_LayoutNodes.Add(newNode);
                    });
            }
        }
        
        /// <summary>
        /// Property Changed Event - INotifyPropertyChanged
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                // A handler that is already in the invocation list is ignored, so subscribing
                // twice still gives only one notification per change. Delegate equality compares
                // both target and method.
                if ((m_PropertyChanged == null) ||
                    (m_PropertyChanged.GetInvocationList().Contains(value) == false))
                {    
                    m_PropertyChanged = (PropertyChangedEventHandler)System.Delegate.Combine(m_PropertyChanged, value);
                }
            }
            remove
            {
                // Delegate.Remove drops the last matching entry and leaves the list unchanged when
                // the handler is absent.
                m_PropertyChanged = (PropertyChangedEventHandler)System.Delegate.Remove(m_PropertyChanged, value);
            }
        }

        #region Public Methods

        public IEnumerable<ILayoutNode> Children
        {
            get
            {
                // Returns the live list itself, so callers see later additions.
                return m_LayoutNodes;
            }
        }

        /// <summary>
        /// Checks the validity of all child <see cref="ILayoutNode" />s.
        /// </summary>
        public bool Validate(bool selectTab = true)
        {
            // Every child is validated even after one fails, so each child gets a chance to report
            // its own errors; selectTab is passed through unchanged.
            bool isValid = true;

            foreach (ILayoutNode layoutNode in m_LayoutNodes)
            {
                if (!layoutNode.Validate(selectTab)) isValid = false;
            }

            return isValid;
        }

        /// <summary>
        /// Sets the defaults for all <see cref="ILayoutNode" /> items attached to controls in this
        /// TabPage either directly or indirectly.
        /// </summary>
        public void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            // LayoutParent must be a TabGroup, or the cast throws InvalidCastException. Conditions
            // are bound to the group's WizardFragment and the current page before they are
            // evaluated below.
            if (m_ActiveConditions != null)
                m_ActiveConditions.SetParents(((TabGroup)LayoutParent).WizardFragment, this, currentPage, true);

            if (m_VisibleConditions != null)
                m_VisibleConditions.SetParents(((TabGroup)LayoutParent).WizardFragment, this, currentPage, true);

            if (m_EditableConditions != null)
                m_EditableConditions.SetParents(((TabGroup)LayoutParent).WizardFragment, this, currentPage, true);

            // The order matters: visible reads IsActive and editable reads IsVisible, so each step
            // needs the one before it to be up to date. Children receive their defaults only after
            // the page's own state is set.
            SetActive();
            SetVisible();
            SetEditable();

            foreach (ILayoutNode layoutNode in m_LayoutNodes)
            {
                layoutNode.SetDefaults(currentPage, defaultInfo);
            }
        }

        internal void SetActive()
        {
            // Captures the combined value before the condition is re-evaluated; only a change in
            // that value goes any further. Example: self true and desired true gives true; the
            // condition now returns false, so changed is false, the parent is told false, and the
            // children are deactivated.
            bool parentChange = m_IsActiveSelf && m_HasActiveDesiredChildren;
            m_IsActiveSelf = (m_ActiveConditions == null || m_ActiveConditions.CheckCondition(false));
            Boolean changed = m_IsActiveSelf && m_HasActiveDesiredChildren;

            //Check we're allowed to update active, as we may have bubbled up to somewhere that is not yet active
            if ((parentChange != changed) && LayoutParent.TunnelActiveChanged(changed))
            {
                // Runs only when the parent accepted the change; a refused change leaves the
                // applied state as it was.
                m_IsActive = changed;

                foreach (ILayoutNode layoutNode in m_LayoutNodes)
                {
                    layoutNode.BubbleActiveChanged(changed);
                }

                // Deactivation cascades: visible and then editable are switched off, the parent is
                // told, the children are told, and a notification is raised for each.
                if (!changed)
                {
                    if (m_IsVisible)
                    {
                        LayoutParent.TunnelVisibleChanged(false);
                        m_IsVisible = false;

                        foreach (ILayoutNode layoutNode in m_LayoutNodes)
                        {
                            layoutNode.BubbleVisibleChanged(false);
                        }

                        OnPropertyChanged("IsVisible");

                        if (m_IsEditable)
                        {
                            LayoutParent.TunnelEditableChanged(false);
                            m_IsEditable = false;

                            foreach (ILayoutNode layoutNode in m_LayoutNodes)
                            {
                                layoutNode.BubbleEditableChanged(false);
                            }

                            OnPropertyChanged("IsEditable");
                        }
                    }
                }
                else
                {
                    // Reactivation restores visibility only if the page's own visible condition
                    // holds, a child wants visible and the parent allows it. Editable is retried
                    // only inside this branch because it needs visible.
                    if (IsVisibleSelf && !m_IsVisible && m_HasVisibleDesiredChildren && LayoutParent.TunnelVisibleChanged(true))
                    {
                        m_IsVisible = true;

                        foreach (ILayoutNode layoutNode in m_LayoutNodes)
                        {
                            layoutNode.BubbleVisibleChanged(true);
                        }

                        OnPropertyChanged("IsVisible");

                        if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren && LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;

                            foreach (ILayoutNode layoutNode in m_LayoutNodes)
                            {
                                layoutNode.BubbleEditableChanged(true);
                            }

                            OnPropertyChanged("IsEditable");
                        }
                    }
                }
            }
        }

        internal void SetVisible()
        {
            // IsVisibleSelf already includes IsActive, so on an inactive page both values are
            // false and nothing happens. Example: with m_IsVisibleSelf true and a visible child
            // but IsActive false, parentChange and changed are both false.
            bool parentChange = IsVisibleSelf && m_HasVisibleDesiredChildren;
            m_IsVisibleSelf = (m_VisibleConditions == null || m_VisibleConditions.CheckCondition(false));
            Boolean changed = IsVisibleSelf && m_HasVisibleDesiredChildren;

            //Check we're allowed to update visible, as we may have bubbled up to somewhere that is not yet visible
            if ((parentChange != changed) && LayoutParent.TunnelVisibleChanged(changed))
            {
                m_IsVisible = changed;

                foreach (ILayoutNode layoutNode in m_LayoutNodes)
                {
                    layoutNode.BubbleVisibleChanged(changed);
                }

                OnPropertyChanged("IsVisible");

                // Hiding the page also switches editable off, tells the parent and pushes false to
                // the children.
                if (!changed)
                {
                    if (m_IsEditable)
                    {
                        LayoutParent.TunnelEditableChanged(false);
                        m_IsEditable = false;

                        foreach (ILayoutNode layoutNode in m_LayoutNodes)
                        {
                            layoutNode.BubbleEditableChanged(false);
                        }

                        OnPropertyChanged("IsEditable");
                    }
                }
                else if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren && LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;

                    foreach (ILayoutNode layoutNode in m_LayoutNodes)
                    {
                        layoutNode.BubbleEditableChanged(changed);
                    }

                    OnPropertyChanged("IsEditable");
                }
            }
        }

        internal void SetEditable()
        {
            // IsEditableSelf includes IsVisible, so a hidden page never changes its editable state
            // here.
            bool parentChange = IsEditableSelf && m_HasEditableDesiredChildren;
            m_IsEditableSelf = (m_EditableConditions == null || m_EditableConditions.CheckCondition(false));
            Boolean changed = IsEditableSelf && m_HasEditableDesiredChildren;

            //Check we're allowed to update editable, as we may have bubbled up to somewhere that is not yet editable
            if ((parentChange != changed) && LayoutParent.TunnelEditableChanged(changed))
            {
                m_IsEditable = changed;

                foreach (ILayoutNode layoutNode in m_LayoutNodes)
                {
                    layoutNode.BubbleEditableChanged(changed);
                }

                OnPropertyChanged("IsEditable");
            }
        }

        /// <summary>
        /// Callbacks handed to the Condition objects in the constructor and in CloneInit.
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

        public bool IsActive
        {
            get
            {
                // Computed from the flags rather than m_IsActive; IsActiveDesired returns the same
                // value.
                return IsActiveSelf && m_HasActiveDesiredChildren;
            }
        }

        public bool IsActiveSelf
        {
            get
            {
                return m_IsActiveSelf;
            }
        }

        public bool IsActiveDesired
        {
            get
            {
                return IsActiveSelf && m_HasActiveDesiredChildren;
            }
        }

        public bool IsVisible
        {
            get
            {
                // Requires active: IsVisibleSelf already includes IsActive, so visible implies
                // active, and IsEditable in turn implies visible.
                return IsActive && IsVisibleSelf && m_HasVisibleDesiredChildren;
            }
        }

        public bool IsVisibleSelf
        {
            get
            {
                // Combines the page's own condition with active, so the Self flags of later states
                // cannot be true while an earlier state is off.
                return m_IsVisibleSelf && IsActive;
            }
        }

        public bool IsVisibleDesired
        {
            get
            {
                return IsActive && IsVisibleSelf && m_HasVisibleDesiredChildren;
            }
        }

        public bool IsEditable
        {
            get
            {
                return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren;
            }
        }

        public bool IsEditableSelf
        {
            get
            {
                // Combines the page's own editable condition with IsVisible, so it is false
                // whenever the page is hidden.
                return m_IsEditableSelf && IsVisible;
            }
        }

        public bool IsEditableDesired
        {
            get
            {
                return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren;
            }
        }

        public bool TunnelActiveChanged(bool isChildActive)
        {
            // A child reports its active state. A true report marks the page as wanted; a false
            // report triggers a scan of the children.
            if (isChildActive)
            {
                m_HasActiveDesiredChildren = true;
            }
            else
            {
                bool visibleChild = false;
                // Stops at the first child that still wants active. If none does, all three
                // desired flags are cleared, because visible and editable cannot be wanted without
                // active.
                foreach (ILayoutNode layoutNode in m_LayoutNodes)
                {
                    visibleChild = layoutNode.IsActiveDesired;
                    if (visibleChild) break;
                }

                if (!visibleChild)
                {
                    m_HasActiveDesiredChildren = false;
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }

            // Newly wanted and allowed by the page's own condition, but not yet applied: ask the
            // parent, and on success also try visible and then editable. The parent's answer is
            // returned, so false tells the child that it was blocked.
            if (m_HasActiveDesiredChildren && IsActiveSelf && !m_IsActive)
            {
                if (LayoutParent.TunnelActiveChanged(true))
                {
                    m_IsActive = true;

                    if (IsVisibleSelf && !m_IsVisible && m_HasVisibleDesiredChildren && LayoutParent.TunnelVisibleChanged(true))
                    {
                        m_IsVisible = true;
                        OnPropertyChanged("IsVisible");

                        if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren && LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;
                            OnPropertyChanged("IsEditable");
                        }
                    }

                    return true;
                }

                return false;
            }
            else if (!m_HasActiveDesiredChildren && m_IsActive)
            {
                LayoutParent.TunnelActiveChanged(false);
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
                return false;
            }

            return true;
        }

        public void BubbleActiveChanged(bool isParentActive)
        {
            // Parent deactivated while this page is active: switch all three states off and push
            // each one down to the children.
            if (!isParentActive && m_IsActive)
            {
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
            foreach (ILayoutNode layoutNode in m_LayoutNodes)
            {
                layoutNode.BubbleActiveChanged(active);
            }
        }

        /// <summary>
        /// If a child application node is visible, all parents must be visible 
        /// </summary>
        /// <returns>True if parents did not block the tunnel, false otherwise.</returns>
        public bool TunnelVisibleChanged(bool isChildVisible)
        {
            // Same pattern as TunnelActiveChanged for one state lower. When no child still wants
            // visible, the visible and editable desired flags are cleared but the active desired
            // flag is kept.
            if (isChildVisible)
            {
                m_HasVisibleDesiredChildren = true;
            }
            else
            {
                bool visibleChild = false;
                foreach (ILayoutNode layoutNode in m_LayoutNodes)
                {
                    visibleChild = layoutNode.IsVisibleDesired;
                    if (visibleChild) break;
                }

                if (!visibleChild)
                {
                    m_HasVisibleDesiredChildren = false;
                    m_HasEditableDesiredChildren = false;
                }
            }

            // The parent is asked first, and editable is retried only after visibility has been
            // granted.
            if (m_HasVisibleDesiredChildren && IsVisibleSelf && !m_IsVisible)
            {
                if (LayoutParent.TunnelVisibleChanged(true))
                {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");

                    if (m_HasEditableDesiredChildren && IsEditableSelf && !m_IsEditable && LayoutParent.TunnelEditableChanged(true))
                    {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
                    }

                    return true;
                }

                return false;
            }
            else if (!m_HasVisibleDesiredChildren && m_IsVisible)
            {
                LayoutParent.TunnelVisibleChanged(false);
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
        /// If all children are not visible, parents are not required to be visible
        /// </summary>
        public void BubbleVisibleChanged(bool isParentVisible)
        {
            // The page's own flags are set and notified before the children are updated, so
            // handlers see this page's new state first.
            if (!isParentVisible && m_IsVisible)
            {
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
            foreach (ILayoutNode layoutNode in m_LayoutNodes)
            {
                layoutNode.BubbleVisibleChanged(visible);
            }
        }

        public bool TunnelEditableChanged(bool isChildEditable)
        {
            // The last link of the chain: only the editable desired flag is touched, and the page
            // asks the parent before turning editable on.
            if (isChildEditable)
            {
                m_HasEditableDesiredChildren = true;
            }
            else
            {
                bool editableChild = false;
                foreach (ILayoutNode layoutNode in m_LayoutNodes)
                {
                    editableChild = layoutNode.IsEditableDesired;
                    if (editableChild) break;
                }

                if (!editableChild)
                {
                    m_HasEditableDesiredChildren = false;
                }
            }

            if (m_HasEditableDesiredChildren && IsEditableSelf && !m_IsEditable)
            {
                if (LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
                    return true;
                }

                return false;
            }
            else if (!m_HasEditableDesiredChildren && m_IsEditable)
            {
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

        public void BubbleEditableChanged(bool isParentEditable)
        {
            // Only changes when the state actually flips or can be applied; otherwise the call is
            // ignored and nothing is passed on to the children.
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
            foreach (ILayoutNode layoutNode in m_LayoutNodes)
            {
                layoutNode.BubbleEditableChanged(editable);
            }
        }

        /// <summary>
        /// Checks whether there are any validation errors attached
        /// to this TabPage.
        /// </summary>
        public bool HasValidationErrors()
        {
            // Any stops at the first child with errors, so unlike Validate, the later children are
            // not checked.
            return m_LayoutNodes.Any(node => node.HasValidationErrors());
        }

        /// <summary>
        /// Serializes the data of all attached controls.
        /// </summary>
        /// <returns>An array of serialized elements
        /// of all attached controls.</returns>
        public XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData)
        {
            // Child output is concatenated in child order; the page adds no element of its own.
            List<XElement> serializedNodes = new List<XElement>();

            foreach (ILayoutNode child in m_LayoutNodes)
            {
                serializedNodes.AddRange(child.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData));
            }

            return serializedNodes.ToArray();
        }

        #endregion

        /// <summary>
        /// Raise the property changed event.
        /// </summary>
        /// <param name="name">The name of the property that has changed.</param>
        protected void OnPropertyChanged(string name)
        {
            // Copying to a local before the null check keeps a concurrent unsubscribe from
            // clearing the field between the check and the call.
            PropertyChangedEventHandler handler = m_PropertyChanged;

            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }

        #region IContainer Members

        public bool IsSelected
        {
            get
            {
                // ActivePage is an index into the group's TabPages. A page missing from that list
                // gives an index of -1.
                TabGroup container = (TabGroup)this.LayoutParent;
                return container.ActivePage == container.TabPages.IndexOf(this);
            }
            set
            {
                TabGroup container = (TabGroup)this.LayoutParent;
                // In an accordion, deselecting the open page sets ActivePage to -1 so no page is
                // open. In other display types, setting false leaves ActivePage unchanged.
                if (container.TabGroupModel.DisplayType == Cybevex.Model.TabGroupDisplayType.Accordion && this.IsSelected && !value)
                {
                    container.ActivePage = -1;
                }
                else if (value)
                {
                    container.ActivePage = container.TabPages.IndexOf(this);
                }
                // Raised for every assignment, including one that changes nothing.
                OnPropertyChanged("IsSelected");
            }
        }

        public Page FindPage()
        {
            // Delegates up the layout tree until some container resolves the page.
            return this.LayoutParent.FindPage();
        }

        #endregion

        #region ILayoutNode Members

        public ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, 
            RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            // The new page gets its parent and is added through addFunction before CloneInit
            // builds its children and conditions, so it is already in the parent's list while its
            // own subtree is filled.
            TabPage newNode = new TabPage();
            newNode.LayoutParent = layoutParent;
            addFunction(newNode);
            newNode.CloneInit(TabPageModel, layoutRepeatParent, m_IsActive, m_IsActiveSelf, m_IsVisible, m_IsVisibleSelf, m_IsEditable,
                m_IsEditableSelf, m_HasActiveDesiredChildren, m_HasVisibleDesiredChildren, m_HasEditableDesiredChildren, wizardFragment, m_ActiveConditions, 
                m_VisibleConditions, m_EditableConditions, m_LayoutNodes);
            return newNode;
        }

        public void Cleanup()
        {
            // Children are cleaned first, then all PropertyChanged subscribers are dropped so no
            // further notifications reach them.
            foreach (ILayoutNode node in this.Children)
            {
                node.Cleanup();
            }
            m_PropertyChanged = null;
        }
        #endregion
    }
}
