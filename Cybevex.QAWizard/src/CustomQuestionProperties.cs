/*
 * Holds a custom question's attribute values and messages, and answers InputPropertiesBase's typed
 * input lookups from the question's Inputs list. The attribute dictionary is the caller's own
 * instance and is updated in place. UpdateAttribute compares the old and new values and, when they
 * differ, calls OnValueChanged on each answer whose output type id equals the attribute id.
 * Context receives the business unit and user ids from the wizard session at construction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
	[Serializable]
	public class CustomQuestionProperties : InputPropertiesBase
	{
		private Dictionary<Guid, object> m_Attributes { get; set; }
		public List<Message> Messages { get; set; }
		public CustomQuestion Question { get; private set; }
		public CustomQuestionContext Context { get; }

		public List<CustomQuestionInput> QuestionInputs { get { return Question.Inputs; } }

		/// <summary>
		/// The parent question's WizardFragment.WizardSession must be reachable, because the
		/// context ids are read from it here.
		/// </summary>
		public CustomQuestionProperties(Dictionary<Guid, object> questionAttributes, CustomQuestion parentQuestion)
		{
			Context = new CustomQuestionContext();
			Messages = new List<Message>();
			m_Attributes = questionAttributes;
			Question = parentQuestion;
			Context.BusinessUnitGuid = parentQuestion.WizardFragment.WizardSession.BusinessUnitGuid;
			Context.UserGuid = parentQuestion.WizardFragment.WizardSession.UserGuid;
		}

		public void AddMessage(string message)
		{
			// Messages added without a name are labelled "Question Error" at Info level.
			AddMessage(message, "Question Error");
		}

		public void AddMessage(string message, string name)
		{
			Messages.Add(new Message(message, MessageLevel.Info, name));
		}

		public void AddMessage(Message message)
		{
			Messages.Add(message);
		}

		/// <summary>
		/// A new key always raises a change. For an existing key, string, int, decimal, DateTime
		/// and bool are compared by value only when both sides share that type; any other pairing
		/// is compared by reference, so two boxed doubles equal to 1.0 count as changed.
		/// </summary>
		public void UpdateAttribute(Guid attributeGuid, object attributeValue)
		{
			if (!m_Attributes.ContainsKey(attributeGuid))
			{
				m_Attributes.Add(attributeGuid, attributeValue);
				OnAttributeChange(attributeGuid);
			}
			else
			{
				bool valueChanged = false;
				var oldValue = m_Attributes[attributeGuid];
				// The new value is stored before the comparison, so it is kept whether or not a
				// change is raised.
				m_Attributes[attributeGuid] = attributeValue;

				if (oldValue is string && attributeValue is string)
				{
					valueChanged = (string)oldValue != (string)attributeValue;
				}
				else if (oldValue is int && attributeValue is int)
				{
					valueChanged = (int)oldValue != (int)attributeValue;
				}
				else if (oldValue is decimal && attributeValue is decimal)
				{
					valueChanged = (decimal)oldValue != (decimal)attributeValue;
				}
				else if (oldValue is DateTime && attributeValue is DateTime)
				{
					valueChanged = (DateTime)oldValue != (DateTime)attributeValue;
				}
				else if (oldValue is bool && attributeValue is bool)
				{
					valueChanged = (bool)oldValue != (bool)attributeValue;
				}
				else
				{
					valueChanged = (object)oldValue != (object)attributeValue;
				}

				if (valueChanged)
				{
					OnAttributeChange(attributeGuid);
				}
			}
		}

		public object GetAttribute(Guid attributeGuid)
		{
			if (m_Attributes.ContainsKey(attributeGuid))
			{
				return m_Attributes[attributeGuid];
			}
			return null;
		}

		public string GetAttributeString(Guid attributeGuid)
		{
			// A missing key gives an empty string; a stored null would fail on ToString.
			if (m_Attributes.ContainsKey(attributeGuid))
			{
				return m_Attributes[attributeGuid].ToString();
			}
			return "";
		}

		public bool? GetAttributeBool(Guid attributeGuid)
		{
			if (m_Attributes.ContainsKey(attributeGuid))
			{
				// A stored value that is not a bool throws InvalidCastException; null is returned
				// only for a missing key.
				return (bool)m_Attributes[attributeGuid];
			}
			else
			{
				return null;
			}
		}

		public bool ContainsAttribute(Guid attributeGuid)
		{
			return m_Attributes.ContainsKey(attributeGuid);
		}

		public IEnumerable Attributes()
		{
			return m_Attributes.Keys;
		}

		/// <summary>
		/// The attribute id is matched against each answer's OutputTypeId, which ties attribute
		/// outputs to answers.
		/// </summary>
		private void OnAttributeChange(Guid outputGuid)
		{
			foreach (var answer in Question.Answers)
			{
				if (answer.CustomAnswerModel.OutputTypeId == outputGuid)
				{
					answer.OnValueChanged();
				}
			}
		}

		protected override System.Guid GetBusinessUnitGuid()
		{
			return Context.BusinessUnitGuid;
		}

		/// <summary>
		/// Lazily yields every input with the given type id, in Inputs order.
		/// </summary>
		protected override IEnumerable<string> GetInputValues(System.Guid id)
		{
			foreach (var input in QuestionInputs)
			{
				if (input.InputTypeId == id)
				{
					yield return input.Value;
				}
			}
		}

		protected override IEnumerable<KeyValuePair<string, string>> GetInputKeyValues(System.Guid id)
		{
			foreach (var input in QuestionInputs)
			{
				if (input.InputTypeId == id)
				{
					yield return new KeyValuePair<string, string>(input.Key, input.Value);
				}
			}
		}

		/// <summary>
		/// Only the first input with the id is converted. No match returns true with the default
		/// value and found set to false.
		/// </summary>
		protected override bool TryGetInputValueInternal<T>(Guid id, T defaultValue, out T value, out bool found)
		{
			foreach (var input in QuestionInputs)
			{
				if (input.InputTypeId == id)
				{
					found = true;
					string inputValue = input.Value;
					return TryConvertValue(inputValue, out value);
				}
			}
			found = false;
			value = defaultValue;
			return true;
		}

		protected override bool TryGetInputValueInternal<T>(Guid id, T defaultValue, CultureInfo culture, out T value, out bool found)
		{
			// no difference in CustomQuestion when using a different culture info
			return TryGetInputValueInternal(id, defaultValue, out value, out found);
		}

		protected override string GetConvertExceptionMessage(Guid id)
		{
			// Names the input through IDataService for the message, falling back to "input" when
			// the name is empty.
			var dataService = ServiceLocator.Current.GetInstance<IDataService>();
			string inputName = dataService.GetCustomQuestionInputName(id);
			if (string.IsNullOrEmpty(inputName))
				inputName = "input";
			return "Invalid " + inputName + " value. Check question properties in Design.";
		}

		protected override string GetDuplicateKeyExceptionMessage(Guid id)
		{
			var dataService = ServiceLocator.Current.GetInstance<IDataService>();
			string inputName = dataService.GetCustomQuestionInputName(id);
			if (string.IsNullOrEmpty(inputName))
				inputName = "input";
			return "Duplicate key for " + inputName + " found. Check question properties in Design.";
		}
	}
}
