/*
 * Builds string ids for wizard questions, answers, tab groups and sections. Each id starts with a
 * type letter and the element's ID or guid. If the element's fragment is not its own session, the
 * id gets an 'F' prefix built from the fragment's instance id, with dashes turned into
 * underscores. Elements inside a layout repeat then get one '_index' suffix per repeat level.
 * Those indexes come from a supplied stack of indexes, or, when no stack is given, from walking up
 * the repeat-row chain. Answer ids reuse the question id.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Answer = Cybevex.QAWizard.Answer;
using Question = Cybevex.QAWizard.Question;
using Section = Cybevex.QAWizard.Section;
using TabGroup = Cybevex.QAWizard.TabGroup;

namespace Cybevex.ViewModel.Core
{
    public class IdHelper
    {
        /// <summary>
        /// The repeat stack replaces the element's own repeat position, but it is consulted only
        /// when LayoutRepeatParent is set, so a stack passed for a non-repeated question has no
        /// effect.
        /// </summary>
        public static string IdFor(Question currentQuestion, Stack<int> repeatStack)
        {
            string result;
            // A fragment that is its own session gets no fragment prefix. Example: question 5 in
            // such a session gives 'Q5'. In another fragment it gives 'F', the instance id with
            // underscores for dashes, then '_Q5'.
            if (currentQuestion.WizardFragment != currentQuestion.WizardFragment.WizardSession)
            {
                result = "F" + currentQuestion.WizardFragment.InstanceId.ToString().Replace("-", "_") + "_Q" + currentQuestion.ID;
            }
            else
            {
                result = "Q" + currentQuestion.ID;
            }

            if (currentQuestion.LayoutRepeatParent != null)
            {
                // With no stack, indexes are read from the repeat-row chain; an empty stack adds
                // nothing.
                if (repeatStack == null)
                {
                    result += AppendRepeat(currentQuestion.LayoutRepeatParent);
                }
                else
                {
                    result += AppendRepeat(repeatStack);
                }
            }

            return result;
        }

        public static string IdFor(Question currentQuestion)
        {
            return IdFor(currentQuestion, null);
        }

        public static string IdFor(Answer currentAnswer)
        {
            return IdFor(currentAnswer, null);
        }

        public static string IdFor(TabGroup currentTab)
        {
            return IdFor(currentTab, null);
        }
        public static string IdFor(Section currentSection)
        {
            return IdFor(currentSection, null);
        }

        /// <summary>
        /// Returns the page count of the question's session as text rather than an id.
        /// </summary>
        public static string FetchPageCount(Question currentQuestion)
        {
            return currentQuestion.WizardFragment.WizardSession.Pages.Count.ToString();
        }

        public static string IdFor(Answer currentAnswer, Stack<int> repeatStack)
        {
            // Example: answer 3 of question 5 in the top-level session, outside any repeat, gives
            // 'Q5-A3'.
            return IdFor(currentAnswer.Question, repeatStack) + "-A" + currentAnswer.ID;
        }

        /// <summary>
        /// Same scheme as the question overload, but uses an 'L' marker followed by the tab group
        /// model's guid instead of a question ID.
        /// </summary>
        public static string IdFor(TabGroup currentTab, Stack<int> repeatStack)
        {
            string result;
            if (currentTab.WizardFragment != currentTab.WizardFragment.WizardSession)
            {
                result = "F" + currentTab.WizardFragment.InstanceId.ToString().Replace("-", "_") + "_L" + currentTab.TabGroupModel.TabGroupGuid;
            }
            else
            {
                result = "L" + currentTab.TabGroupModel.TabGroupGuid;
            }

            if (currentTab.LayoutRepeatParent != null)
            {
                if (repeatStack == null)
                {
                    result += AppendRepeat(currentTab.LayoutRepeatParent);
                }
                else
                {
                    result += AppendRepeat(repeatStack);
                }
            }

            return result;
        }

        /// <summary>
        /// Same scheme again, with an 'L' marker followed by the section's own guid.
        /// </summary>
        public static string IdFor(Section currentSection, Stack<int> repeatStack)
        {
            string result;
            if (currentSection.WizardFragment != currentSection.WizardFragment.WizardSession)
            {
                result = "F" + currentSection.WizardFragment.InstanceId.ToString().Replace("-", "_") + "_L" + currentSection.SectionGuid;
            }
            else
            {
                result = "L" + currentSection.SectionGuid;
            }

            if (currentSection.LayoutRepeatParent != null)
            {
                if (repeatStack == null)
                {
                    result += AppendRepeat(currentSection.LayoutRepeatParent);
                }
                else
                {
                    result += AppendRepeat(repeatStack);
                }
            }

            return result;
        }


        /// <summary>
        /// Appends the row's index within its collection, then recurses through ParentState, so the
        /// innermost repeat comes first. Example: row 2 inside parent row 0, which has no further
        /// parent, gives '_2_0'.
        /// </summary>
        private static string AppendRepeat(RepeatRow repeat)
        {
            string append = "_" + repeat.RepeatRows.IndexOf(repeat).ToString();

            if (repeat.RepeatRows.ParentState != null)
                append = append + AppendRepeat(repeat.RepeatRows.ParentState);

            return append;
        }

        /// <summary>
        /// A Stack enumerates from the most recently pushed index back to the first, so the last
        /// index pushed is written first. Example: pushing 0 and then 2 yields '_2_0'.
        /// </summary>
        private static string AppendRepeat(Stack<int> repeatStack)
        {
            if (repeatStack.Count == 0)
                return "";

            string result = "";

            foreach (int index in repeatStack)
                result += "_" + index;

            return result;
        }
    }
}
