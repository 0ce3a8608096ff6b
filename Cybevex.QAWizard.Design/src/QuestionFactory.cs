/*
 * Maps a question type value to a new instance of the matching question class with the given GUID.
 * The switch is the one place that links each type value to its class. A type value with no case
 * here, including None, gives a plain Question. Each class listed reports its type through
 * QuestionTypeID, so a question built here and saved can be rebuilt from that value.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    public class QuestionFactory
    {
        /// <summary>
        /// Only the GUID is passed on. Each class's constructor sets its own defaults, and no ID is
        /// set here.
        /// </summary>
        public static Question Create(Guid questionGuid, QuestionType.QuestionTypeEnum questionType)
        {
            switch (questionType)
            {
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                    return new AddressQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.AutoLogic:
                    return new AutoLogicQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Barcode:
                    return new BarcodeQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Chart:
                    return new ChartQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.ContentLibrary:
                    return new ContentLibraryQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Datasource:
                    return new DatasourceQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.GroupLogic:
                    return new GroupLogicQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Label:
                    return new LabelQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.SimpleLogic:
                    return new SimpleLogicQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.UserPrompt:
                    return new UserPromptQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Variable:
                    return new VariableQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.RichText:
                    return new RichTextQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Ink:
                    return new InkQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Validator:
                    return new ValidationQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Custom:
                    return new CustomQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Geolocation:
                    return new GeolocationQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Numeric:
                    return new NumericQuestion(questionGuid);
                case QuestionType.QuestionTypeEnum.Button:
                    return new ButtonQuestion(questionGuid);
                // A new type value with no case of its own lands here, and the object built would
                // report None rather than that type.
                default:
                    return new Question(questionGuid);
            }
        }
    }
}
