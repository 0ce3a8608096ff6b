        /*
         * Models the runtime state of a wizard tab group: a container of TabPage nodes built from
         * a design-time TabGroup that tracks three cascading states, active, visible and editable.
         * Each state combines the group's own Condition result with a flag saying that at least
         * one page wants that state, and visible also requires active while editable requires
         * visible. Changes coming up from pages arrive through the Tunnel methods, which update
         * those flags and ask LayoutParent to accept the change. Changes coming down from the
         * parent arrive through the Bubble methods, which are forwarded to every page. SetDefaults
         * binds the conditions and evaluates active, visible and editable in that order, while
         * validation, serialization, cloning and cleanup are delegated to the pages in list order.
         */
        using System;
        using System.Collections.Generic;
        using System.Linq;
        using System.Xml.Linq;
        using System.ComponentModel;
        using Cybevex.Model;
        
        namespace Cybevex.QAWizard
        {
            [Serializable]
            public class TabGroup : ILayoutNode, IContainer, INotifyPropertyChanged
            {
                /// <summary>
                /// The state last agreed with LayoutParent through a Tunnel call or pushed down by
                /// a Bubble call; the public IsActive getter computes its value afresh from
                /// m_IsActiveSelf and m_HasActiveDesiredChildren instead of reading this field, and
                /// the same holds for m_IsVisible and m_IsEditable.
                /// </summary>
                private bool m_IsActive;
                /// <summary>
                /// The result of the group's own condition for each state, set by SetActive,
                /// SetVisible and SetEditable; it is true whenever the matching Condition is null.
                /// </summary>
                private bool m_IsActiveSelf;
                private bool m_IsVisible;
                private bool m_IsVisibleSelf;
                private bool m_IsEditable;
                private bool m_IsEditableSelf;
                /// <summary>
                /// True when at least one page reports that it wants the state; set by the Tunnel
                /// methods when a page turns on, and recomputed by scanning the pages when a page
                /// turns off.
                /// </summary>
                private bool m_HasActiveDesiredChildren;
                private bool m_HasVisibleDesiredChildren;
                private bool m_HasEditableDesiredChildren;
                /// <summary>
                /// Runtime wrappers around the design model's condition trees, null when the model
                /// defines none; each one calls back into the matching Set method when it changes.
                /// </summary>
                private Condition m_ActiveConditions;
                private Condition m_VisibleConditions;
                private Condition m_EditableConditions;
                /// <summary>
                /// Zero-based index of the selected page, kept next to the highest index ever
                /// selected.
                /// </summary>
                private int m_ActivePage;
                private int m_MaximumVisitedTabIndex;
                /// <summary>
                /// Excluded from serialization; the list is filled by the constructor or by
                /// CloneInit.
                /// </summary>
                [NonSerialized]
                private List<TabPage> m_TabPages = new List<TabPage>();
        
                /// <summary>
                /// The design-time definition this runtime group is built from; it also supplies
                /// the group's ObjectId.
                /// </summary>
                public Cybevex.QAWizard.Design.TabGroup TabGroupModel { get; set; }
                public RepeatRow LayoutRepeatParent { get; set; }
                public IContainer LayoutParent { get; set; }
                public WizardFragment WizardFragment { get; set; }
                
                /// <summary>
                /// Subscribers are not serialized with the group.
                /// </summary>
                [field: NonSerialized()]
                private event PropertyChangedEventHandler m_PropertyChanged;
        
                /// <summary>
                /// Starts at -1 after the public constructor so that no tab counts as visited; it
                /// raises PropertyChanged on every set, even when the value does not change.
                /// </summary>
                public int MaximumVisitedTabIndex
                {
                    get { return m_MaximumVisitedTabIndex; }
                    set
                    {
                        m_MaximumVisitedTabIndex = value;
                        OnPropertyChanged("MaximumVisitedTabIndex");
                    }
                }
        
                /// <summary>
                /// Reads and writes the GUID stored on the design model, so a clone that shares
                /// TabGroupModel also reports the same ObjectId.
                /// </summary>
                Guid ILayoutNode.ObjectId
                {
                    get { return TabGroupModel.TabGroupGuid; }
                    set { TabGroupModel.TabGroupGuid = value; }
                }
        
                /// <summary>
                /// Only raises MaximumVisitedTabIndex and never lowers it: selecting page 2 and
                /// then page 0 leaves the maximum at 2. No change event is raised for ActivePage
                /// itself.
                /// </summary>
                public int ActivePage
                {
                    get { return m_ActivePage; }
                    set
                    {
                        if (value > MaximumVisitedTabIndex)
                        {
                            MaximumVisitedTabIndex = value;
                        }
        
                        m_ActivePage = value;
                    }
                }
        
                public TabGroup()
                {
                }
        
                /// <summary>
                /// Builds the runtime tree from the design model: it wraps each non-null condition
                /// with a callback into the matching Set method and creates one TabPage per model
                /// child, with this group as their layout parent.
                /// </summary>
                public TabGroup(Cybevex.QAWizard.Design.TabGroup tabGroupModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
                {
                    TabGroupModel = tabGroupModel;
                    WizardFragment = wizardFragment;
                    LayoutRepeatParent = layoutRepeatParent;
                    LayoutParent = layoutParent;
                    if (tabGroupModel.ActiveConditions != null)
                    {
                        m_ActiveConditions = new Condition(tabGroupModel.ActiveConditions, layoutRepeatParent, ActiveConditionChanged);
                    }
        
                    if (tabGroupModel.VisibleConditions != null)
                    {
                        m_VisibleConditions = new Condition(tabGroupModel.VisibleConditions, layoutRepeatParent, VisibleConditionChanged);
                    }
        
                    if (tabGroupModel.EditableConditions != null)
                    {
                        m_EditableConditions = new Condition(tabGroupModel.EditableConditions, layoutRepeatParent, EditableConditionChanged);
                    }
        
                    // Every design child is cast to Design.TabPage, so a child of any other type
                    // throws InvalidCastException here.
                    foreach (Design.ILayoutNode child in tabGroupModel.Children)
                    {
                        m_TabPages.Add(new TabPage((Design.TabPage)child, wizardFragment, layoutRepeatParent, this));
                    }
        
                    // No handler can be attached yet, so this change event is not observed.
                    MaximumVisitedTabIndex = -1;
                }
        
                /// <summary>
                /// Fills a group created by Clone. The nine state flags are copied as they are,
                /// without evaluating the conditions again, so the copy starts in exactly the state
                /// the source was in.
                /// </summary>
                internal void CloneInit(Cybevex.QAWizard.Design.TabGroup tabGroupModel, RepeatRow layoutRepeatParent, 
                    bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf, bool isEditable, bool isEditableSelf,
                    bool hasActiveDesiredChildren, bool hasVisibleDesiredChildren, bool hasEditableDesiredChildren, 
                    WizardFragment wizardFragment, Condition activeConditions, Condition visibleConditions, Condition editableConditions, 
                    List<TabPage> layoutNodes)
                {
                    TabGroupModel = tabGroupModel;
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
                    // Each condition is cloned against the new repeat parent and wired to this new
                    // instance's callbacks, so changes in the copy do not drive the source group.
                    if (activeConditions != null)
                    {
                        m_ActiveConditions = (Condition) activeConditions.Clone(layoutRepeatParent, ActiveConditionChanged);
                    }
        
                    if (visibleConditions != null)
                    {
                        m_VisibleConditions = (Condition) visibleConditions.Clone(layoutRepeatParent, VisibleConditionChanged);
                    }
        
                    if (editableConditions != null)
                    {
                        m_EditableConditions = (Condition) editableConditions.Clone(layoutRepeatParent, EditableConditionChanged);
                    }
        
                    foreach (TabPage childNode in layoutNodes)
                    {
                        // Each source page clones itself with this group as parent, and the
                        // delegate appends each page clone to m_TabPages in the order the clones
                        // are reported.
                        childNode.Clone(wizardFragment, this, layoutRepeatParent, delegate(ILayoutNode newTab) { m_TabPages.Add((TabPage)newTab); });
                    }
                }
        
                /// <summary>
                /// A handler already in the invocation list is not added again, so subscribing the
                /// same handler twice still leads to one call per change. Removal goes straight to
                /// the field.
                /// </summary>
                public event PropertyChangedEventHandler PropertyChanged
                {
                    add
                    {
                        if ((m_PropertyChanged == null) || !m_PropertyChanged.GetInvocationList().Contains(value))
                        {
                            m_PropertyChanged += value;
                        }
                    }
        
                    remove { m_PropertyChanged -= value; }
                }
        
                public List<TabPage> TabPages
                {
                    get { return m_TabPages; }
                }
        
                /// <summary>
                /// Builds a new filtered list on each read, so changes to it do not affect the
                /// group.
                /// </summary>
                public List<TabPage> VisibleTabPages
                {
                    get { return m_TabPages.Where(x => x.IsVisible).ToList(); }
                }
                
                #region IContainer Members
        
                /// <summary>
                /// Returns the live page list, not a copy.
                /// </summary>
                public IEnumerable<ILayoutNode> Children
                {
                    get { return m_TabPages; }
                }
        
                /// <summary>
                /// Validates every page, even after one fails, so that every page gets its own
                /// validation pass. When selectTab is true only the first failing page is selected:
                /// with pages 0 valid, 1 invalid and 2 invalid, page 1 is selected and the result
                /// is false.
                /// </summary>
                public bool Validate(bool selectTab = true)
                {
                    bool pageValid = true;
                    bool selectTabs = true;
        
                    foreach (ILayoutNode node in m_TabPages)
                    {
                        if (!node.Validate(selectTab))
                        {
                            if (selectTab && selectTabs)
                            {
                                ((TabPage) node).IsSelected = true;
                                selectTabs = false;
                            }
        
                            pageValid = false;
                        }
                    }
        
                    return pageValid;
                }
        
                /// <summary>
                /// Conditions are bound to the fragment, this group and the current page before
                /// they are evaluated. The group's states are then computed from the
                /// desired-children flags as they stand at that point, and only after that do the
                /// pages receive their defaults.
                /// </summary>
                public void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
                {
                    if (m_ActiveConditions != null)
                    {
                        m_ActiveConditions.SetParents(WizardFragment, this, currentPage, true);
                    }
                    if (m_VisibleConditions != null)
                    {
                        m_VisibleConditions.SetParents(WizardFragment, this, currentPage, true);
                    }
                    if (m_EditableConditions != null)
                    {
                        m_EditableConditions.SetParents(WizardFragment, this, currentPage, true);
                    }
                    // Order matters: IsVisibleSelf depends on IsActive and IsEditableSelf depends
                    // on IsVisible, so each later step reads the state the step before it
                    // produced.
                    SetActive();
                    SetVisible();
                    SetEditable();

                    foreach (TabPage node in m_TabPages)
                    {
                        node.SetDefaults(currentPage, defaultInfo);
                    }
                }
        
                /// <summary>
                /// Re-evaluates the active condition and acts only when the combined value changes
                /// and LayoutParent accepts it. If the parent refuses, m_IsActiveSelf keeps the new
                /// condition result but nothing else is updated. On activation it then tries to
                /// show and enable the group, each step again depending on parent approval. On
                /// deactivation of a visible group it hides it and disables it.
                /// </summary>
                internal void SetActive()
                {
                    //Check active
                    bool beforeActive = m_IsActiveSelf && m_HasActiveDesiredChildren;
                    m_IsActiveSelf = m_ActiveConditions == null || m_ActiveConditions.CheckCondition(false);
                    bool afterActive = m_IsActiveSelf && m_HasActiveDesiredChildren;
                    // The parent is asked only after the change is detected, because the && skips
                    // the call when before and after are equal.
                    if (beforeActive != afterActive && LayoutParent.TunnelActiveChanged(afterActive))
                    {
                        m_IsActive = afterActive;
                        foreach (TabPage tabPage in m_TabPages)
                        {
                            tabPage.BubbleActiveChanged(afterActive);
                        }

                        //When activated, need to update visibility
                        if (afterActive)
                        {
                            // IsVisibleSelf now reflects the new m_IsActiveSelf, so this checks
                            // the visible condition only for a group that has just become active.
                            if (IsVisibleSelf && !m_IsVisible && m_HasVisibleDesiredChildren)
                            {
                                if (LayoutParent.TunnelVisibleChanged(true))
                                {
                                    m_IsVisible = true;
                                    foreach (TabPage tabPage in m_TabPages)
                                    {
                                        tabPage.BubbleVisibleChanged(true);
                                    }

                                    OnPropertyChanged("IsVisible");

                                    if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                                    {
                                        if (LayoutParent.TunnelEditableChanged(true))
                                        {
                                            m_IsEditable = true;
                                            foreach (TabPage tabPage in m_TabPages)
                                            {
                                                tabPage.BubbleEditableChanged(true);
                                            }

                                            OnPropertyChanged("IsEditable");
                                        }
                                    }
                                }
                            }
                        }
                        //When changed to not-active, but already displayed visible, need to make not-visible
                        else if (m_IsVisible)
                        {
                            // Going down is not refused: the parent's return value is ignored and
                            // the local state is cleared regardless.
                            LayoutParent.TunnelVisibleChanged(false);
                            m_IsVisible = false;
                            foreach (TabPage tabPage in m_TabPages)
                            {
                                tabPage.BubbleVisibleChanged(false);
                            }
                            OnPropertyChanged("IsVisible");

                            if (m_IsEditable)
                            {
                                LayoutParent.TunnelEditableChanged(false);
                                m_IsEditable = false;
                                foreach (TabPage tabPage in m_TabPages)
                                {
                                    tabPage.BubbleEditableChanged(false);
                                }

                                OnPropertyChanged("IsEditable");
                            }
                        }
                    }
                }
        
                /// <summary>
                /// Same pattern as SetActive one level lower. Because IsVisibleSelf includes
                /// IsActive, an inactive group computes false both before and after and does
                /// nothing here.
                /// </summary>
                internal void SetVisible()
                {
                    bool beforeVisible = IsVisibleSelf && m_HasVisibleDesiredChildren;
                    m_IsVisibleSelf = m_VisibleConditions == null || m_VisibleConditions.CheckCondition(false);
                    bool afterVisible = IsVisibleSelf && m_HasVisibleDesiredChildren;
                    if (beforeVisible != afterVisible && LayoutParent.TunnelVisibleChanged(afterVisible))
                    {
                        m_IsVisible = afterVisible;
                        foreach (TabPage tabPage in m_TabPages)
                        {
                            tabPage.BubbleVisibleChanged(afterVisible);
                        }
                        OnPropertyChanged("IsVisible");

                        // Hiding also disables, since IsEditableSelf depends on IsVisible. Showing
                        // tries to enable only if the editable condition already holds and some
                        // page wants to be editable.
                        if (!afterVisible)
                        {
                            if (m_IsEditable)
                            {
                                LayoutParent.TunnelEditableChanged(false);
                                m_IsEditable = false;
                                foreach (TabPage tabPage in m_TabPages)
                                {
                                    tabPage.BubbleEditableChanged(false);
                                }

                                OnPropertyChanged("IsEditable");
                            }
                        }
                        else if (IsEditableSelf && !m_IsEditable && m_HasEditableDesiredChildren)
                        {
                            if (LayoutParent.TunnelEditableChanged(true))
                            {
                                m_IsEditable = true;
                                foreach (TabPage tabPage in m_TabPages)
                                {
                                    // afterVisible is always true in this branch, so the pages are
                                    // told they became editable.
                                    tabPage.BubbleEditableChanged(afterVisible);
                                }
                                OnPropertyChanged("IsEditable");
                            }
                        }
                    }
                }
        
                /// <summary>
                /// The last step of the cascade; nothing depends on editable, so only the pages and
                /// the PropertyChanged listeners are updated.
                /// </summary>
                internal void SetEditable()
                {
                    bool beforeEditable = IsEditableSelf && m_HasEditableDesiredChildren;
                    m_IsEditableSelf = m_EditableConditions == null || m_EditableConditions.CheckCondition(false);
                    bool afterEditable = IsEditableSelf && m_HasEditableDesiredChildren;
                    if (beforeEditable != afterEditable && LayoutParent.TunnelEditableChanged(afterEditable))
                    {
                        m_IsEditable = afterEditable;
                        foreach (TabPage tabPage in m_TabPages)
                        {
                            tabPage.BubbleEditableChanged(afterEditable);
                        }
                        OnPropertyChanged("IsEditable");
                    }
                }
        
                /// <summary>
                /// Passed to each Condition as its change callback; each callback re-evaluates only
                /// its own state.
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
        
                /// <summary>
                /// Computed from the condition result and the desired-children flag, not from
                /// m_IsActive.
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
                /// Folds in IsActive, so an inactive group never reports its visible condition as
                /// met.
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
                /// Folds in IsVisible, so the chain is editable, then visible, then active.
                /// </summary>
                public bool IsEditableSelf
                {
                    get { return m_IsEditableSelf && IsVisible; }
                }
        
                public bool IsEditableDesired
                {
                    get { return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren; }
                }
                #endregion
        
                #region ILayoutNode Members
        
                /// <summary>
                /// Called by a page when its desired active state changes; the result tells the
                /// page whether the change was accepted. A page turning on sets the flag directly;
                /// a page turning off makes the group scan for any page that still wants to be
                /// active. The four branches below then either try to activate the group through
                /// LayoutParent, deactivate it, refuse a page that wants to be active while the
                /// group cannot be, or accept with no change.
                /// </summary>
                public bool TunnelActiveChanged(bool isChildActive)
                {
                    if (isChildActive)
                    {
                        m_HasActiveDesiredChildren = true;
                    }
                    else
                    {
                        // Stops at the first page that still wants to be active. With pages A and
                        // B where only A is still desired, the scan stops at A and the flags stay
                        // as they are. With no pages left wanting it, including an empty list, all
                        // three flags clear, since nothing can be visible or editable without
                        // being active.
                        bool foundActive = false;
                        foreach (TabPage child in m_TabPages)
                        {
                            foundActive = child.IsActiveDesired;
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
        
                    // The group can become active only if its own condition holds; the parent may
                    // still refuse, in which case the page's request is refused too.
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
                                        }
                                    }
                                }
                            }//Visible
        
                            return true;
        
                        }//Active
        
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
                    else
                    {
                        return true;
                    }
                }
        
                /// <summary>
                /// Called by the parent when its active state changes. Deactivation clears all
                /// three states and pushes each down to the pages. Activation takes effect only if
                /// the group's condition holds and a page wants it; visible and editable then
                /// follow only with approval from LayoutParent. The activation branch does not
                /// check m_IsActive, so a repeated call pushes the change down again.
                /// </summary>
                public void BubbleActiveChanged(bool isParentActive)
                {
                    // The parent started the change, so no Tunnel call goes back up here.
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
                    }//Active effected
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
                    }//Active effected
                }
        
                /// <summary>
                /// Forwards a state change from the parent to each page in list order.
                /// </summary>
                private void DoBubbleActive(bool active)
                {
                    foreach (TabPage tabPage in m_TabPages)
                    {
                        tabPage.BubbleActiveChanged(active);
                    }
                }
        
                /// <summary>
                /// Same protocol as TunnelActiveChanged one level lower. When no page still wants
                /// to be visible, the editable flag clears too, because editable requires visible.
                /// Becoming visible also requires IsVisibleSelf, which includes IsActive.
                /// </summary>
                public bool TunnelVisibleChanged(bool isChildVisible)
                {
                    if (isChildVisible)
                    {
                        m_HasVisibleDesiredChildren = true;
                    }
                    else
                    {
                        // Stops at the first page that still reports IsVisibleDesired; with an
                        // empty list the flags clear.
                        bool foundVisible = false;
                        foreach (TabPage child in m_TabPages)
                        {
                            foundVisible = child.IsVisibleDesired;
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
        
                    // LayoutParent has to accept the change before the group becomes visible; only
                    // after that does it try to become editable.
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
                                }
                            }
        
                            return true;
                        }//Visible
        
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
                    else
                    {
                        return true;
                    }
                }
        
                /// <summary>
                /// Called by the parent when its visible state changes. Hiding clears visible and
                /// editable and pushes both down. Showing requires the group's own visible
                /// condition, which includes being active, and a page that wants to be visible;
                /// editable then follows only if LayoutParent accepts it.
                /// </summary>
                public void BubbleVisibleChanged(bool isParentVisible)
                {
                    if (!isParentVisible && m_IsVisible)
                    {
                        m_IsVisible = false;
                        OnPropertyChanged("IsVisible");
                        
                        m_IsEditable = false;
                        OnPropertyChanged("IsEditable");
                        DoBubbleVisible(false);
                        DoBubbleEditable(false);
                    }//Visible effected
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
                    }//Visible effected
                }
        
                private void DoBubbleVisible(bool visible)
                {
                    foreach (TabPage tabPage in m_TabPages)
                    {
                        tabPage.BubbleVisibleChanged(visible);
                    }
                }
        
                /// <summary>
                /// The lowest level of the protocol: it only updates the editable flag, asks
                /// LayoutParent when turning on, and reports the change upward when the last
                /// editable-desired page goes.
                /// </summary>
                public bool TunnelEditableChanged(bool isChildEditable)
                {
                    if (isChildEditable)
                    {
                        m_HasEditableDesiredChildren = true;
                    }
                    else
                    {
                        // Stops at the first page that still wants to be editable; an empty list
                        // clears the flag.
                        bool foundEditable = false;
                        foreach (TabPage child in m_TabPages)
                        {
                            foundEditable = child.IsEditableDesired;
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
        
                    // IsEditableSelf already requires visible and active, so a request reaching a
                    // hidden group falls through to the refusal below.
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
                    else
                    {
                        return true;
                    }
                }
        
                /// <summary>
                /// Called by the parent. Disabling always propagates when the group is editable;
                /// enabling needs the group's own editable condition and a page that wants it, and
                /// it asks nothing of LayoutParent because the parent started the change.
                /// </summary>
                public void BubbleEditableChanged(bool isParentEditable)
                {
                    if (!isParentEditable && m_IsEditable)
                    {
                        m_IsEditable = false;
                        OnPropertyChanged("IsEditable");
                        DoBubbleEditable(false);
                    }//Editable effected
                    else if (isParentEditable && IsEditableSelf && m_HasEditableDesiredChildren)
                    {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
                        DoBubbleEditable(true);
                    }//Editable effected
                }
        
                private void DoBubbleEditable(bool editable)
                {
                    foreach (TabPage tabPage in m_TabPages)
                    {
                        tabPage.BubbleEditableChanged(editable);
                    }
                }
        
        #endregion
        
        #region ILayoutValidation Members
        
                /// <summary>
                /// True if any page reports errors; it stops at the first such page and is false
                /// for an empty group.
                /// </summary>
                public bool HasValidationErrors()
                {
                    return m_TabPages.Any(node => node.HasValidationErrors());
                }
        
                #endregion
        
                #region Serialization Members
        
                /// <summary>
                /// The group adds no element of its own; it concatenates each page's elements in
                /// page order, and an empty group yields an empty array.
                /// </summary>
                public XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, 
                    XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData)
                {
                    List<XElement> result = new List<XElement>();
        
                    foreach (ILayoutNode node in m_TabPages)
                    {
                        result.AddRange(node.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData));
                    }
        
                    return result.ToArray();
                }
        
                #endregion
        
                /// <summary>
                /// Copying the delegate to a local first means a handler removed between the null
                /// check and the call cannot leave a null reference to invoke.
                /// </summary>
                protected void OnPropertyChanged(string name)
                {
                    PropertyChangedEventHandler handler = m_PropertyChanged;
                    if (handler != null)
                    {
                        handler(this, new PropertyChangedEventArgs(name));
                    }
                }
        
                /// <summary>
                /// Delegates to LayoutParent, so it needs a parent to be set.
                /// </summary>
                public Page FindPage()
                {
                    return LayoutParent.FindPage();
                }
        
                /// <summary>
                /// Creates an empty group, gives it the new layout parent and hands it to
                /// addFunction before CloneInit fills in its state and clones its pages. The clone
                /// shares TabGroupModel with this group, but its conditions and pages are new
                /// objects.
                /// </summary>
                public ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
                {
                    var result = new TabGroup();
                    result.LayoutParent = layoutParent;
                    addFunction(result);
                    result.CloneInit(TabGroupModel, layoutRepeatParent,
                        m_IsActive, m_IsActiveSelf, m_IsVisible, m_IsVisibleSelf, m_IsEditable, m_IsEditableSelf,
                        m_HasActiveDesiredChildren, m_HasVisibleDesiredChildren, m_HasEditableDesiredChildren,
                        wizardFragment, m_ActiveConditions, m_VisibleConditions, m_EditableConditions, m_TabPages);
        
                    return result;
                }

                /// <summary>
                /// Cleans every page and then drops all PropertyChanged subscribers, so the group
                /// no longer holds references to its listeners.
                /// </summary>
                public void Cleanup()
                {
                    foreach (ILayoutNode node in Children)
                    {
                        node.Cleanup();
                    }

                    m_PropertyChanged = null;
                }
            }
        }
