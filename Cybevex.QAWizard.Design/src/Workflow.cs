/*
 * Models a workflow as a tree: each Workflow holds its own states plus nested parallel sections,
 * and each section is itself a Workflow identified by ParallelSectionGuid. States name their
 * section through their own ParallelSectionGuid, with Guid.Empty meaning they belong to no
 * section. Many queries walk the tree recursively, flattening states (FullStateList) or sections
 * (FullSectionList) depth-first. The sorted state lists move the fixed start state to the front,
 * so States must hold one before they are read.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// This class defines the WorkFlow of a screen to screen context
    /// </summary>
    [Serializable()]
    public class Workflow
    {
        /// <summary>
        /// List of states of workflows
        /// </summary>
        public List<WorkflowState> States { get; set; }

        public List<Workflow> ParallelSections { get; set; }

        public string Name { get; set; }

        public Guid ParallelSectionGuid { get; set; }

        public Workflow()
        {
            ParallelSections = new List<Workflow>();
            // Each new workflow gets a fresh section Guid, so GetSection(Guid.Empty) returns this
            // workflow only after that Guid has been set to Guid.Empty.
            ParallelSectionGuid = Guid.NewGuid();
        }

        /// <summary>
        /// A workflow counts as present only when its start state has at least one outgoing
        /// transition; null States gives false.
        /// </summary>
        public bool HasWorkflow
        {
            get
            {
                StartWorkflowState startState = GetStartState();
                if (startState == null)
                {
                    return false;
                }

                return startState.Transitions.Count > 0;
            }
        }

        public StartWorkflowState GetStartState()
        {
            if (States == null)
            {
                return null;
            }

            // Only this level's States is searched; First throws InvalidOperationException when no
            // StartWorkflowState is there.
            return (StartWorkflowState)States.First(s => s is StartWorkflowState);
        }

        public List<WorkflowState> DirectStates
        {
            get
            {
                if (States == null)
                {
                    return new List<WorkflowState>();
                }
                
                // Finish states are dropped, the rest are sorted by name and the first fixed state
                // is moved to the front: states C, Start, A become Start, A, C. First throws if no
                // fixed state remains.
                List<WorkflowState> stateList = States.Where(s => !(s is FinishWorkflowState)).OrderBy(s => s.Name).ToList();

                WorkflowState startState = stateList.First(s => s.IsFixedState);
                stateList.Remove(startState);
                stateList.Insert(0, startState);

                return stateList;
            }
        }

        public List<WorkflowState> AllStatesWithoutFinish
        {
            get
            {
                if (States == null)
                {
                    return new List<WorkflowState>();
                }

                // Same ordering as DirectStates but over the states of every nested section too;
                // the null check covers only this level's States.
                List<WorkflowState> stateList = FullStateList.Where(s => !(s is FinishWorkflowState)).OrderBy(s => s.Name).ToList();

                WorkflowState startState = stateList.First(s => s.IsFixedState);
                stateList.Remove(startState);
                stateList.Insert(0, startState);

                return stateList;
            }
        }

        public List<WorkflowState> FullStateList
        {
            get
            {
                // Depth-first: this level's states come first, then each section's full list in
                // order; null States at any level adds nothing.
                List<WorkflowState> returnState = new List<WorkflowState>();

                if (States != null)
                {
                    returnState.AddRange(States);
                }

                foreach (Workflow subFlow in ParallelSections)
                {
                    returnState.AddRange(subFlow.FullStateList);
                }

                return returnState;
            }
        }

        /// <summary>
        /// Each child section is followed by its own descendants, and the workflow itself is left
        /// out: sections A (holding A1) and B give A, A1, B.
        /// </summary>
        public List<Workflow> FullSectionList()
        {
            List<Workflow> returnList = new List<Workflow>();

            foreach(Workflow subFlow in ParallelSections)
            {
                returnList.Add(subFlow);
                returnList.AddRange(subFlow.FullSectionList());
            }

            return returnList;
        }

        /// <summary>
        /// Only direct child sections are checked, not deeper ones; the name comparison is
        /// case-sensitive.
        /// </summary>
        public bool HasParallelSection(string sectionName)
        {
            foreach (Workflow subFlow in ParallelSections)
            {
                if (subFlow.Name == sectionName)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Only direct child sections are checked, not deeper ones.
        /// </summary>
        public bool HasParallelSection(Guid sectionGuid)
        {
            foreach (Workflow subFlow in ParallelSections)
            {
                if (subFlow.ParallelSectionGuid == sectionGuid)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Removes the state from this level or, failing that, from the first section in
        /// depth-first order that holds it; States must be non-null at each level searched.
        /// </summary>
        public bool RemoveState(WorkflowState state)
        {
            if (States.Contains(state))
            {
                States.Remove(state);
                return true;
            }

            foreach (Workflow section in ParallelSections)
            {
                if (section.RemoveState(state))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Trace: next outside any section gives false; current outside and next inside gives true;
        /// otherwise the result is false only when current's section is a direct child of next's
        /// section, and true otherwise, including when both are in the same section. Next's section
        /// must be nested in this workflow, or Find returns null and the call throws.
        /// </summary>
        public bool IsEnteringParallel(WorkflowState currentState, WorkflowState nextState)
        {
            if (nextState.ParallelSectionGuid == Guid.Empty)
            {
                return false;
            }

            if (currentState.ParallelSectionGuid == Guid.Empty)
            {
                return true;
            }

            //If the next state is in a row (visible) sub section
            //Check that is isn't in the same column (not visible) section
            //This one bit of magic allows for parallel workflows as long as the states are all only one column section
            if(FullSectionList().Find(s => s.ParallelSectionGuid == nextState.ParallelSectionGuid).HasParallelSection(currentState.ParallelSectionGuid))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Collects, across every level, each transition whose target StateId equals stateGuid,
        /// mapped to the state that owns it; Add throws if the same transition object is met twice.
        /// </summary>
        public Dictionary<StateTransition, WorkflowState> ExitTransitions(Guid stateGuid)
        {
            Dictionary<StateTransition, WorkflowState> validTransitions = new Dictionary<StateTransition, WorkflowState>();

            foreach (WorkflowState state in States)
            {
                foreach (StateTransition transition in state.Transitions)
                {
                    if (transition.StateId == stateGuid)
                    {
                        validTransitions.Add(transition, state);
                    }
                }
            }

            foreach (Workflow workFlow in ParallelSections)
            {
                Dictionary<StateTransition, WorkflowState> subTransitions = workFlow.ExitTransitions(stateGuid);
                foreach (StateTransition transition in subTransitions.Keys)
                {
                    validTransitions.Add(transition, subTransitions[transition]);
                }
            }
            
            return validTransitions;
        }

        public List<WorkflowState> ValidTransitions(WorkflowState fromState)
        {
            List<WorkflowState> validTransitions = new List<WorkflowState>();
            // If fromState is in this section, the result is this level's states plus those of its
            // direct child sections. Otherwise each child is asked in turn, and the first
            // non-empty answer gets this level's states appended, so a deeply nested state reaches
            // its own section, its children and every ancestor level, but not sibling sections.
            if (fromState.ParallelSectionGuid == ParallelSectionGuid)
            {
                validTransitions.AddRange(States);
                foreach (Workflow workFlow in ParallelSections)
                {
                        validTransitions.AddRange(workFlow.States);
                }
            }
            else
            {
                foreach (Workflow workFlow in ParallelSections)
                {
                    validTransitions = workFlow.ValidTransitions(fromState);
                    if (validTransitions.Count > 0)
                    {
                        validTransitions.AddRange(States);
                        return validTransitions;
                    }
                }
            }

            return validTransitions;
        }

        /// <summary>
        /// Guid.Empty returns this workflow only if its own Guid is empty, else null; any other
        /// Guid is looked up among nested sections only, so this workflow's own non-empty Guid
        /// gives null.
        /// </summary>
        public Workflow GetSection(Guid parallelSectionGuid)
        {
            if (parallelSectionGuid == Guid.Empty)
            {
                if (ParallelSectionGuid == Guid.Empty)
                {
                    return this;
                }
                return null;
            }
            return FullSectionList().Find(s => s.ParallelSectionGuid == parallelSectionGuid);
        }

        public WorkflowState GetState(Guid stateGuid)
        {
            // Searches this level and all nested sections, returning null when no state has that
            // Id.
            return FullStateList.Find(s => s.Id == stateGuid);
        }
    }
}
