/*
 * Implements a question whose value is expected to be a Location. It checks the mandatory rule,
 * stores a non-blank location as a "location" attribute using ToString, and restores it with
 * Location.FromString. Every value change is passed on to each of its answers.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using Cybevex.QAWizard.Resources;
using Cybevex.Common.Extensions;
using Question = Cybevex.QAWizard.Design.Question;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The parameterless constructor is used by Clone, which copies state through the base Clone
    /// only.
    /// </summary>
    [Serializable]
    public sealed class GeolocationQuestion : Question
    {
        #region Constructor

        public GeolocationQuestion() { }
       
        public GeolocationQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
          
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Only the mandatory rule is checked. A null value or a blank Location fails, and any
        /// other non-null value passes, including one that is not a Location.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            var retValue = true;
            object value = Value;

            if (IsMandatory)
            {
                if (value == null || (value is Location && ((Location)value).IsBlank()))
                {
                    LastValidationMessage = Strings.RequiredField;
                    retValue = false;
                }
            }
          
            return retValue;
        }

        /// <summary>
        /// A blank or non-Location value writes nothing, so on reload the attribute is absent and
        /// Value is left as it was.
        /// </summary>
        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion)
        {
            var value = Value;
            if (value is Location && !((Location)value).IsBlank())
            {
                questionNode.Add(new XAttribute("location", value.ToString()));
            }
        }

        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            XAttribute attribute;
            if (questionNode != null)
            {
                // Only the attribute named "location" is used; any other attribute on the node is
                // ignored.
                for (attribute = questionNode.FirstAttribute; attribute != null; attribute = attribute.NextAttribute)
                {
                    string attributeName = attribute.Name.LocalName;
                    if (attributeName == "location")
                    {
                        // Round-tripping depends on FromString reading exactly what
                        // Location.ToString wrote during serialization.
                        Value = Location.FromString(attribute.Value);
                    }
                }
            }
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            GeolocationQuestion newQuestion = new GeolocationQuestion();
            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

          
            return newQuestion;
        }

        /// <summary>
        /// The base handler runs first, then each answer recomputes, so answers derived from the
        /// location see the new value.
        /// </summary>
        public override void OnValueChanged(ValueChangedEventArgs e)
        {
            base.OnValueChanged(e);

            foreach (Answer answer in Answers)
            {
                answer.OnValueChanged();
            }
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Returns zero when the value is not a Location, which cannot be told apart from a real
        /// longitude of 0.
        /// </summary>
        public decimal LongitudeValue
        {
            get
            {
                object value = Value;

                if (value is Location)
                {
                    return ((Location)value).Longitude;
                }
                
                return decimal.Zero;
            }
        }

        /// <summary>
        /// Like LongitudeValue, returns zero when the value is not a Location.
        /// </summary>
        public decimal LatitudeValue
        {
            get
            {
                object value = Value;

                if (value is Location)
                {
                    return ((Location)value).Latitude;
                }

                return decimal.Zero;
            }
        }

        /// <summary>
        /// Returns null when no answer matches the Guid.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            var answer = FindAnswer(answerGuid);
            if (answer == null)
            {
                return null;
            }

            return answer.OutputValue(true);
        }
       
        #endregion
    }
}
