/*
 * Maps a question-type value to the Question subclass that handles it and constructs that subclass
 * with the given guid and property state. Thirteen types have a dedicated subclass. Any other
 * value, including None and types such as Ink, Validator or Numeric, gets a plain Question that
 * keeps the requested type. Callers rely on this single switch, so a new subclass is only produced
 * here once a case is added for it.
 */
using System;
using Microsoft.VisualBasic;

namespace Cybevex.QAWizard
{
    public class QuestionFactory
    {
        /// <summary>
        /// Each subclass constructor here takes only the guid and property state and supplies its
        /// own type. Only the default branch passes questionType through.
        /// </summary>
        public static Question Create(Guid questionGuid, QuestionType.QuestionTypeEnum questionType, PropertyState propertyState)
        {
            switch (questionType)
            {
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                    return new AddressQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.AutoLogic:
                    return new AutoLogicQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.Barcode:
                    return new BarcodeQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.Chart:
                    return new ChartQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.ContentLibrary:
                    return new ContentLibraryQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.Datasource:
                    return new DatasourceQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.GroupLogic:
                    return new GroupLogicQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.Label:
                    return new LabelQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.SignOff:
                    return new SignoffQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.SimpleLogic:
                    return new SimpleLogicQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.UserPrompt:
                    return new UserPromptQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.Variable:
                    return new VariableQuestion(questionGuid, propertyState);
                case QuestionType.QuestionTypeEnum.RichText:
                    return new RichTextQuestion(questionGuid, propertyState);
                default:
                    // Falling through to the base class means an unlisted type still yields a
                    // usable Question rather than an error.
                    return new Question(questionGuid, questionType, propertyState);
            }
        }
    }
}
