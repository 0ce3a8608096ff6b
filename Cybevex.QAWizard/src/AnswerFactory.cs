/*
 * Turns a design-model answer into the runtime answer object for its question type, and hands the
 * same model and owning question to whichever constructor matches.
 */
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Picks the answer subclass from the question type in the design model.
    /// </summary>
    internal class AnswerFactory
    {
        /// <summary>
        /// The model must carry its question, because that question's type is read before any
        /// constructor runs; a null model or a null model question throws NullReferenceException
        /// here.
        /// </summary>
        public static Answer Create(Cybevex.QAWizard.Design.Answer model, Question parentQuestion)
        {
            // The switch uses the type of the model's own question; parentQuestion is only passed
            // through and is not checked against it.
            switch(model.Question.QuestionTypeID)
            {
                case Design.QuestionType.QuestionTypeEnum.AddressPrompt:
                    return new AddressAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.AutoLogic:
                    // This constructor casts the model to its design AutoLogicAnswer form, so a
                    // model of another class throws at creation rather than on first read.
                    return new AutoLogicAnswer(model, parentQuestion);
                
                case Design.QuestionType.QuestionTypeEnum.Barcode:
                    return new BarcodeAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.Datasource:
                    return new DatasourceAnswer(model, parentQuestion);
                    
                case Design.QuestionType.QuestionTypeEnum.GroupLogic:
                    return new GroupLogicAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.Label:
                    return new LabelAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.SimpleLogic:
                    return new SimpleLogicAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.UserPrompt:
                    return new UserPromptAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.Variable:
                    return new VariableAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.Custom:
                    return new CustomAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.Geolocation:
                    return new GeolocationAnswer(model, parentQuestion);

                case Design.QuestionType.QuestionTypeEnum.Numeric:
                    // Saving to text is left to the numeric question, which the answer gets by
                    // casting its question when needed.
                    return new NumericAnswer(model, parentQuestion);

                // Question types not listed get the plain base Answer.
                default:
                    return new Answer(model, parentQuestion);
            }
        }

    }
}
