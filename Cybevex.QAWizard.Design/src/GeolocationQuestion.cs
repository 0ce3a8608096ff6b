/*
 * Question of the geolocation type with a high-accuracy flag; it accepts any parent. Cloning makes
 * a question with a new Guid, copies HighAccuracy, then lets the base CloneWithoutAnswers fill the
 * shared state, passing it the id counter by reference.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class GeolocationQuestion : Question
    {
        public GeolocationQuestion(Guid questionGuid)
            : base(questionGuid)
        {
        }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Geolocation; }
        }

        public override bool IsValidParent(Question parent)
        {
            return true;
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            GeolocationQuestion result = new GeolocationQuestion(System.Guid.NewGuid());
            result.HighAccuracy = this.HighAccuracy;

            CloneWithoutAnswers(ref nextQuestionId, result);
            return result;
        }

        public bool HighAccuracy { get; set; }
    }
}
