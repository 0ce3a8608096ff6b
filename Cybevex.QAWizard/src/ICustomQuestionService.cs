using System;
using System.IO;
using System.Xml.Linq;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Lets custom questions supply their own validation, HTML rendering and answer file handling.
    /// Every member takes the question's id, so one service can handle several custom question
    /// types.
    /// </summary>
    public interface ICustomQuestionService
    {
        /// <summary>
        /// Check if the specified properties are valid for the custom question.
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        /// <param name="props">The propertires of the custom question</param>
        /// <param name="validationMessage">Any validation message to provide back</param>
        bool IsValid(Guid customQuestionId, CustomQuestionProperties props, ref string validationMessage);

        /// <summary>
        /// Writes the HTML for this custom question to the specified writer
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        void WriteHtml(Guid customQuestionId, string controlPrefix, CustomQuestionProperties props, TextWriter writer);

        /// <summary>
        /// Writes this custom question into the specified answer file node
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        void FillAnswerFileNode(Guid customQuestionId, XElement answerFileNode, CustomQuestionProperties props);

        /// <summary>
        /// Reads the answer file node into the custom question
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        void ReadAnswerFileNode(Guid customQuestionId, XElement answerFileNode, CustomQuestionProperties props);

        /// <summary>
        /// If this custom question is editable when <c>true</c> then
        /// this question can fail validation.
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        bool HasBeenAnswered(Guid customQuestionId, CustomQuestionProperties props);

        /// <summary>
        /// Called only the first time this question is displayed
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        void InitialiseInputs(Guid customQuestionId, CustomQuestionProperties props);

        /// <summary>
        /// Called when any of the input controls are changed
        /// </summary>
        /// <param name="customQuestionId">Corresponds with the gallery item 'unique id'</param>
        void InputChanged(Guid customQuestionId, CustomQuestionInput input, object oldValue, CustomQuestionProperties props);
    }
}
