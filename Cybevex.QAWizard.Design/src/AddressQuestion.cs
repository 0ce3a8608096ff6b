/*
 * Describes an address-prompt question that may sit only under another address prompt. It copies
 * itself under a new Guid through the base class's clone helper.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Wizard question for reading address data
    /// </summary>
    [Serializable]
    public sealed class AddressQuestion : Question
    {
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.AddressPrompt;
            }
        }

        public AddressQuestion(Guid questionGuid)
            : base(questionGuid)
        {
        }

        /// <summary>
        /// Only an AddressPrompt parent is accepted; every other parent type falls through to
        /// false.
        /// </summary>
        public override bool IsValidParent(Question parent)
        {
            switch (parent.QuestionTypeID)
            {
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                    return true;
            }

            return false;
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            // A new Guid keeps the copy distinct from this question.
            AddressQuestion result = new AddressQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, result);
            return result;
        }
    }
}
