/*
 * Embeds a separate wizard fragment as one node in a page layout. The constructor builds
 * ProjectFragment from the FragmentReference model and takes its first page as m_RootPage, which
 * stands in for the node's children. Active, visible and editable state each combine three inputs:
 * the node's own condition result (the Self flags), whether the root page wants that state (the
 * DesiredChildren flags), and a cached effective flag. Changes travel up through the Tunnel
 * methods to LayoutParent, which may refuse them, and down through the Bubble methods to
 * m_RootPage; visible requires active and editable requires visible. SetDefaults evaluates the
 * conditions and loads defaults after construction, and SerializeData writes the node back as a
 * fragment element.
 */
using System;
using System.Xml.Linq;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class SubFragmentNode : ILayoutNode, IContainer, INotifyPropertyChanged
    {
        public FragmentReference SubFragmentNodeModel { get; set; }
        public WizardFragment WizardFragment { get; set; }
        public IContainer LayoutParent { get; set; }
        public RepeatRow LayoutRepeatParent { get; set; }
        /// <summary>
        /// Set only by the constructor or CloneInit; a node made with the parameterless constructor
        /// has it null until CloneInit runs.
        /// </summary>
        public WizardFragment ProjectFragment { get; private set; }

        /// <summary>
        /// Reads through to ProjectFragment.InstanceId and the setter discards its value, so the id
        /// changes only through InstanceId itself, as SetDefaults does from an iid attribute.
        /// </summary>
        public Guid ObjectId
        {
            get { return ProjectFragment.InstanceId; }
            set { }
        }

        /// <summary>
        /// First child page of ProjectFragment: the source of the DesiredChildren flags and the
        /// target of every downward Bubble call.
        /// </summary>
        private Page m_RootPage;

        //State fields
        private bool m_IsActive = false;
        /// <summary>
        /// Self flags hold the last condition result, true when there is no condition; m_IsActive,
        /// m_IsVisible and m_IsEditable hold the state last accepted by LayoutParent and pushed
        /// down to m_RootPage.
        /// </summary>
        private bool m_IsActiveSelf = false;
        private bool m_IsVisible = false;
        private bool m_IsVisibleSelf = false;
        private bool m_IsEditable = false;
        private bool m_IsEditableSelf = false;

        /// <summary>
        /// Whether the root page currently wants to be active, visible or editable; the node counts
        /// as active only when both its own condition and its contents want it.
        /// </summary>
        private bool m_HasActiveDesiredChildren = false;
        private bool m_HasVisibleDesiredChildren = false;
        private bool m_HasEditableDesiredChildren = false;

        //Conditions
        private Condition m_ActiveConditions;
        /// <summary>
        /// Null when the model has no conditions of that kind, which the Set methods treat as a
        /// true result.
        /// </summary>
        private Condition m_VisibleConditions;
        private Condition m_EditableConditions;

        /// <summary>
        /// Leaves every reference null; Clone uses it and then fills the node in through CloneInit.
        /// </summary>
        public SubFragmentNode() { }

        public SubFragmentNode(FragmentReference subFragmentNodeModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
        {
            SubFragmentNodeModel = subFragmentNodeModel;
            WizardFragment = wizardFragment;
            LayoutRepeatParent = layoutRepeatParent;
            LayoutParent = layoutParent;

            // Each condition gets the handler that re-runs the matching Set method when it
            // changes, scoped to the repeat row this node sits in.
            if (subFragmentNodeModel.ActiveConditions != null)
            {
                m_ActiveConditions = new Condition(subFragmentNodeModel.ActiveConditions, layoutRepeatParent, ActiveConditionChanged);
            }

            if (subFragmentNodeModel.VisibleConditions != null)
            {
                m_VisibleConditions = new Condition(subFragmentNodeModel.VisibleConditions, layoutRepeatParent, VisibleConditionChanged);
            }

            if (subFragmentNodeModel.EditableConditions != null)
            {
                m_EditableConditions = new Condition(subFragmentNodeModel.EditableConditions, layoutRepeatParent, EditableConditionChanged);
            }

            // The fragment is initialised against the containing fragment and repeat row, given
            // the session, and loaded with the referenced wizard and its inputs before its first
            // page is taken as root; that page is linked to this node as its layout parent before
            // SetLayout runs.
            ProjectFragment = new WizardFragment();
            ProjectFragment.InitFragment(subFragmentNodeModel.WizardFragment, wizardFragment, layoutRepeatParent);
            ProjectFragment.WizardSession = wizardFragment.WizardSession;
            ProjectFragment.LoadSessionFromWizard(subFragmentNodeModel.WizardFragment, subFragmentNodeModel.Inputs);
            m_RootPage = ProjectFragment.Children[0];
            m_RootPage.LayoutParent = this;
            ProjectFragment.SetLayout();
        }

        /// <summary>
        /// Seeds the DesiredChildren flags from the root page, attaches the conditions to the
        /// current page, evaluates active, visible and editable, and then hands the matching
        /// defaults element to the embedded fragment.
        /// </summary>
        public void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            //These flags may be set by the fragment we are about to call
            m_HasActiveDesiredChildren = m_RootPage.IsActiveDesired;
            m_HasVisibleDesiredChildren = m_RootPage.IsVisibleDesired;
            m_HasEditableDesiredChildren = m_RootPage.IsEditableDesired;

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

             // Active is evaluated first because IsVisibleSelf depends on IsActive and
             // IsEditableSelf on IsVisible.
             SetActive();
             SetVisible();
             SetEditable();

            XElement newNode = null;

            XElement currentNode = defaultInfo.XmlNode;
            if (currentNode != null)
            {
                // An element whose fid matches this reference is preferred; only when none exists
                // does the lookup fall back to the first element with the same project guid and no
                // fid at all. Descendants searches the whole subtree, not only direct children.
                newNode = (from r in currentNode.Descendants("fragment")
                           where (string)r.Attribute("fid") == SubFragmentNodeModel.FragmentGuid.ToString()
                           select r).FirstOrDefault();

                if (newNode == null)
                {
                    newNode = (from r in currentNode.Descendants("fragment")
                               where (string)r.Attribute("guid") == SubFragmentNodeModel.ProjectGuid.ToString()
                                    && r.Attribute("fid") == null
                               select r).FirstOrDefault();
                }

                // defaultInfo.XmlNode is narrowed to the match, or to null when there is none,
                // while the embedded fragment loads its defaults, and is restored afterwards.
                defaultInfo.XmlNode = newNode;

                if (newNode != null)
                {
                    XAttribute iid = newNode.Attribute("iid");
                    // new Guid throws FormatException when the attribute is not a valid guid
                    // string.
                    if (iid != null)
                    {
                        ProjectFragment.InstanceId = new Guid(iid.Value);
                    }
                }
            }

            ProjectFragment.SetDefaults(defaultInfo);

            // The matched element is removed after use, so when several nodes with the same ids
            // read the same defaults, each takes the next remaining element instead of all reading
            // the first.
            defaultInfo.XmlNode = currentNode;
            if (newNode != null)
            {
                newNode.Remove();
            }
        }

        #region INotifyPropertyChanged Members

        private event PropertyChangedEventHandler m_PropertyChanged;
        /// <summary>
        /// Adds a handler only if an equal delegate is not already in the invocation list, so
        /// subscribing twice still raises the event once per change.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null ||
                        m_PropertyChanged.GetInvocationList().Contains(value) == false)
                {
                    m_PropertyChanged += value;
                }
            }
            remove
            {
                m_PropertyChanged -= value;
            }
        }

        #endregion

        #region ILayoutNode Members

        /// <summary>
        /// IsActive and IsActiveDesired are computed from the Self flag and the root page's wish,
        /// not read from m_IsActive, so they can be true before LayoutParent has accepted the
        /// change.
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
        /// The visible and editable Self getters include the level above, so IsVisibleSelf is false
        /// whenever the node is inactive and IsEditableSelf false whenever it is not visible.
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

        public bool IsEditableSelf
        {
            get { return m_IsEditableSelf && IsVisible; }
        }

        public bool IsEditableDesired
        {
            get { return IsVisible && IsEditableSelf && m_HasEditableDesiredChildren; }
        }

        /// <summary>
        /// Validation and the error check are delegated entirely to the embedded root page.
        /// </summary>
        public bool Validate(bool selectTab = true)
        {
            return m_RootPage.Validate(selectTab);
        }

        public bool HasValidationErrors()
        {
            return m_RootPage.HasValidationErrors();
        }

        /// <summary>
        /// Called from below when a child's active wish changes; returning false refuses it. A true
        /// argument sets the desired flag, while false re-reads the root page, since another child
        /// may still want to be active. The node then activates if the parent accepts (trying
        /// visible and editable too), deactivates all three states, refuses a child it cannot
        /// activate for, or accepts with no change.
        /// </summary>
        public bool TunnelActiveChanged(bool isChildActive)
        {
            if (isChildActive)
            {
                m_HasActiveDesiredChildren = true;
            }
            else if (!m_RootPage.IsActiveDesired)
            {
                m_HasActiveDesiredChildren = false;
            }

            // For example, with IsActiveSelf true, m_IsActive false and a child reporting true,
            // the parent is asked; if it answers false, m_IsActive stays false and false is passed
            // back to the child.
            if (m_HasActiveDesiredChildren && IsActiveSelf && !m_IsActive)
            {
                if (LayoutParent.TunnelActiveChanged(true))
                {
                    m_IsActive = true;

                    if (IsVisibleSelf && m_HasVisibleDesiredChildren && !m_IsVisible
                        && LayoutParent.TunnelVisibleChanged(true))
                    {
                        m_IsVisible = true;
                        OnPropertyChanged("IsVisible");

                        if (IsEditableSelf && m_HasEditableDesiredChildren && !m_IsEditable
                            && LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;
                            OnPropertyChanged("IsEditable");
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
                // Switching off ignores the parent's return values, so it is never refused here.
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
        /// Called from above. A parent going inactive switches off all three states and pushes each
        /// down to the root page; a parent going active turns this node on only if its own
        /// condition and its contents agree, and visible and editable follow only when the parent
        /// accepts them through the Tunnel calls.
        /// </summary>
        public void BubbleActiveChanged(bool isParentActive)
        {
            if (!isParentActive && m_IsActive)
            {
                m_IsActive = false;
                DoBubbleActive(isParentActive);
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
                DoBubbleActive(isParentActive);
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
            m_RootPage.BubbleActiveChanged(active);
        }

        /// <summary>
        /// Same scheme as TunnelActiveChanged one level lower, cascading only to editable.
        /// </summary>
        public bool TunnelVisibleChanged(bool isChildVisible)
        {
            if (isChildVisible)
            {
                m_HasVisibleDesiredChildren = true;
            }
            else if (!m_RootPage.IsVisibleDesired)
            {
                m_HasVisibleDesiredChildren = false;
            }

            if (m_HasVisibleDesiredChildren && IsVisibleSelf && !m_IsVisible)
            {
                if (LayoutParent.TunnelVisibleChanged(true))
                {
                    m_IsVisible = true;
                    OnPropertyChanged("IsVisible");

                    if (IsEditableSelf && m_HasEditableDesiredChildren && !m_IsEditable 
                            && LayoutParent.TunnelEditableChanged(true))
                    {
                        m_IsEditable = true;
                        OnPropertyChanged("IsEditable");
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
        /// Mirrors BubbleActiveChanged for the visible and editable states.
        /// </summary>
        public void BubbleVisibleChanged(bool isParentVisible)
        {
            if (!isParentVisible && m_IsVisible)
            {
                m_IsVisible = false;
                OnPropertyChanged("IsVisible");
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                DoBubbleVisible(isParentVisible);
                DoBubbleEditable(false);
            }
            else if (isParentVisible && IsVisibleSelf && m_HasVisibleDesiredChildren)
            {
                m_IsVisible = true;
                OnPropertyChanged("IsVisible");
                DoBubbleVisible(isParentVisible);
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
            m_RootPage.BubbleVisibleChanged(visible);
        }

        /// <summary>
        /// Lowest level of the scheme, so nothing cascades below editable.
        /// </summary>
        public bool TunnelEditableChanged(bool isChildEditable)
        {
            if (isChildEditable)
            {
                m_HasEditableDesiredChildren = true;
            }
            else if (!m_RootPage.IsEditableDesired)
            {
                m_HasEditableDesiredChildren = false;
            }

            if (m_HasEditableDesiredChildren && IsEditableSelf && !m_IsEditable)
            {
                if (LayoutParent.TunnelEditableChanged(true))
                {
                    m_IsEditable = true;
                    OnPropertyChanged("IsEditable");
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
        /// Switches editable on only when the own condition and contents allow it, and pushes
        /// either change to the root page.
        /// </summary>
        public void BubbleEditableChanged(bool isParentEditable)
        {
            if (!isParentEditable && m_IsEditable)
            {
                m_IsEditable = false;
                OnPropertyChanged("IsEditable");
                DoBubbleEditable(isParentEditable);
            }
            else if (isParentEditable && IsEditableSelf && m_HasEditableDesiredChildren)
            {
                m_IsEditable = true;
                OnPropertyChanged("IsEditable");
                DoBubbleEditable(isParentEditable);
            }
        }

        private void DoBubbleEditable(bool editable)
        {
            m_RootPage.BubbleEditableChanged(editable);
        }

        /// <summary>
        /// The new node is passed to addFunction before CloneInit, so the caller receives it with
        /// only LayoutParent set; its flags, conditions and copy of the embedded fragment are
        /// filled in afterwards.
        /// </summary>
        public ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            SubFragmentNode newNode = new SubFragmentNode();
            newNode.LayoutParent = layoutParent;
            addFunction(newNode);

            newNode.CloneInit(SubFragmentNodeModel, layoutRepeatParent, m_IsActive, m_IsActiveSelf, m_IsVisible, m_IsVisibleSelf, m_IsEditable, m_IsEditableSelf, m_HasActiveDesiredChildren, m_HasVisibleDesiredChildren, m_HasEditableDesiredChildren, wizardFragment, m_ActiveConditions, m_VisibleConditions, m_EditableConditions, this.ProjectFragment);
            return newNode;
        }

        /// <summary>
        /// Copies the cached flags as they are, without re-evaluating any condition.
        /// </summary>
        internal void CloneInit(FragmentReference fragmentModel, RepeatRow layoutRepeatParent, bool isActive, bool isActiveSelf, bool isVisible, bool isVisibleSelf, bool isEditable, bool isEditableSelf, bool hasActiveDesiredChildren, bool hasVisibleDesiredChildren, bool hasEditableDesiredChildren, WizardFragment wizardFragment, Condition activeConditions, Condition visibleConditions, Condition editableConditions, WizardFragment fragment)
        {
            this.SubFragmentNodeModel = fragmentModel;
            this.LayoutRepeatParent = layoutRepeatParent;

            this.m_IsActive = isActive;
            this.m_IsActiveSelf = isActiveSelf;
            this.m_IsVisible = isVisible;
            this.m_IsVisibleSelf = isVisibleSelf;
            this.m_IsEditable = isEditable;
            this.m_IsEditableSelf = isEditableSelf;
            this.m_HasActiveDesiredChildren = hasActiveDesiredChildren;
            this.m_HasVisibleDesiredChildren = hasVisibleDesiredChildren;
            this.m_HasEditableDesiredChildren = hasEditableDesiredChildren;
            this.WizardFragment = wizardFragment;

            // Conditions are cloned with this node's handlers, so a condition change on the copy
            // updates the copy and not the source node.
            if (activeConditions != null)
            {
                this.m_ActiveConditions = (Condition)activeConditions.Clone(layoutRepeatParent, ActiveConditionChanged);
            }
            if (visibleConditions != null)
            {
                this.m_VisibleConditions = (Condition)visibleConditions.Clone(layoutRepeatParent, VisibleConditionChanged);
            }
            if (editableConditions != null)
            {
                this.m_EditableConditions = (Condition)editableConditions.Clone(layoutRepeatParent, EditableConditionChanged);
            }

            // The embedded fragment is cloned with this node as owner, and m_RootPage is read from
            // that clone rather than shared with the source.
            this.ProjectFragment = fragment.Clone(this, layoutRepeatParent);
            this.m_RootPage = ProjectFragment.Children[0];
        }

        /// <summary>
        /// Always returns exactly one fragment element carrying the guid, fid and iid attributes
        /// that SetDefaults later matches on; page data and labels are added only when the format
        /// calls for this node.
        /// </summary>
        public XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData)
        {
            //<fragment guid="" fid="" iid="">
            XElement fragmentNode = new XElement("fragment");
            fragmentNode.Add(new XAttribute("guid", SubFragmentNodeModel.ProjectGuid.ToString()));
            fragmentNode.Add(new XAttribute("fid", SubFragmentNodeModel.FragmentGuid.ToString()));
            fragmentNode.Add(new XAttribute("iid", ProjectFragment.InstanceId.ToString()));

            // Full includes the node whatever its state; otherwise VisibleOnly requires IsEditable
            // and any other format requires IsActive. For example, VisibleOnly on a node that is
            // visible but not editable yields a bare fragment element with no ps child.
            if ((format & AnswerFileFormat.Full) == AnswerFileFormat.Full ||
                (((format & AnswerFileFormat.VisibleOnly) == AnswerFileFormat.VisibleOnly && IsEditable)
                    || ((format & AnswerFileFormat.VisibleOnly) != AnswerFileFormat.VisibleOnly && IsActive)))
            {
                //<ps>
                XElement variablesNode = new XElement("ps");
                XElement nodeToAdd;

                nodeToAdd = m_RootPage.SerializeData(format, false, includeDefaults, xmlDom, labelsNode, providedData)[0];
                if (nodeToAdd != null)
                {
                    variablesNode.Add(nodeToAdd);
                }

                // With LabelsOnly the ps element is built but never attached, and an empty ps is
                // dropped either way; the labels below are still written.
                if ((format & AnswerFileFormat.LabelsOnly) != AnswerFileFormat.LabelsOnly)
                {
                    if (variablesNode.HasElements)
                    {
                        fragmentNode.Add(variablesNode);
                    }
                }

                ProjectFragment.SerializeData(labelsNode);
            }
            return new XElement[] { fragmentNode };
        }

        /// <summary>
        /// Re-evaluates the active condition and acts only if the combined wish changed. The parent
        /// is asked first; if it refuses, m_IsActiveSelf keeps its new value but m_IsActive stays
        /// as it was. On acceptance the change is pushed to the root page, then visible and
        /// editable are switched off with it or, when turning on, switched on if their own
        /// conditions allow and the parent accepts.
        /// </summary>
        internal void SetActive()
        {
            // Old and new are both the combined wish, not m_IsActive, so after a refused change a
            // re-evaluation giving the same wish does not ask the parent again.
            bool oldActive = m_IsActiveSelf && m_HasActiveDesiredChildren;
            m_IsActiveSelf = (m_ActiveConditions == null || m_ActiveConditions.CheckCondition(false));
            bool newActive = m_IsActiveSelf && m_HasActiveDesiredChildren;
            if (oldActive != newActive)
            {
                //Only notify if necessary

                //Bubble up
                if (LayoutParent.TunnelActiveChanged(newActive))
                {
                    m_IsActive = newActive;

                    //Send down
                    m_RootPage.BubbleActiveChanged(newActive);

                    if (newActive == false)
                    {
                        if (m_IsVisible)
                        {
                            LayoutParent.TunnelVisibleChanged(false);
                            m_IsVisible = false;
                            m_RootPage.BubbleVisibleChanged(false);
                            OnPropertyChanged("IsVisible");

                            if (m_IsEditable)
                            {
                                LayoutParent.TunnelEditableChanged(false);
                                m_IsEditable = false;
                                m_RootPage.BubbleEditableChanged(false);
                                OnPropertyChanged("IsEditable");
                            }
                        }
                    }
                    else
                    {
                        if (IsVisibleSelf && !m_IsVisible && LayoutParent.TunnelVisibleChanged(true))
                        {
                            m_IsVisible = true;
                            m_RootPage.BubbleVisibleChanged(m_IsVisible);
                            OnPropertyChanged("IsVisible");
                            if (IsEditableSelf && !m_IsEditable && LayoutParent.TunnelEditableChanged(true))
                            {
                                m_IsEditable = true;
                                m_RootPage.BubbleEditableChanged(m_IsVisible);
                                OnPropertyChanged("IsEditable");
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same scheme for visible. Because IsVisibleSelf includes IsActive, old and new can differ
        /// when activity changed since the last call, not only when the visible condition did.
        /// </summary>
        internal void SetVisible()
        {
            bool oldVisible = IsVisibleSelf;
            m_IsVisibleSelf = (m_VisibleConditions == null || m_VisibleConditions.CheckCondition(false));
            bool newVisible = IsVisibleSelf;
            if (oldVisible != newVisible)
            {
                //Only notify if necessary

                //Bubble up
                if (LayoutParent.TunnelVisibleChanged(newVisible))
                {
                    m_IsVisible = newVisible;

                    //Send down
                    m_RootPage.BubbleVisibleChanged(newVisible);
                    OnPropertyChanged("IsVisible");

                    if (newVisible == false)
                    {
                        if (m_IsEditable)
                        {
                            LayoutParent.TunnelEditableChanged(false);
                            m_IsEditable = false;
                            m_RootPage.BubbleEditableChanged(false);
                            OnPropertyChanged("IsEditable");
                        }
                    }
                    else
                    {
                        if (IsEditableSelf && !m_IsEditable && LayoutParent.TunnelEditableChanged(true))
                        {
                            m_IsEditable = true;
                            m_RootPage.BubbleEditableChanged(m_IsVisible);
                            OnPropertyChanged("IsEditable");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same scheme for editable, with nothing below it to cascade.
        /// </summary>
        internal void SetEditable()
        {
            bool oldEditable = IsEditableSelf;
            m_IsEditableSelf = (m_EditableConditions == null || m_EditableConditions.CheckCondition(false));
            bool newEditable = IsEditableSelf;
            if (oldEditable != newEditable)
            {
                //Only notify if necessary

                //Bubble up
                if (LayoutParent.TunnelEditableChanged(newEditable))
                {
                    m_IsEditable = newEditable;

                    //Send down
                    m_RootPage.BubbleEditableChanged(newEditable);
                    OnPropertyChanged("IsEditable");
                }
            }
        }

        /// <summary>
        /// Callbacks given to the conditions; each re-runs its Set method when the condition
        /// reports a change.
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
        /// Copies the delegate before the null check, so a handler removed on another thread
        /// between check and call cannot lead to a call on null.
        /// </summary>
        protected void OnPropertyChanged(string name)
        {
            PropertyChangedEventHandler handler = m_PropertyChanged;

            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }

        #endregion

        #region IContainer

        /// <summary>
        /// Exposes the embedded root page's children as this node's own.
        /// </summary>
        public IEnumerable<ILayoutNode> Children
        {
            get { return m_RootPage.Children; }
        }

        /// <summary>
        /// Page lookup skips the embedded fragment and asks the outer layout.
        /// </summary>
        public Page FindPage()
        {
            return LayoutParent.FindPage();
        }
        #endregion

        /// <summary>
        /// True when either row is missing, when referenceRow is this node's repeat row or an
        /// ancestor reached through ParentState, or when LayoutRepeatParent reports it as a child
        /// repeat state; otherwise false.
        /// </summary>
        public bool IsInRepeatPath(RepeatRow referenceRow)
        {
            if (LayoutRepeatParent == null || referenceRow == null)
            {
                return true;
            }

            RepeatRow current = LayoutRepeatParent;
            do
            {
                if (current == referenceRow)
                {
                    return true;
                }
                current = current.RepeatRows.ParentState;
            } while (current != null);

            if (LayoutRepeatParent.HasChildRepeatState(referenceRow) == true)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Cleans up the embedded page and drops every PropertyChanged subscriber, so no handler
        /// hears from this node afterwards.
        /// </summary>
        public void Cleanup()
        {
            m_RootPage.Cleanup();
            m_PropertyChanged = null;
        }
    }
}
