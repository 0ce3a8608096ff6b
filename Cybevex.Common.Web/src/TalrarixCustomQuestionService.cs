/*
 * Implements ICustomQuestionService by forwarding each call to the custom question that
 * ExtensionService.GetCustomQuestion returns for the given id and properties. The arguments are
 * passed on without the id. The lookup is repeated on every call, so no question instance is kept
 * between calls.
 */
using System;
using System.IO;
using System.Xml.Linq;
using Cybevex.ExtensionService;
using Cybevex.QAWizard;

namespace Cybevex.Common.Web
{
	internal class TalrarixCustomQuestionService : ICustomQuestionService
	{
		public bool IsValid(Guid customQuestionId, CustomQuestionProperties props, ref string validationMessage)
		{
			// validationMessage is passed by reference, so the question can set the message the
			// caller receives alongside the result.
			return ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).IsValid(props, ref validationMessage);
		}

		public void WriteHtml(Guid customQuestionId, string controlPrefix, CustomQuestionProperties props, TextWriter writer)
		{
			ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).WriteHtml(controlPrefix, props, writer);
		}

		public void FillAnswerFileNode(Guid customQuestionId, XElement answerFileNode, CustomQuestionProperties props)
		{
			ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).FillAnswerFileNode(answerFileNode, props);
		}

		public void ReadAnswerFileNode(Guid customQuestionId, XElement answerFileNode, CustomQuestionProperties props)
		{
			ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).ReadAnswerFileNode(answerFileNode, props);
		}

		public bool HasBeenAnswered(Guid customQuestionId, CustomQuestionProperties props)
		{
			return ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).HasBeenAnswered(props);
		}

		public void InitialiseInputs(Guid customQuestionId, CustomQuestionProperties props)
		{
			// Reset all output types
			foreach (CustomAnswer ans in props.Question.Answers)
			{
				// Before the question's own initialisation, each answer's output-type attribute in
				// props is reset to an empty string, clearing values left by earlier calls; the
				// question's InitialiseInputs then runs afterwards and can set them again.
				props.UpdateAttribute(ans.CustomAnswerModel.OutputTypeId, "");
			}

			ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).InitialiseInputs(props);
		}

		public void InputChanged(Guid customQuestionId, CustomQuestionInput input, object oldValue, CustomQuestionProperties props)
		{
			ExtensionService.ExtensionService.GetCustomQuestion(customQuestionId, props).InputChanged(input, oldValue, props);
		}
	}
}
