#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;

#endregion

namespace Cybevex.QAWizard
{
	/// <summary>
	/// Base answer of a question. It tracks whether the answer is active and selected, raises
	/// change events, formats output and writes itself to answer files.
	/// </summary>
	[Serializable]
	public class Answer : INotifyPropertyChanged
	{
		private bool m_IsActive;
		private bool m_IsActiveSelf;
		private bool m_Selected;
		private Question m_Question;
		private event ValueChangedEventHandler m_ValueChanged;
		private event ActiveChangedEventHandler m_ActiveChanged;
		private event PropertyChangedEventHandler m_PropertyChanged;
		internal Condition ActiveConditions { get; set; }

		/// <summary>
		///  The ID of this answer; may be re-used across different questions on the same page.
		/// </summary>
		public int ID
		{
			get
			{
				return AnswerModel.ID;
			}
		}

		/// <summary>
		///  The unique GUID of this answer which can be used to correlate answers across different WizardFragments
		///  applied to the same Wizard. The GUID value is derived from the equivalent model value.
		/// </summary>
		public Guid AnswerGuid
		{
			get
			{
				return AnswerModel.AnswerGuid;
			}
		}

		public Design.Answer AnswerModel { get; set; }

		/// <summary>
		/// The design model of a custom question's answer; null for other answers.
		/// </summary>
		public Design.CustomAnswer CustomAnswerModel
		{
			get { return AnswerModel as Design.CustomAnswer; }
		}

		public Answer()
		{
		}

		public Answer(Design.Answer answerModel, Question parentQuestion)
		{
			AnswerModel = answerModel;
			m_Question = parentQuestion;

			if (answerModel.ActiveConditions != null)
			{
				// Conditions are bound to the question's repeat row. When they change, SetActive
				// re-evaluates this answer.
				ActiveConditions = new Condition(answerModel.ActiveConditions, parentQuestion.LayoutRepeatParent, ConditionChanged);
			}
		}

		/// <summary>
		/// Copies state straight into the fields without raising events. Conditions are cloned
		/// against the new repeat row rather than shared.
		/// </summary>
		internal void CloneInit(Design.Answer answerModel, Question parentQuestion, RepeatRow layoutRepeatParent, bool isActive, bool isActiveSelf, bool selected, Condition activeConditions)
		{
			AnswerModel = answerModel;
			m_Question = parentQuestion;
			m_IsActive = isActive;
			m_IsActiveSelf = isActiveSelf;
			m_Selected = selected;
			if (activeConditions != null)
			{
				ActiveConditions = (Condition)activeConditions.Clone(layoutRepeatParent, ConditionChanged);
			}
		}

		/// <summary>
		///  Occurs when the value of the Answer editor control is modified.
		/// </summary>
		public event ValueChangedEventHandler ValueChanged
		{
			add
			{
				// A handler that is already subscribed is not added again, so a repeated
				// subscription still fires only once.
				if (m_ValueChanged == null || !m_ValueChanged.GetInvocationList().Contains(value))
				{
					m_ValueChanged += value;
				}
			}
			remove
			{
				m_ValueChanged -= value;
			}
		}

		/// <summary>
		///  Occurs when the value of the IsActive property is changed.
		/// </summary>
		/// <remarks>
		///  Interrogate the IsActive property to determine if the Answer is active.
		/// </remarks>
		public event ActiveChangedEventHandler ActiveChanged
		{
			add
			{
				if (m_ActiveChanged == null || !m_ActiveChanged.GetInvocationList().Contains(value))
				{
					m_ActiveChanged += value;
				}
			}
			remove
			{
				m_ActiveChanged -= value;
			}
		}
		public event PropertyChangedEventHandler PropertyChanged
		{
			add
			{
				if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
				{
					m_PropertyChanged += value;
				}
			}
			remove
			{
				m_PropertyChanged -= value;
			}
		}

        /// <summary>
        /// Under 2014 compatibility an inactive answer reads as not selected, even though the
        /// stored flag keeps its value.
        /// </summary>
        public virtual bool Selected
		{
			get
			{
                if (!m_Selected || (Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive))
                {
                    return false;
                }
                return true;
            }
            set
			{
				if (m_Selected != value)
				{
                    m_Selected = value;
                    var a = new ValueChangedEventArgs(this, value);
                    OnValueChanged(a);
				}
			}
		}

		/// <summary>
		///  The parent Question object as defined by the WizardFragment.
		/// </summary>
		public virtual Question Question
		{
			get
			{
				return m_Question;
			}
		}

		/// <summary>
		///  Call this method to raise the ValueChanged event for a question. Use this method when the editor value
		///  is changed programatically rather than via a UI action.
		/// </summary>
		public void OnValueChanged()
		{
			if (m_ValueChanged != null)
			{
				m_ValueChanged(this, new ValueChangedEventArgs(this));
			}
		}

		/// <summary>
		///  Call this method to raise the ValueChanged event for a question. Use this method when the editor value
		///  is changed programatically rather than via a UI action.
		/// </summary>
		/// <param name="e">Additional information about the event.</param>
		public void OnValueChanged(ValueChangedEventArgs e)
		{
			if (m_ValueChanged != null)
			{
                m_ValueChanged(this, e);
			}
		}

		/// <summary>
		///  Returns the value of the Question after checking the Format string.
		/// </summary>
		public T Output<T>()
		{
			return (T) OutputValue(true);
		}

		/// <summary>
		///  Returns the value of the Question.
		/// </summary>
		/// <param name="formatOutput">If true the output value will have any format string applied
		/// to the value before returning.</param>
		/// <returns></returns>
		public virtual object OutputValue(bool formatOutput = false)
		{	
			return m_Question.Value;
		}

        public virtual object OutputValue(RepeatRow callingRepeatRow, bool formatOutput)
        {
            return OutputValue(formatOutput);
        }

		/// <summary>
		/// Applies a .NET format when the string contains "{0". Otherwise it treats the string as a
		/// spreadsheet-style format, switching on its first three characters after brackets and
		/// spaces are trimmed. Any exception gives "", and a number-to-text format on a non-numeric
		/// value gives null.
		/// </summary>
		internal static string FormatData(object dataItem, string formatString)
		{
			char formatChar;
			int formatLength = 0;
			int formatPointer = 0;

			try
			{
				// If there is no format string just return the value
				if (string.IsNullOrWhiteSpace(formatString))
				{
					return dataItem.ToString();
				}

				// If the string contains a "{0" then this is a .NET format string
				if (formatString.Contains("{0"))
				{
					return string.Format(formatString, dataItem);
				}

				// Otherwise it is a MSExcel format string
				string formatParam = TrimBrackets(formatString);

				// The prefix "+" means upper case, "-" means lower case and "+-" means first
				// letter capital, so "+ONE" and "-ONE" share one branch.
				switch (Functions.Left(formatParam, 3).ToUpper())
				{
					case "ONE":
					case "-ON":
					case "+ON":
					case "+-O":
						// Numeric to text
						if (!Functions.IsNumeric(dataItem)) break;

						string textVersion = NumberText.NumberAsText(dataItem).Trim();
						if (formatParam.StartsWith("+-", StringComparison.Ordinal))
						{
							return Functions.Left(textVersion, 1).ToUpper() +
								textVersion.Substring(1).ToLower();
						}
						
						if (formatParam.StartsWith('+'))
						{
							return textVersion.ToUpper();
						}

						if (formatParam.StartsWith('-'))
						{
							return textVersion.ToLower();
						}

						return textVersion;

					case "CUR":
					case "-CU":
					case "+CU":
					case "+-C":
						// Numeric to text currency
						if (!Functions.IsNumeric(dataItem)) break;

						// The currency defaults to the current region. The words "ZERO" and a
						// currency code may follow in either order, e.g. "CUR ZERO EUR" and "CUR
						// EUR ZERO" both set zero with EUR.
						string currency = new RegionInfo(CultureInfo.CurrentCulture.Name).ISOCurrencySymbol;
						bool prependZero = false;
						string[] items = formatParam.Split(' ');

						if (items.Length > 1)
						{
							if (items[1].ToUpper() == "ZERO")
							{
								prependZero = true;
								if (items.Length == 3)
								{
									currency = items[2].ToUpper();
								}
							}
							else
							{
								currency = items[1].ToUpper();
								if (items.Length == 3 && items[2].ToUpper() == "ZERO")
								{
									prependZero = true;
								}
							}
						}

						string textVersion2 = NumberText.NumberAsText(dataItem, currency, prependZero).Trim();

						if (formatParam.StartsWith("+-", StringComparison.Ordinal))
						{
							return Functions.Left(textVersion2, 1).ToUpper() +
								textVersion2.Substring(1).ToLower();
						}

						if (formatParam.StartsWith('+'))
						{
							return textVersion2.ToUpper();
						}

						if (formatParam.StartsWith('-'))
						{
							return textVersion2.ToLower();
						}

						return textVersion2;

					// The switch key is at most three characters, so "+", "-", "+-" and "+-+"
					// match only when that is the whole format.
					case "+":
						// Case functions
						return Convert.ToString(dataItem).ToUpper();

					case "-":
						return Convert.ToString(dataItem).ToLower();

					case "+-":
						return Functions.Left(Convert.ToString(dataItem), 1).ToUpper() +
							Convert.ToString(dataItem).Substring(1).ToLower();

					case "+-+":
						return Functions.ToTitleCase(Convert.ToString(dataItem).ToLower());

					// The form is LPAD 'c' n. The value gets n copies of c in front and then keeps
					// its rightmost n characters: "42" with '0' and 5 gives "00042", and a longer
					// value is cut.
					case "LPA":
						// Pad left
						formatPointer = formatParam.IndexOf('\'') + 1;
						formatChar = formatParam.Substring(formatPointer, 1)[0];
						formatPointer = formatParam.IndexOf('\'', formatPointer) + 1;
						formatLength = Convert.ToInt32(formatParam.Substring(formatPointer, formatParam.Length - formatPointer));
						return
							Functions.Right(new string(formatChar, formatLength) +
								Convert.ToString(dataItem), formatLength);

					// Like LPAD, but pads on the right and keeps the leftmost n characters.
					case "RPA":
						// Pad right
						formatPointer = formatParam.IndexOf('\'') + 1;
						formatChar = formatParam.Substring(formatPointer, 1)[0];
						formatPointer = formatParam.IndexOf('\'', formatPointer) + 1;
						formatLength = Convert.ToInt32(formatParam.Substring(formatPointer, formatParam.Length - formatPointer));
						return
							Functions.Left(Convert.ToString(dataItem) +
								new string(formatChar, formatLength), formatLength);

					case "LEF":
					case "+LE":
					case "-LE":
						// Left substring
						formatPointer = formatParam.ToLower().IndexOf("left ") + 5;
						formatLength = Convert.ToInt32(formatParam.Substring(formatPointer, formatParam.Length - formatPointer));
						string leftTemp = dataItem.ToString().Substring(0, formatLength);
						if (formatParam.StartsWith('+'))
						{
							return leftTemp.ToUpper();
						}

						if (formatParam.StartsWith('-'))
						{
							return leftTemp.ToLower();
						}

						return leftTemp;

					case "RIG":
					case "+RI":
					case "-RI":
						// Right substring
						formatPointer = formatParam.ToLower().IndexOf("right ") + 6;
						formatLength = Convert.ToInt32(formatParam.Substring(formatPointer, formatParam.Length - formatPointer));
						string rightTemp = dataItem.ToString().Substring(dataItem.ToString().Length - formatLength, formatLength);
						if (formatParam.StartsWith('+'))
						{
							return rightTemp.ToUpper();
						}

						if (formatParam.StartsWith('-'))
						{
							return rightTemp.ToLower();
						}

						return rightTemp;

					// The value is an OLE Automation date number. The text between the first and
					// last quote, if any, is the date pattern; otherwise the current culture's
					// short date is used.
					case "OAD":
						// Date string
						string dateFormat = "";
						if (formatParam.IndexOf('\'') > -1)
						{
							dateFormat = formatParam.Substring(formatParam.IndexOf('\''),
								formatParam.LastIndexOf('\'') - formatParam.IndexOf('\''));
							dateFormat = dateFormat.Trim('\'');
						}

						DateTime dateValue = GeneralFunctions.FromOADate(Convert.ToDouble(dataItem));
						if (!string.IsNullOrEmpty(dateFormat))
						{
							return GeneralFunctions.Format(dateValue, dateFormat);
						}

						return dateValue.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern);

					case "TRI":
						return dataItem.ToString().Trim();

					default:
						// Other string functions
						if (!formatParam.IndexOf("mmmm", StringComparison.Ordinal).Equals(-1))
						{
							formatParam = formatParam.Replace("mmmm", "MMMM");
						}

						string formattedValue;
						if (Functions.IsNumeric(dataItem))
						{
							formattedValue = GeneralFunctions.Format(Convert.ToDecimal(dataItem), formatParam);
						}
						else
						{					
							DateTime value;
							if (DateTime.TryParse(dataItem.ToString(), out value))
							{
								formattedValue = GeneralFunctions.Format(value, formatParam);
							}
							else
							{
								formattedValue = GeneralFunctions.Format(dataItem, formatParam);
							}
						}
						
						// If formatting returns the pattern text unchanged, the format was not
						// recognised and the raw value is returned instead.
						if (formattedValue == formatParam) 
						{
							// Unknown format, return raw value
							return dataItem.ToString();
						}
                    
						return formattedValue;
				}

				return null;
			}
			catch
			{
				return "";
			}
		}

		internal object ResolveAnswerFormula(string formulaString, IDataRow currentDataRow = null, bool aggregation = false)
		{
			var parser = new AnswerExpressionBuilder();

			try
			{
				if (formulaString.StartsWith('='))
				{
					// Remove the = from the start of the formula
					formulaString = formulaString.TrimStart('=');
				}

				var result = parser.ResolveFormula(formulaString, Question.WizardFragment, this,
					Question.LayoutRepeatParent, currentDataRow, aggregation, false);

				if (!string.IsNullOrEmpty(parser.ErrorDescription))
				{
					return parser.ErrorDescription;
				}
				
				return result;
			}
			catch
			{
				return "@@ERROR@@";
			}
		}
		
		private static string TrimBrackets(string format)
		{
			if (string.IsNullOrEmpty(format))
			{
				return string.Empty;
			}
			return format.Trim(' ', '[', ']');
		}

		/// <summary>
		/// Indicates if this is selectable.
		/// </summary>
		public bool IsActive
		{
			get { return m_IsActive; }
		}

		/// <summary>
		/// Indicates if only this Answer is active.
		/// </summary>
		/// <remarks>Since Question is always active if it has an active answer, 
		/// Answers on the same question will be active but with IsActiveSelf 
		/// false.</remarks>
		public bool IsActiveSelf
		{
			get { return m_IsActiveSelf; }
		}

		/// <summary>
		/// Events fire only when the answer's own condition result changes. The question may veto
		/// the change through TunnelActiveChanged, but selection is reset either way once the
		/// answer becomes inactive.
		/// </summary>
		internal void SetActive()
		{
			var isActiveSelfOld = m_IsActiveSelf;

			m_IsActiveSelf = (ActiveConditions == null ||
					ActiveConditions.CheckCondition(false));

			var isActiveSelfNew = m_IsActiveSelf;
			if (isActiveSelfOld != isActiveSelfNew)
			{
				if (m_Question.TunnelActiveChanged(isActiveSelfNew))
				{
					m_IsActive = isActiveSelfNew;
					ActiveEventArgs e = new ActiveEventArgs(isActiveSelfNew);
					OnActiveChanged(e);
				}
				
				ResetSelectedIfNecessary(isActiveSelfNew);
			}
		}

		protected virtual void OnActiveChanged(ActiveEventArgs e)
		{
			if (m_ActiveChanged != null)
			{
				m_ActiveChanged(this, e);
			}
			// Under 2014 compatibility an active change also counts as a value change, because
			// inactive answers then read as blank or unselected.
			if (Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2014))
			{
				OnValueChanged();
			}
			OnPropertyChanged("IsActive");
		}

		private void ConditionChanged()
		{
			SetActive();
		}

		internal virtual void ResetSelectedIfNecessary(bool newActiveState)
		{
			if (!newActiveState)
			{
				Selected = false;
			}
		}

		internal virtual void ParentValueChanged(object sender, ValueChangedEventArgs e)
		{
			var args = new ValueChangedEventArgs(this);
            OnValueChanged(args);
            m_Question.OnValueChanged(args);
		}

		internal virtual void ParentRepeatModified(RepeatModifiedEventArgs args)
		{
			if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
			{
				foreach (RepeatRow row in args.Rows)
				{
					WireReferences(row);
				}
			}
		}

		internal virtual void ParentRepeatRowMoved()
		{
			var args = new ValueChangedEventArgs(this);
			OnValueChanged(args);
			m_Question.OnValueChanged(args);
		}

		/// <summary>
		/// A question-level active change only affects answers whose own condition holds. Those
		/// that are self-inactive stay inactive.
		/// </summary>
		public void BubbleActiveChanged(bool isActive)
		{
			if (IsActiveSelf && isActive != m_IsActive)
			{
				m_IsActive = isActive;
				var e = new ActiveEventArgs(isActive);

				OnActiveChanged(e);
				ResetSelectedIfNecessary(isActive);
			}
		}

		/// <summary>
		/// Serializes the Answer into the passed XML document.
		/// </summary>
		/// <param name="format">Specifies the type of XML to return</param>
		/// <param name="includeDefaults">If true, the XML will be returned with any default value if no value provided</param>
		/// <param name="xmlDom">XML to write to</param>
		/// <param name="labelsNode">XML Node to write to for F18 answer file saves</param>
		/// <returns></returns>
		public virtual XElement SerializeData(AnswerFileFormat format,
			bool includeDefaults, XDocument xmlDom, XElement labelsNode)
		{
			string value = null;

			// A value is written as an "a" element with the answer GUID and value in these cases:
			// when the answer is saved by name, when the format is MinimalNoLabels, when it is a
			// visible-only save, or when it is an offline save of a media-type question. Label
			// saves write into labelsNode and return null.
			if (AnswerModel.SaveToAnswerFile ||
				(format & AnswerFileFormat.Full) == AnswerFileFormat.Full ||
				(format & AnswerFileFormat.Offline) == AnswerFileFormat.Offline)
			{
				if ((AnswerModel.SaveToAnswerFileBy == Design.Answer.SaveAnswerByEnum.SaveById) ||
					(format & AnswerFileFormat.MinimalNoLabels) == AnswerFileFormat.MinimalNoLabels ||
					(AnswerModel.SaveToAnswerFile && (format & AnswerFileFormat.VisibleOnly) == AnswerFileFormat.VisibleOnly) ||
					(OfflineSave(format) && AnswerModel.SaveToAnswerFileBy == Design.Answer.SaveAnswerByEnum.None))
				{
					value = GetValueAsString(includeDefaults);

					if (value != null)
					{
						var answerElement = new XElement("a");
						answerElement.Add(new XAttribute("aid", this.AnswerGuid.ToString()));
						answerElement.Add(new XAttribute("v", value));

						return answerElement;
					}
				}
				else if (AnswerModel.SaveToAnswerFileBy == Design.Answer.SaveAnswerByEnum.SaveByLabel)
				{
					//used for f18 form only
					var labelElement = labelsNode.Elements("Label")
						.Where(label => (string)label.Attribute("name") == AnswerModel.SaveToAnswerFileLabel)
						.FirstOrDefault();

					if (labelElement == null)
					{
						labelElement = new XElement("Label");
						labelElement.Add(new XAttribute("name", AnswerModel.SaveToAnswerFileLabel));

						labelsNode.Add(labelElement);
					}

					if (Question.LayoutRepeatParent != null)
					{
						// Inside a repeat, the value goes into a Values/Value path for that row,
						// so each row keeps its own entry under the shared label.
						var rowElement = AnswerFileHelper.EnsureLabelPath(m_Question.LayoutRepeatParent, labelElement, "Values", "Value");

						value = GetValueAsString(includeDefaults);

						if (value != null)
						{
							rowElement.Value = value;
						}
					}
					else
					{
						value = GetValueAsString(includeDefaults);
						if (value != null)
							labelElement.Value = value;
					}

					return null;
				}
			}

			return null;
		}

		/// <summary>
		/// True only for offline saves of attachment, button, canvas, camera, signature or barcode
		/// questions.
		/// </summary>
		private bool OfflineSave(AnswerFileFormat format)
		{
			var questionType = Question.QuestionModel.QuestionTypeID;
				
			if ((format & AnswerFileFormat.Offline) == AnswerFileFormat.Offline &&
				(questionType == QuestionType.QuestionTypeEnum.ContentLibrary ||
				 questionType == QuestionType.QuestionTypeEnum.Button ||
				 questionType == QuestionType.QuestionTypeEnum.Ink ||
				 questionType == QuestionType.QuestionTypeEnum.Custom ||
				 questionType == QuestionType.QuestionTypeEnum.Geolocation ||
				 questionType == QuestionType.QuestionTypeEnum.Barcode))
			{
				return true;
			}
			return false;
		}

		internal virtual string GetValueAsString(bool includeDefaults)
		{
			return XmlHelper.GetString(m_Question.GetValue(includeDefaults).ToString());
		}

		/// <summary>
		/// Sets the value of this answer from a string.
		/// </summary>
		/// <remarks>Format provider is useful for answers where the QuestionType 
		/// can hold multiple different primitive types, such as Array and List. 
		/// For other types the formatProvider can be null.</remarks>
		/// <param name="value">A string that represents the value of the object. If value is null, the System.String.Empty is assumed.</param>
		/// <param name="formatProvider">Provides culture-specific formatting information, or null.</param>
		internal virtual void SetValueAsString(string value, IFormatProvider formatProvider)
		{
			var currentValue = Question.Value;
			Question.Value = value;
		}

		/// <summary>
		/// References are wired and conditions bound before SetActive, because the active state is
		/// evaluated from those conditions.
		/// </summary>
		internal void SetParents(Page currentPage)
		{
			WireReferences(null);

			if (ActiveConditions != null)
			{
				ActiveConditions.SetParents(Question.WizardFragment, Question, currentPage, true);
			}

			SetActive();
		}

		internal virtual void WireReferences(RepeatRow changedRow)
		{
			
		}

		protected void OnPropertyChanged(string name)
		{
			var handler = m_PropertyChanged;
			if (handler != null) handler(this, new PropertyChangedEventArgs(name));
		}

		internal virtual Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
		{
            var result = new Answer();
			Clone(result, layoutRepeatParent, parentQuestion);
			return result;
		}

		internal void Clone(Answer result, RepeatRow layoutRepeatParent, Question parentQuestion)
		{
			result.CloneInit(AnswerModel, parentQuestion, layoutRepeatParent, m_IsActive, m_IsActiveSelf, m_Selected, ActiveConditions);
		}

		/// <summary>
		/// Drops all subscribers so that handlers do not keep this answer alive or get called after
		/// it is discarded.
		/// </summary>
		public void Cleanup()
		{
			m_ValueChanged = null;
			m_ActiveChanged = null;
			m_PropertyChanged = null;
		}

		public string AnalyticsID()
		{
			string name = AnswerModel.Name;
			string id = "_q" + Question.ID.ToString() + "." + ID.ToString();
			string combinedId = name + id;
			// GA has a limit on event names of 100 characters
			if (combinedId.Length > 100)
			{
				int overAmount = combinedId.Length - 100;
				combinedId = name.Substring(0, name.Length - overAmount) + id;
			}
			return combinedId;
		}
	}
}
