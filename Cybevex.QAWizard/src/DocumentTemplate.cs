/*
 * Wraps a design-time template model and builds its Condition from the model's conditions and the
 * given layout repeat row, passing null as the third argument.
 */
using System;
using System.Xml.Serialization;
using System.Xml.XPath;

namespace Cybevex.QAWizard
{
    [Serializable]
	public class DocumentTemplate
	{
		public QAWizard.Design.DocumentTemplate DocumentTemplateModel { get; set; }
		public Condition Conditions { get; set; }

		public DocumentTemplate(QAWizard.Design.DocumentTemplate model, RepeatRow layoutRepeatParent)
		{
			DocumentTemplateModel = model;
			Conditions = new Condition(model.Conditions, layoutRepeatParent, null);
		}
	}
}
