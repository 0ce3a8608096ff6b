/*
 * Copies twelve routing, source, question, answer and value properties from a design-model
 * escalation input into a new instance of a derived class marked serializable.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class EscalationInput : Design.EscalationInput
    {
        /// <summary>
        /// The argument must not be null, since reading its first property would then throw a
        /// NullReferenceException before any value is copied.
        /// </summary>
        public EscalationInput(Design.EscalationInput escalationInputModel)
        {
            RoutingOptionId = escalationInputModel.RoutingOptionId;
            RoutingTypeId = escalationInputModel.RoutingTypeId;
            RoutingOptionGuid = escalationInputModel.RoutingOptionGuid;
            TemplateGuid = escalationInputModel.TemplateGuid;
            ElementTypeId = escalationInputModel.ElementTypeId;
            SourceType = escalationInputModel.SourceType;
            QuestionGuid = escalationInputModel.QuestionGuid;
            AnswerGuid = escalationInputModel.AnswerGuid;
            FieldName = escalationInputModel.FieldName;
            FixedValue = escalationInputModel.FixedValue;
            OutputValue = escalationInputModel.OutputValue;
            Key = escalationInputModel.Key;
        }
    }
}
