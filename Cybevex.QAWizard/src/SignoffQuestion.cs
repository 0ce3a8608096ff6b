/*
 * A sign-off question that keeps a lazily created collection of sign-offs, with a spacing value
 * that defaults to 3. Validation fails a mandatory question that has no sign-offs. Serialization
 * writes the spacing and each sign-off's ID and value as XML under the question node. Cloning
 * builds a fresh instance with a new guid and hands the copying to the base class.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class SignoffQuestion : Question
    {
        private SignOffCollection m_Signoffs;

        public SignoffQuestion(Guid questionGuid, PropertyState propertyState) :
            base(questionGuid, QuestionType.QuestionTypeEnum.SignOff, propertyState)
        {
            Init();
        }

        /// <summary>
        /// Whatever type is passed here, Init afterwards resets QuestionTypeID to SignOff.
        /// </summary>
        public SignoffQuestion(Guid questionGuid, QuestionType.QuestionTypeEnum questionType, PropertyState propertyState) : 
            base(questionGuid, questionType, propertyState)
        {
            Init();
        }

        /// <summary>
        /// Called by both constructors. Reading Signoffs here forces the collection to be created,
        /// so every instance starts with spacing 3.
        /// </summary>
        private void Init()
        {
            QuestionTypeID = QuestionType.QuestionTypeEnum.SignOff;
            Signoffs.Spacing = 3;
        }

        /// <summary>
        /// Created on first access, so this property never returns null.
        /// </summary>
        public SignOffCollection Signoffs
        {
            get
            {
                if (m_Signoffs == null)
                {
                    m_Signoffs = new SignOffCollection();
                }
                return m_Signoffs;
            }
        }

        /// <summary>
        /// Only a mandatory question with zero sign-offs is invalid. In that case an error is added
        /// to the owning wizard, so Wizard must be set when this runs.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool Valid = true;
            if (Mandatory && Signoffs.Count == 0)
            {
                base.Wizard.AddMessage(NewError(My.Resources.Strings.MandatoryQuestionNotAnswered));
                LastValidationMessage = My.Resources.Strings.RequiredQuestion;
                Valid = false;
            }
            return Valid;
        }

        /// <summary>
        /// Produces one Signoffs element with a SignoffSpacing attribute and one Signoff child per
        /// entry, in collection order. For example, spacing 3 with two sign-offs yields two
        /// children. The Signoffs element is written even when the collection is empty, and
        /// forceQuestion is left unchanged.
        /// </summary>
        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XmlDocument xmlDom, XmlElement labelsNode, Dictionary<Guid, string> providedData, XmlElement questionNode, ref bool forceQuestion)
        {
            XmlElement signoffsNode = null;
            XmlElement signoffNode = null;
            XmlAttribute otherDetail = null;

            signoffsNode = xmlDom.CreateElement("Signoffs");
            signoffsNode.Attributes.SetNamedItem(xmlDom.CreateAttribute("SignoffSpacing")).Value = Signoffs.Spacing.ToString();

            foreach (SignOff signoff in Signoffs)
            {
                signoffNode = xmlDom.CreateElement("Signoff");
                signoffNode.Attributes.SetNamedItem(xmlDom.CreateAttribute("SignoffId")).Value = signoff.SignOffId.ToString();
                // The attribute is built separately so its value can be set from OtherDetail
                // before attaching it. It is stored under the name SignoffValue.
                otherDetail = xmlDom.CreateAttribute("SignoffValue");
                otherDetail.Value = signoff.OtherDetail;
                signoffNode.Attributes.SetNamedItem(otherDetail);
                signoffsNode.AppendChild(signoffNode);
            }

            questionNode.AppendChild(signoffsNode);
        }

        /// <summary>
        /// The new instance gets a new guid and a new InternalPropertyState. The base overload then
        /// receives the ID counter by reference, so it can advance it for the caller.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            SignoffQuestion question = new SignoffQuestion(Guid.NewGuid(), new InternalPropertyState());
            CloneWithoutAnswers(ref nextQuestionId, question);
            return question;
        }
    }
}
