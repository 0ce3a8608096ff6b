/*
 * Question whose type is fixed to Custom and which owns a collection of routing inputs; it accepts
 * no parent. Cloning yields a question with a new Guid, the base question state, the same custom
 * type id and a separately cloned copy of each input, with answers left out.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class CustomQuestion : Question
    {
        private RoutingOptionCollection m_Inputs = null;

        public CustomQuestion(Guid questionGuid)
            : base(questionGuid)
        {
        }

        public Guid CustomQuestionTypeId { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Custom; }
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            CustomQuestion question = new CustomQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, question);
            question.CustomQuestionTypeId = this.CustomQuestionTypeId;

            // Inputs are cloned one by one, so the copy does not share this question's collection.
            foreach (RoutingOption input in Inputs)
            {
                question.Inputs.Add(input.Clone());
            }
            return question;
        }

        public RoutingOptionCollection Inputs
        {
            get
            {
                // The collection is created on first read, so Inputs returns an empty collection
                // rather than null, even after it was set to null.
                if (m_Inputs == null)
                {
                    m_Inputs = new RoutingOptionCollection();
                }
                return m_Inputs;
            }
            set
            {
                m_Inputs = value;
            }
        }

        public override bool IsValidParent(Question parent)
        {
            return false;
        }
    }
}
