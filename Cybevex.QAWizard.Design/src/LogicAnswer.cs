/*
 * Abstract answer base with a tag value and a hide flag. Its Clone step copies both onto the
 * result before the Answer base runs.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public abstract class LogicAnswer : Answer
    {
        public LogicAnswer()
        {
            // TagValue starts as an empty string, not null.
            this.TagValue = "";
        }

        public string TagValue { get; set; }

        public bool HideValue { get; set; }

        internal override Answer Clone(Answer result)
        {
            LogicAnswer logicResult = (LogicAnswer)result;
            logicResult.TagValue = TagValue;
            logicResult.HideValue = HideValue;
            return base.Clone(result);
        }
    }
}
