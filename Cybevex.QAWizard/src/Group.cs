/*
 * Holds one group of wizard layout nodes, with one condition deciding whether the group is active
 * and another deciding whether it is visible, plus optional repeat settings. The active and
 * visible flags live in a PropertyState store rather than in fields, so a repeated group can move
 * CurrentRepeatIndex and rerun the same code against another instance, as IsValid(int) and
 * InsertRepeatedInstance do. Condition change events drive SetActive and SetVisible, which push
 * changes down through each child's Bubble methods, while children report back up through
 * TunnelActiveChanged and TunnelVisibleChanged. SerializeData walks the same children to build
 * answer XML, once per instance when repeated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Library;
using System.Xml;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class Group : ILayoutContainer, IRepeatSource
    {
        /// <summary>
        /// Identity used by FindChildObject and written as the pid and guid attributes in
        /// SerializeData; the explicit ObjectId below reads and writes this same value, so setting
        /// either one changes both.
        /// </summary>
        public Guid Guid { get; set; }
        Guid ILayoutNode.ObjectId
        {
            get
            {
                return Guid;
            }
            set
            {
                Guid = value;
            }
        }
        /// <summary>
        /// Questions collection that Init ties back to this group; the Wizard setter keeps its
        /// Wizard in step with the group's.
        /// </summary>
        private Questions m_Questions;

        private Wizard m_Wizard;

        /// <summary>
        /// Holds this group's six active and visible flags and is shared with both conditions;
        /// replacing it through PropertyStateStore carries the current flags across.
        /// </summary>
        private PropertyState m_State;
        /// <summary>
        /// Assigning a new condition detaches ConditionChanged from the old one before attaching it
        /// to the new one; without the detach, a replaced condition would keep calling SetActive on
        /// this group.
        /// </summary>
        private Condition m_ActiveConditions { get { return withEventsField_m_ActiveConditions; } set { if (withEventsField_m_ActiveConditions != null) { withEventsField_m_ActiveConditions.ConditionChanged -= ActiveConditionChanged; } withEventsField_m_ActiveConditions = value; if (withEventsField_m_ActiveConditions != null) { withEventsField_m_ActiveConditions.ConditionChanged += ActiveConditionChanged; } } }
        private Condition withEventsField_m_ActiveConditions; 
        /// <summary>
        /// Same wiring for the visibility condition, whose changes call SetVisible.
        /// </summary>
        private Condition m_VisibleConditions { get { return withEventsField_m_VisibleConditions; } set { if (withEventsField_m_VisibleConditions != null) { withEventsField_m_VisibleConditions.ConditionChanged -= VisibleConditionChanged; } withEventsField_m_VisibleConditions = value; if (withEventsField_m_VisibleConditions != null) { withEventsField_m_VisibleConditions.ConditionChanged += VisibleConditionChanged; } } }
        private Condition withEventsField_m_VisibleConditions; 

        public int MaximumRepeats { get; set; }
        public bool IsDocumentRepeatSource { get; set; }

        private bool m_IsRepeated;
        private List<PlaceholderReference> m_RepeatPlaceholders;
        private string m_RepeatTitle;
        public ILayoutNode LayoutParent { get; set; }

        /// <summary>
        /// Builds a copy with a fresh Guid that shares this Wizard reference but gets its own
        /// cloned conditions, so a change to the copy's conditions fires only on the copy. Going
        /// through the condition setters also binds them to the copy's own store, a new
        /// InternalPropertyState from the constructor. The id counters are passed by ref through
        /// each child Clone, so whatever one child's clone advances is seen by the next sibling.
        /// Each child receives newGroup as its group argument.
        /// </summary>
        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Group addQuestionsToGroup = null)
        {
            Group newGroup = new Group(System.Guid.NewGuid());

            newGroup.Name = Name;

            newGroup.Wizard = this.Wizard;
            newGroup.ActiveConditions = (Condition)ActiveConditions.Clone();
            newGroup.VisibleConditions = (Condition)VisibleConditions.Clone();

            newGroup.IsRepeated = IsRepeated;
            newGroup.RepeatTitle = RepeatTitle;
            newGroup.IsDocumentRepeatSource = IsDocumentRepeatSource;
            newGroup.MaximumRepeats = MaximumRepeats;

            //Add the layout items, which could be questions or layout items
            Question cloneQuestion;
            foreach (ILayoutNode layoutItem in Layout)
            {
                if (layoutItem is Question)
                {
                    cloneQuestion = null;
                    cloneQuestion = (Question)((Question)layoutItem).Clone(ref nextQuestionId, ref nextAnswerId, newGroup);

                    newGroup.Layout.Add(cloneQuestion);
                }
                else
                {
                    newGroup.Layout.Add(layoutItem.Clone(ref nextQuestionId, ref nextAnswerId, newGroup));
                }
            }

            return newGroup;
        }

        /// <summary>
        /// Re-binds both conditions to the wizard and this group, resets each child, and only then
        /// re-evaluates this group's own state. Reset runs the same steps in the other order and
        /// also updates repeat action parents.
        /// </summary>
        public void ResetLayout()
        {
            m_ActiveConditions.Reset(m_Wizard, this);
            m_VisibleConditions.Reset(m_Wizard, this);

            //Reset all downstream items
            foreach (ILayoutNode layoutItem in Layout)
            {
                layoutItem.ResetLayoutFromParent();
            }

            SetActive();
            SetVisible();
        }

        /// <summary>
        /// Called from a parent's reset. A repeated group hands ResetLayout to its
        /// RepeatingPropertyState's ForEach, which decides which instances it runs for; if
        /// IsRepeated is set while the store is some other PropertyState, the cast throws
        /// InvalidCastException.
        /// </summary>
        public void ResetLayoutFromParent()
        {
            if (IsRepeated)
            {
                ((RepeatingPropertyState)PropertyStateStore).ForEach(() => ResetLayout());
            }
            else
            {
                ResetLayout();
            }
        }

        /// <summary>
        /// Layout returns this same list, so callers add and remove children on it directly, as
        /// Clone does.
        /// </summary>
        private List<ILayoutNode> m_LayoutNodes = new List<ILayoutNode>();

        /// <summary>
        /// Gives a new group its own InternalPropertyState.
        /// </summary>
        public Group(Guid groupGuid)
        {
            Init(groupGuid, new InternalPropertyState());
        }

        public Group(Guid groupGuid, PropertyState propertyState)
        {
            Init(groupGuid, propertyState);
        }

        /// <summary>
        /// Both constructors end here. All six flags start false, so the first SetActive and
        /// SetVisible compare against an off state. The conditions are assigned through the wrapper
        /// properties, which subscribes their change events, and they are pointed at the same store
        /// as the group.
        /// </summary>
        private void Init(Guid groupGuid, PropertyState propertyState)
        {
            Guid = groupGuid;

            m_State = propertyState;

            m_State.SetIsActive(this, false);
            m_State.SetIsActiveSelf(this, false);
            m_State.SetIsVisible(this, false);
            m_State.SetIsVisibleSelf(this, false);
            m_State.SetHasActiveDesiredChildren(this, false);
            m_State.SetHasVisibleDesiredChildren(this, false);

            m_Questions = new Questions();
            m_Questions.Group = this;
            m_ActiveConditions = new Condition();
            m_ActiveConditions.PropertyStateStore = m_State;

            m_VisibleConditions = new Condition();
            m_VisibleConditions.PropertyStateStore = m_State;

            m_IsRepeated = false;
            m_RepeatPlaceholders = new List<PlaceholderReference>();
            m_RepeatTitle = "";
        }

        /// <summary>
        /// Left out by XmlSerializer. The setter also passes the wizard on to Questions, and Groups
        /// assigns it on insert when the collection has a Wizard.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore()]
        public Wizard Wizard
        {
            get
            {
                return m_Wizard;
            }
            set
            {
                m_Wizard = value;
                m_Questions.Wizard = value;
            }
        }
        public int ID { get; set; }

        public string Name { get; set; }

        public Guid ProjectGuid { get; set; }

        public Questions Questions
        {
            get
            {
                return m_Questions;
            }
        }


        /// <summary>
        /// Validates one repeat instance by moving CurrentRepeatIndex to repeatIndex, running
        /// IsValid and moving it back. Example: with the current index at 1, IsValid(3) checks
        /// instance 3 and leaves the index at 1. A group that is not repeated ignores repeatIndex.
        /// </summary>
        public bool IsValid(int repeatIndex)
        {
            int originalRepeatIndex = -1;
            bool valid = false;

            if (IsRepeated)
            {
                originalRepeatIndex = CurrentRepeatIndex;
                CurrentRepeatIndex = repeatIndex;
            }

            valid = IsValid();

            if (IsRepeated)
            {
                CurrentRepeatIndex = originalRepeatIndex;
            }

            return valid;
        }

        /// <summary>
        /// There is no early exit: IsValid runs on every child even after one fails. An empty
        /// layout counts as valid.
        /// </summary>
        public bool IsValid()
        {
            bool result = true;

            foreach (ILayoutNode layoutItem in Layout)
            {
                if (!layoutItem.IsValid())
                {
                    result = false;
                }
            }

            return result;
        }

        public List<ILayoutNode> Layout
        {
            get
            {
                return m_LayoutNodes;
            }
        }
        /// <summary>
        /// The setter dereferences value to bind it to this group's store, so value must not be
        /// null.
        /// </summary>
        public Condition ActiveConditions
        {
            get
            {
                return m_ActiveConditions;
            }
            set
            {
                m_ActiveConditions = value;
                m_ActiveConditions.PropertyStateStore = m_State;
            }
        }

        public Condition VisibleConditions
        {
            get
            {
                return m_VisibleConditions;
            }
            set
            {
                m_VisibleConditions = value;
                m_VisibleConditions.PropertyStateStore = m_State;
            }
        }

        public bool IsRepeated
        {
            get
            {
                return m_IsRepeated;
            }
            set
            {
                m_IsRepeated = value;
            }
        }

        public List<PlaceholderReference> RepeatPlaceholders
        {
            get
            {
                return m_RepeatPlaceholders;
            }
            set
            {
                m_RepeatPlaceholders = value;
            }
        }

        public string RepeatTitle
        {
            get
            {
                return m_RepeatTitle;
            }
            set
            {
                m_RepeatTitle = value;
            }
        }

        /// <summary>
        /// Passes the current store to the evaluator, so the result can depend on which repeat
        /// instance is current; the cast expects a string or null back.
        /// </summary>
        public string RepeatTitleFormatted
        {
            get
            {
                return (string)AnswerExpressionBuilder.EvaluateValidReferences(RepeatTitle, m_Wizard, PropertyStateStore, ProjectGuid, Name);
            }
        }

        /// <summary>
        /// RepeatCount and CurrentRepeatIndex both need the store to be a RepeatingPropertyState,
        /// or the cast throws InvalidCastException.
        /// </summary>
        public int RepeatCount
        {
            get
            {
                return ((RepeatingPropertyState)PropertyStateStore).Count;
            }
        }

        public int CurrentRepeatIndex
        {
            get { return ((RepeatingPropertyState)PropertyStateStore).CurrentIndex; }
            set { ((RepeatingPropertyState)PropertyStateStore).CurrentIndex = value; }
        }

        /// <summary>
        /// Effective activeness is IsActiveSelf AND HasActiveDesiredChildren, compared before and
        /// after the active condition is re-evaluated; children are told only when it changes.
        /// Example: self true and desired children true give old = true. If the condition now
        /// fails, new = false, so IsActive is cleared and children get BubbleActiveChanged(false).
        /// If the group was visible, it is also hidden and children get
        /// BubbleVisibleChanged(false).
        /// </summary>
        private void SetActive()
        {
            bool oldState = false;
            bool newState = false;

            oldState = m_State.GetIsActiveSelf(this) && m_State.GetHasActiveDesiredChildren(this);

            m_State.SetIsActiveSelf(this, ActiveConditions.CheckCondition());

            newState = m_State.GetIsActiveSelf(this) && m_State.GetHasActiveDesiredChildren(this);

            if (oldState != newState)
            {
                m_State.SetIsActive(this, newState);
                foreach (var layoutItem in Layout)
                {
                    layoutItem.BubbleActiveChanged(newState);
                }

                if (newState == false)
                {     //Changed off
                    if (m_State.GetIsVisible(this))
                    {
                        m_State.SetIsVisible(this, false);
                        foreach (var layoutItem in Layout)
                        {
                            layoutItem.BubbleVisibleChanged(false);
                        }
                    }
                }
                else if (IsVisibleSelf && m_State.GetHasVisibleDesiredChildren(this) && !m_State.GetIsVisible(this)) //Changed On
                {
                    m_State.SetIsVisible(this, true);
                    foreach (var layoutItem in Layout)
                    {
                        layoutItem.BubbleVisibleChanged(true);
                    }
                }
            }
        }

        /// <summary>
        /// Uses the same old/new comparison for visibility. IsVisibleSelf includes IsActive, so
        /// while the group is inactive both values are false and no child is told; SetActive
        /// restores visibility when activeness returns.
        /// </summary>
        private void SetVisible()
        {
            bool oldState = false;
            bool newState = false;

            oldState = IsVisibleSelf && m_State.GetHasVisibleDesiredChildren(this);

            m_State.SetIsVisibleSelf(this, m_VisibleConditions.CheckCondition());

            newState = IsVisibleSelf && m_State.GetHasVisibleDesiredChildren(this);

            if (oldState != newState)
            {
                m_State.SetIsVisible(this, newState);
                foreach (var layoutItem in Layout)
                {
                    layoutItem.BubbleVisibleChanged(newState);
                }
            }
        }

        /// <summary>
        /// Binds both conditions to the current wizard and this group, then evaluates them.
        /// </summary>
        internal void SetParents()
        {
            ActiveConditions.SetParents(m_Wizard, this);
            VisibleConditions.SetParents(m_Wizard, this);

            SetActive();
            SetVisible();
        }

        /// <summary>
        /// Re-evaluates this group before resetting the children, then asks the wizard to update
        /// repeat action parents for this Guid. Wizard is dereferenced, so one must be assigned.
        /// </summary>
        public void Reset()
        {
            ActiveConditions.Reset(m_Wizard, this);
            VisibleConditions.Reset(m_Wizard, this);
            SetActive();
            SetVisible();

            //Reset all downstream items
            foreach (ILayoutNode layoutItem in Layout)
            {
                layoutItem.ResetLayoutFromParent();
            }

            Wizard.UpdateRepeatActionParents(Guid);
        }

        /// <summary>
        /// Depth-first search that starts at this group when parentNode is null. A matching node is
        /// returned before its children are searched, and the first match in child order wins. A
        /// node that is an ILayoutStructure is walked through Items, never through Layout. Returns
        /// null when nothing matches.
        /// </summary>
        public ILayoutNode FindChildObject(Guid objectId, ILayoutNode parentNode = null)
        {
            ILayoutNode formChildNode = null;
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

                if (parentNode is ILayoutStructure)
                {
                    foreach (ILayoutNode childNode in ((ILayoutStructure)parentNode).Items)
                    {
                        formChildNode = FindChildObject(objectId, childNode);
                        if (formChildNode != null)
                        {
                            return formChildNode;
                        }
                    }
                }
                else if (parentNode is ILayoutContainer)
                {
                    foreach (ILayoutNode childNode in ((ILayoutContainer)parentNode).Layout)
                    {
                        formChildNode = FindChildObject(objectId, childNode);
                        if (formChildNode != null)
                        {
                            return formChildNode;
                        }
                    }
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// A change in either condition re-evaluates only the matching state.
        /// </summary>
        private void ActiveConditionChanged()
        {
            SetActive();
        }

        private void VisibleConditionChanged()
        {
            SetVisible();
        }

        /// <summary>
        /// Swaps the store while keeping this group's six flags: they are read from the old store
        /// before m_State changes, then written into the new one, and both conditions are pointed
        /// at the new store. A null value is ignored and the old store stays. Only this group's
        /// flags are copied over.
        /// </summary>
        public Cybevex.QAWizard.PropertyState PropertyStateStore
        {
            get
            {
                return m_State;
            }
            set
            {
                if (value != null)
                {
                    bool isActive = m_State.GetIsActive(this);
                    bool isActiveSelf = m_State.GetIsActiveSelf(this);
                    bool isVisible = m_State.GetIsVisible(this);
                    bool isVisibleSelf = m_State.GetIsVisibleSelf(this);
                    bool hasActiveChildren = m_State.GetHasActiveDesiredChildren(this);
                    bool hasVisibleChildren = m_State.GetHasVisibleDesiredChildren(this);

                    m_State = value;
                    m_State.SetIsActive(this, isActive);
                    m_State.SetIsActiveSelf(this, isActiveSelf);
                    m_State.SetIsVisible(this, isVisible);
                    m_State.SetIsVisibleSelf(this, isVisibleSelf);
                    m_State.SetHasActiveDesiredChildren(this, hasActiveChildren);
                    m_State.SetHasVisibleDesiredChildren(this, hasVisibleChildren);
                    m_ActiveConditions.PropertyStateStore = value;
                    m_VisibleConditions.PropertyStateStore = value;
                }
            }
        }

        /// <summary>
        /// Inserts a new instance just after the current one. It makes the new instance current
        /// only long enough for Reset to evaluate its conditions and children, then restores the
        /// index. Example: with current index 2, it inserts at 3, runs Reset with index 3, then
        /// sets back the index read after InsertAt.
        /// </summary>
        public void InsertRepeatedInstance()
        {
            int originalIndex = 0;
            int newIndex = 0;
            RepeatingPropertyState state = (RepeatingPropertyState)PropertyStateStore;

            newIndex = state.CurrentIndex + 1;

            state.InsertAt(newIndex);

            originalIndex = state.CurrentIndex;
            state.CurrentIndex = newIndex;
            Reset();
            state.CurrentIndex = originalIndex;
        }

        /// <summary>
        /// Removes the instance without calling Reset.
        /// </summary>
        public void RemoveRepeatedInstance(int index)
        {
            ((RepeatingPropertyState)PropertyStateStore).RemoveAt(index);
        }

        /// <summary>
        /// IsDocumentEnabled follows IsDocumentRepeatSource, while IsContentEnabled needs a
        /// repeated group that is not a document repeat source, so the two are never both true.
        /// </summary>
        public bool IsDocumentEnabled
        {
            get
            {
                return IsDocumentRepeatSource;
            }
        }

        /// <summary>
        /// The base PropertyState.ForEach calls func once, so on a plain store this is a single
        /// pass.
        /// </summary>
        public void ForEach(System.Action func)
        {
            PropertyStateStore.ForEach(func);
        }

        public bool IsContentEnabled
        {
            get
            {
                return m_IsRepeated && !IsDocumentRepeatSource;
            }
        }



        public bool IsActive
        {
            get { return m_State.GetIsActive(this); }
        }
        public bool IsActiveSelf
        {
            get { return m_State.GetIsActiveSelf(this); }
        }
        public bool IsActiveDesiredAny
        {
            get { throw new NotImplementedException(); }
        }
        /// <summary>
        /// The stored flag is ANDed with IsActive, so an inactive group reports hidden even while
        /// its stored visible flag is still set; IsVisibleSelf does the same.
        /// </summary>
        public bool IsVisible
        {
            get { return m_State.GetIsVisible(this) && IsActive; }
        }
        public bool IsVisibleDesiredAny
        {
            get { throw new NotImplementedException(); }
        }
        public bool IsVisibleSelf
        {
            get { return m_State.GetIsVisibleSelf(this) && IsActive; }
        }
        /// <summary>
        /// A child reporting active sets HasActiveDesiredChildren at once. A child reporting
        /// inactive starts a scan, and the flag is cleared only if no child returns true from
        /// IsActiveDesiredAny. The group then turns on if it has desired children, passes its own
        /// condition and is not yet active, or turns off and hides if it has none while active;
        /// both return true. Example: a child reports active while IsActiveSelf is false, so the
        /// flag is set, neither branch fires and the method returns false.
        /// </summary>
        public bool TunnelActiveChanged(bool isChildActive)
        {
            //Before we do any processing for state changes bubbled up from the children,
            //we need to propegate any state changes up to children
            if (isChildActive)
            {
                m_State.SetHasActiveDesiredChildren(this, true);
            }
            else
            {
                bool childIsActive = false; //One child has to be an Active Desired Child for no change
                foreach (ILayoutNode layoutItem in m_LayoutNodes)
                {
                    childIsActive = layoutItem.IsActiveDesiredAny;
                    if (childIsActive)
                    {
                        break;
                    }
                }

                //AnyChildActiveDesired changed to False
                if (!childIsActive)
                {
                    m_State.SetHasActiveDesiredChildren(this, false);
                }
            }

            //Process state changes caused by children changes

            //newstate = has No active children desired() : no state change
            //oldstate = has active children desired() : no state change

            //oldstate = has active children desired() : state change
            //newstate = has no active children desired : set active state depending whether self active
            if (m_State.GetHasActiveDesiredChildren(this) && IsActiveSelf && !m_State.GetIsActive(this))
            {
                m_State.SetIsActive(this, true);

                if (IsVisibleSelf && m_State.GetHasVisibleDesiredChildren(this) && !m_State.GetIsVisible(this))
                {
                    m_State.SetIsVisible(this, true);
                }

                //ON
                return true;
            }
            else if (!m_State.GetHasActiveDesiredChildren(this) && m_State.GetIsActive(this))
            {
                m_State.SetIsActive(this, false);
                m_State.SetIsVisible(this, false);
                //OFF
                return true;
            }

            //Activeness relies on our parent. We don't want to propegate up (and cause loops)
            //unless our state has really changed
            if (isChildActive && !m_State.GetIsActive(this))
            {
                return false;
            }
            return true;
        }

        public void BubbleActiveChanged(bool isParentActive)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Visibility counterpart of TunnelActiveChanged, using IsVisibleDesiredAny and
        /// HasVisibleDesiredChildren; turning visibility off leaves the active flag alone.
        /// IsVisibleSelf includes IsActive, so an inactive group never turns visible here.
        /// </summary>
        public bool TunnelVisibleChanged(bool isChildVisible)
        {

            //Before we do any processing for state changes bubbled up from the children,
            //we need to propegate any state changes up to children
            if (isChildVisible)
            {
                m_State.SetHasVisibleDesiredChildren(this, true);
            }
            else
            {
                bool childIsActive = false; //One child has to be an Active Desired Child for no change
                foreach (ILayoutNode layoutItem in m_LayoutNodes)
                {
                    childIsActive = layoutItem.IsVisibleDesiredAny;
                    if (childIsActive)
                    {
                        break;
                    }
                }

                //AnyChildActiveDesired changed to False
                if (!childIsActive)
                {
                    m_State.SetHasVisibleDesiredChildren(this, false);
                }
            }

            //Process state changes caused by children changes

            //newstate = has No active children desired() : no state change
            //oldstate = has active children desired() : no state change

            //oldstate = has active children desired() : state change
            //newstate = has no active children desired : set active state depending whether self active
            if (m_State.GetHasVisibleDesiredChildren(this) && IsVisibleSelf && !m_State.GetIsVisible(this))
            {
                m_State.SetIsVisible(this, true);

                //ON
                return true;
            }
            else if (!m_State.GetHasVisibleDesiredChildren(this) && m_State.GetIsVisible(this))
            {
                m_State.SetIsVisible(this, false);
                //OFF
                return true;
            }

            //Activeness relies on our parent. We don't want to propegate up (and cause loops)
            //unless our state has really changed
            if (isChildVisible && !m_State.GetIsVisible(this))
            {
                return false;
            }
            return true;
        }

        public void BubbleVisibleChanged(bool isParentVisible)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Stops at the first child with errors; an empty layout gives false.
        /// </summary>
        public bool HasValidationErrors()
        {
            bool result = false;
            foreach (var layoutItem in m_LayoutNodes)
            {
                if (layoutItem.HasValidationErrors())
                {
                    return true;
                }
            }

            return result;
        }

        /// <summary>
        /// Builds a p element with pid set to the Guid. A repeated group adds a repeat element
        /// whose c is the instance count and whose guid is the Guid; it holds one qs element per
        /// instance with content, each tagged i with the CurrentIndex read during that pass, giving
        /// p &gt; repeat &gt; qs. A group that is not repeated puts its single qs directly under p.
        /// When nothing is produced, the returned array holds no p element.
        /// </summary>
        public XmlElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XmlDocument xmlDom, XmlElement labelsNode, Dictionary<Guid, string> providedData)
        {
            XmlElement xmlResult = null;

            XmlElement xmlChildren = null;

            xmlResult = xmlDom.CreateElement("p");
            xmlResult.Attributes.SetNamedItem(xmlDom.CreateAttribute("pid")).Value = Guid.ToString();

            if (IsRepeated == true)
            {
                XmlElement xmlRepeat = null;
                xmlRepeat = xmlDom.CreateElement("repeat");
                xmlRepeat.Attributes.SetNamedItem(xmlDom.CreateAttribute("c")).Value = ((RepeatingPropertyState)PropertyStateStore).Count.ToString();
                xmlRepeat.Attributes.SetNamedItem(xmlDom.CreateAttribute("guid")).Value = Guid.ToString();

                ((RepeatingPropertyState)PropertyStateStore).ForEach(() =>
                    {
                        xmlChildren = SerializeDataInternal(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData);

                        //Child elements are attached to a new node (the repeat instance)
                        if (xmlChildren != null)
                        {
                            xmlChildren.Attributes.SetNamedItem(xmlDom.CreateAttribute("i")).Value = ((RepeatingPropertyState)PropertyStateStore).CurrentIndex.ToString();
                            xmlRepeat.AppendChild(xmlChildren);
                        }
                    });

                //Only attach the repeat node if there is something beneath it
                if (xmlRepeat.HasChildNodes)
                {
                    xmlChildren = xmlRepeat;
                }
                else
                {
                    xmlChildren = null;
                }
            }
            else
            {
                //Non Repeated (Simple) question, pass the same node along for child elements to be added to it
                xmlChildren = SerializeDataInternal(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData);
            }

            if (xmlChildren == null)
            {
                return new XmlElement[1];
            }

            xmlResult.AppendChild(xmlChildren);

            return new XmlElement[] { xmlResult };
        }

        /// <summary>
        /// With the VisibleOnly bit set in format, children are written only while IsVisible is
        /// true; other bits do not affect this test. Null child arrays are skipped. No qs element
        /// is built when nothing was collected, so null is returned and the caller drops this
        /// instance.
        /// </summary>
        private XmlElement SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XmlDocument xmlDom, XmlElement labelsNode, Dictionary<Guid, string> providedData)
        {
            XmlElement xmlChildren = null;
            List<XmlElement> allChildNodes = new List<XmlElement>();

            if ((format & AnswerFileFormat.VisibleOnly) != AnswerFileFormat.VisibleOnly || IsVisible)
            {
                foreach (ILayoutNode layoutItem in m_LayoutNodes)
                {
                    XmlElement[] childElements = null;
                    childElements = layoutItem.SerializeData(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData);

                    //save reference
                    if (childElements != null)
                    {
                        allChildNodes.AddRange(childElements);
                    }
                }

                if (allChildNodes.Count > 0)
                {
                    xmlChildren = xmlDom.CreateElement("qs");
                    foreach (XmlElement childElement in allChildNodes)
                    {
                        xmlChildren.AppendChild(childElement);
                    }
                }
            }

            return xmlChildren;
        }
    }
}
