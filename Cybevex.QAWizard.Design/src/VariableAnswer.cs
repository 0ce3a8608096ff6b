/*
 * Answer that holds a formula. A new one gets "[Formula]" as its data field and an empty formula,
 * and Clone copies only Formula before the base Clone.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class VariableAnswer : Answer
    {
        public VariableAnswer()
        {
            DataField = "[Formula]";
            Formula = "";
        }

        public string Formula { get; set; }

        public override Answer Clone()
        {
            VariableAnswer result = new VariableAnswer();
            result.Formula = Formula;
            return base.Clone(result);
        }
    }
}
