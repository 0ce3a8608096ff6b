/*
 * Runs a callback once for each index that a repeat source yields, refreshing the shared action
 * input before every call.
 */
using System;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ActionInputRepeater
    {
        private ActionInput m_Input;
        private IRepeatSource m_RepeatSource;
        private ActionProperties m_Properties;

        public ActionInputRepeater(ActionProperties properties, ActionInput input, IRepeatSource repeatSource)
        {
            m_Properties = properties;
            m_Input = input;
            m_RepeatSource = repeatSource;
        }

        public void ForEach(Action<int> func)
        {
            m_RepeatSource.RepeatSourceForEach(delegate(int index)
            {
                // The same m_Input is refreshed before each callback, so func always runs right
                // after UpdateActionInput for that pass.
                m_Properties.UpdateActionInput(m_Input, false);
                func(index);
            });
        }
    }
}
