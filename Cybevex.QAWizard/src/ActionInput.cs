/*
 * Builds a runtime input by copying each field listed here from a design input. ChildInputs is not
 * copied here; Action.CreateActionInputs builds it separately.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class ActionInput : Cybevex.QAWizard.Design.ActionInput
    {
        public ActionInputRepeater RepeatSource { get; set; }
        /// <summary>
        /// Only the listed fields are copied; RepeatSource stays null until set.
        /// </summary>
        public ActionInput(Design.ActionInput actionInputModel)
        {
            RoutingTypeId = actionInputModel.RoutingTypeId;
            RoutingOptionGuid = actionInputModel.RoutingOptionGuid;
            TemplateGuid = actionInputModel.TemplateGuid;
            ElementTypeId = actionInputModel.ElementTypeId;
            SourceType = actionInputModel.SourceType;
            QuestionGuid = actionInputModel.QuestionGuid;
            AnswerGuid = actionInputModel.AnswerGuid;
            FieldName = actionInputModel.FieldName;
            FixedValue = actionInputModel.FixedValue;
            OutputValue = actionInputModel.OutputValue;
            Language = actionInputModel.Language;
            Key = actionInputModel.Key;
            TypeValue = actionInputModel.TypeValue;
        }
    }
}
