/*
 * Defines an auto-logic question: a LogicQuestion that is not a display question type and may be
 * placed only under a data source question whose SelectionType is None.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Framework auto logic
    /// </summary>
    [Serializable]
    public sealed class AutoLogicQuestion : LogicQuestion
    {
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.AutoLogic;
            }
        }

        public AutoLogicQuestion(Guid questionGuid)
            : base(questionGuid)
        {
        }

        public override bool IsValidParent(Question parent)
        {
            // Both checks must hold, so a Datasource parent with any other SelectionType returns
            // false, and so does a parent of any other type.
            if (parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource
                && parent.SelectionType == SelectionType.None)
                return true;
            return false;
        }

        public override bool IsDisplayQuestionType
        {
            get
            {
                return false;
            }
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            // The copy gets a new Guid, and the base helper shares the caller's question counter
            // by reference.
            AutoLogicQuestion result = new AutoLogicQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, result);
            return result;
        }
    }
}
