/*
 * Defines the design-time answer model for a question. The base Answer carries names, data-binding
 * strings, image settings and child lists that are created on first use, and sealed subclasses add
 * state for particular question types. The Answers list sets its owning question on answers as
 * they are added, and AnswerFactory maps a question type to the matching subclass, falling back to
 * a plain Answer. Cloning runs in two steps: a subclass's public Clone creates its own instance
 * and copies its extra fields, then hands that instance to the internal Clone(Answer), which
 * copies the shared fields and assigns a fresh AnswerGuid.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Collections;

namespace Cybevex.QAWizard.Design
{
	/// <summary>
	/// Summary description for Answers.
	/// </summary>
	[Serializable]
	public class Answers : IList<Answer>
	{
        /// <summary>
        /// Backing list that every member delegates to, so order, duplicates and null items follow
        /// List&lt;Answer&gt; behaviour.
        /// </summary>
        private IList<Answer> m_Answers = new List<Answer>();

		public Answers()
		{
		}

        /// <summary>
        /// Owning question, settable only within the assembly; while it is null, added or inserted
        /// answers keep whatever Question they already had.
        /// </summary>
        internal Question ParentQuestion
        {
            private get; set;
        }

        public int IndexOf(Answer item)
        {
            return m_Answers.IndexOf(item);
        }

        public void RemoveAt(int index)
        {
            m_Answers.RemoveAt(index);
        }

        public Answer this[int index]
        {
            get { return m_Answers[index]; }
            // The setter replaces the slot directly and, unlike Add and Insert, does not assign
            // ParentQuestion to the new answer.
            set { m_Answers[index] = value; }
        }

        public void Insert(int index, Answer item)
        {
            // The owner is assigned before the insert, so an index outside 0..Count makes the
            // underlying Insert throw after the answer's Question has already been changed.
            if (ParentQuestion != null)
            {
                item.Question = ParentQuestion;
            }
            m_Answers.Insert(index, item);
        }

        public void Add(Answer item)
        {
            // Same stamping as Insert; with ParentQuestion set, a null item throws
            // NullReferenceException here before reaching the list.
            if (ParentQuestion != null)
            {
                item.Question = ParentQuestion;
            }

            m_Answers.Add(item);
        }

        public void Clear()
        {
            m_Answers.Clear();
        }

        public bool Contains(Answer item)
        {
            return m_Answers.Contains(item);
        }

        public void CopyTo(Answer[] array, int arrayIndex)
        {
            m_Answers.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return m_Answers.Count; }
        }

        public bool IsReadOnly
        {
            get { return m_Answers.IsReadOnly; }
        }

        public bool Remove(Answer item)
        {
            return m_Answers.Remove(item);
        }

        public IEnumerator<Answer> GetEnumerator()
        {
            return m_Answers.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return m_Answers.GetEnumerator();
        }

        /// <summary>
        /// Linear scan in list order that returns the first answer with a matching AnswerGuid, or
        /// null when none matches.
        /// </summary>
        public Answer FindAnswer(Guid answerGuid)
        {
            foreach (Answer answer in this)
            {
                if (answer.AnswerGuid == answerGuid)
                {
                    return answer;
                }
            }

            return null;
        }
	}

    /// <summary>
    /// Summary description for AddressAnswer.
    /// </summary>
    [Serializable]
    public sealed class AddressAnswer : Answer
    {
        /// <summary>
        /// Typed view of Question: the getter casts, so it returns null when Question is null and
        /// throws InvalidCastException when Question is another question type.
        /// </summary>
        public AddressQuestion AddressQuestion
        {
            get { return (AddressQuestion)base.Question; }
            set { base.Question = value; }
        }

        /// <summary>
        /// Only the instance type differs from a plain clone; all copied state comes from
        /// Clone(Answer).
        /// </summary>
        public override Answer Clone()
        {
            AddressAnswer result = new AddressAnswer();
            return base.Clone(result);
        }
    }

    /// <summary>
    /// Summary description for Answer.
    /// </summary>
    [Serializable()]
    public class Answer
    {
        /// <summary>
        /// Selects how an answer is written to the answer file; None turns saving off, which is
        /// what SaveToAnswerFile reports.
        /// </summary>
        public enum SaveAnswerByEnum
        {
            None = -1,
            SaveById = 0,
            SaveByLabel = 1
        }

		/// <summary>
		/// String properties start as empty strings rather than null, and saving to the answer file
		/// starts disabled.
		/// </summary>
		public Answer()
		{
            SaveToAnswerFileLabel = "";
            SaveToAnswerFileBy = SaveAnswerByEnum.None;
            WritebackField = "";
		    FormatString = "";
		    DataField = "";
		}

		public Answer(Guid answerGuid, string answerName) : this()
		{
            AnswerGuid = answerGuid;
            Name = answerName;
		}

        #region Properties

        public int ID { get; set; }

        public Guid AnswerGuid { get; set; }

        public string Name { get; set; }

        public string DataField { get; set; }

        public string FormatString { get; set; }

        public string WritebackField { get; set; }

        private List<Placeholder> m_Placeholders;
        /// <summary>
        /// Reads the backing field directly, so checking it never allocates the list; Placeholders
        /// creates an empty list on first access.
        /// </summary>
        public bool HasPlaceholders
        {
            get { return m_Placeholders != null && m_Placeholders.Count > 0; }
        }
        public List<Placeholder> Placeholders
        {
            get
            {
                if (m_Placeholders == null)
                {
                    m_Placeholders = new List<Placeholder>(1);
                }
                return m_Placeholders;
            }
        }

        private List<ContentItem> m_ContentItems;
        /// <summary>
        /// Builds a new ContentItem from the model item, copying its Guid and content type, and
        /// copying the model's Name into AttachmentName only for attachments. The new item is
        /// appended to ContentItems and returned. A null argument, or any exception thrown while
        /// copying or adding, yields null instead of an item.
        /// </summary>
        public ContentItem AddContent(Model.ContentItem contentItem)
        {
            if (contentItem != null)
            {
                try
                {
                    var newItem = new ContentItem();
                    newItem.ContentItemGuid = contentItem.ContentItemGuid;
                    newItem.ContentTypeId = contentItem.ContentTypeId;
                    if (contentItem.ContentTypeId == Model.ContentType.Attachment)
                    {
                        newItem.AttachmentName = contentItem.Name;
                    }

                    ContentItems.Add(newItem);
                    return newItem;
                }
                catch
                {
                    return null;
                }
            }
            return null;
        }
        public bool HasContentItems
        {
            get
            {
                if (m_ContentItems != null && m_ContentItems.Count > 0)
                {
                    return true;
                }
                return false;
            }
        }
        /// <summary>
        /// Created on first access, and the live list is returned, so callers add and remove
        /// content items through it directly.
        /// </summary>
        public List<ContentItem> ContentItems
        {
            get
            {
                if (m_ContentItems == null)
                {
                    m_ContentItems = new List<ContentItem>();
                }
                return m_ContentItems;

            }
        }

        public Condition ActiveConditions { get; set; }

        public SaveAnswerByEnum SaveToAnswerFileBy { get; set; }

        public string SaveToAnswerFileLabel { get; set; }

        private List<ResponseMetadataField> m_ResponseMetadataFields;
        public bool HasResponseMetadataFields
        {
            get { return m_ResponseMetadataFields != null && m_ResponseMetadataFields.Count > 0; }
        }
        public List<ResponseMetadataField> ResponseMetadataFields
        {
            get
            {
                if (m_ResponseMetadataFields == null)
                {
                    m_ResponseMetadataFields = new List<ResponseMetadataField>();
                }
                return m_ResponseMetadataFields;
            }
        }
        #endregion

        #region Cloneable

        /// <summary>
        /// Public copy entry point; each subclass overrides it to create its own type and then
        /// calls Clone(Answer) for the shared fields.
        /// </summary>
        public virtual Answer Clone()
        {
            Answer result = new Answer();

            return this.Clone(result);
        }

        /// <summary>
        /// Copies shared state into result and returns it. ID, Question, Placeholders and
        /// ResponseMetadataFields are left at the new object's defaults, and AnswerGuid is replaced
        /// by a new Guid, so a clone is a distinct answer.
        /// </summary>
        internal virtual Answer Clone(Answer result)
        {
            result.Name = Name;
            result.DataField = DataField;
            result.FormatString = FormatString;
            result.WritebackField = WritebackField;
            result.AnswerGuid = Guid.NewGuid();
            // Values are copied one by one into the clone's own ImageSettings, which its getter
            // creates for a freshly built result, so the two answers do not share one settings
            // object.
            result.ImageSettings.MaxHeight = ImageSettings.MaxHeight;
            result.ImageSettings.MaxWidth = ImageSettings.MaxWidth;
            result.ImageSettings.StretchToFit = ImageSettings.StretchToFit;
            result.ImageSettings.UnitOfMeasure = ImageSettings.UnitOfMeasure;
            result.ImageSettings.SizeScale = ImageSettings.SizeScale;
            result.ImageSettings.AlternativeText = ImageSettings.AlternativeText;

            // SaveByLabel is not copied, so result keeps the mode it already had: a plain new
            // Answer stays at None, while RichTextAnswer.Clone presets SaveById. Any other source
            // mode, None included, overwrites result's mode. The label is copied in every case.
            if (SaveToAnswerFileBy != SaveAnswerByEnum.SaveByLabel)
            {
                result.SaveToAnswerFileBy = this.SaveToAnswerFileBy;
            }
            result.SaveToAnswerFileLabel = this.SaveToAnswerFileLabel;

            // Conditions are cloned rather than shared; a null ActiveConditions leaves the clone's
            // conditions null.
            if (ActiveConditions != null)
            {
                result.ActiveConditions = (Condition)ActiveConditions.Clone();
            }
            // Reading ContentItems here creates an empty list on the source if it had none; each
            // item is cloned, not shared.
            foreach (ContentItem content in ContentItems)
            {
                result.ContentItems.Add(content.Clone());
            }

            // HasValidationRules avoids creating an empty Validations collection on the source,
            // and the clone's collection is only created when there is a rule to add.
            if (HasValidationRules)
            {
                foreach (ValidationRule rule in this.Validations)
                {
                    result.Validations.Add((ValidationRule)rule.Clone());
                }
            }
            return result;
        }

        #endregion

        #region UI
        #region Properties
        // Used by TreeView Node, contains strings based on the domain object
        // We just expose the properties that are required.
        public string NodeText
        {
            get
            {
                // An answer with an empty Guid shows the localized None text instead of its name.
                if (AnswerGuid == Guid.Empty)
                {
                    return Cybevex.QAWizard.Design.Resources.Strings.None;
                }

                return Name;
            }
        }

        public virtual Question Question
        {
            get;
            set;
        }
        #endregion Properties

        #region BackgroundWorker Properties

        // Used by TreeView Node. Retrieves Node Value

        public Guid NodeValue
        {
            get
            {
                return AnswerGuid;
            }
        }

        private Validations m_Validations;
        /// <summary>
        /// Same pattern as the other lists: the check reads the field without allocating, and
        /// Validations creates the collection on first access.
        /// </summary>
        public bool HasValidationRules
        {
            get { return m_Validations != null && m_Validations.Count > 0; }
        }
        public Validations Validations
        {
            get
            {
                if (m_Validations == null)
                {
                    m_Validations = new Validations();
                }
                return m_Validations;
            }
        }

        #endregion BackgroundWorker Properties
        #endregion UI

        private ImageSettings m_ImageSettings;
        public ImageSettings ImageSettings
        {
            get
            {
                if (m_ImageSettings == null)
                {
                    m_ImageSettings = new ImageSettings();
                }

                return m_ImageSettings;
            }
        }

        /// <summary>
        /// True for SaveById and SaveByLabel, and false only for None.
        /// </summary>
        public bool SaveToAnswerFile
        {
            get { return SaveToAnswerFileBy != SaveAnswerByEnum.None; }
        }
    }

    /// <summary>
    /// Creates the answer type that matches a question type.
    /// </summary>
    public class AnswerFactory
    {
        /// <summary>
        /// Returns a new instance of the subclass paired with questionType; any type without a
        /// case, ContentLibrary for example, gets a plain Answer.
        /// </summary>
        public static Answer Create(QuestionType.QuestionTypeEnum questionType)
        {
            switch (questionType)
            {
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                    return new AddressAnswer();
                case QuestionType.QuestionTypeEnum.AutoLogic:
                    return new AutoLogicAnswer();
                case QuestionType.QuestionTypeEnum.Barcode:
                    return new BarcodeAnswer();
                case QuestionType.QuestionTypeEnum.Datasource:
                    return new DatasourceAnswer();
                case QuestionType.QuestionTypeEnum.GroupLogic:
                    return new GroupLogicAnswer();
                case QuestionType.QuestionTypeEnum.Label:
                    return new LabelAnswer();
                case QuestionType.QuestionTypeEnum.SimpleLogic:
                    return new SimpleLogicAnswer();
                case QuestionType.QuestionTypeEnum.UserPrompt:
                    return new UserPromptAnswer();
                case QuestionType.QuestionTypeEnum.Variable:
                    return new VariableAnswer();
                case QuestionType.QuestionTypeEnum.RichText:
                    return new RichTextAnswer();
                case QuestionType.QuestionTypeEnum.Custom:
                    return new CustomAnswer();
                case QuestionType.QuestionTypeEnum.Geolocation:
                    return new GeolocationAnswer();
                case QuestionType.QuestionTypeEnum.Numeric:
                    return new NumericAnswer();
                default:
                    return new Answer();
            }
        }
    }

    /// <summary>
    /// Summary description for AutoLogicAnswer.
    /// </summary>
    [Serializable]
    public sealed class AutoLogicAnswer : LogicAnswer
    {
        public Rule Rules { get; set; }

        public AutoLogicAnswer()
            : base()
        {
            // Rules starts as a new Rule, so a freshly constructed answer can be cloned without a
            // null check on Rules.
            Rules = new Rule();
        }

        /// <summary>
        /// Rules is cloned first, then result is passed up the base-class chain for the shared
        /// fields.
        /// </summary>
        public override Answer Clone()
        {
            var result = new AutoLogicAnswer();

            result.Rules = (Rule)Rules.Clone();

            return base.Clone(result);
        }
    }

    /// <summary>
    /// Summary description for BarcodeAnswer.
    /// </summary>
    [Serializable]
    public sealed class BarcodeAnswer : Answer
    {
        public override Answer Clone()
        {
            BarcodeAnswer result = new BarcodeAnswer();
            return base.Clone(result);
        }
    }

    /// <summary>
    /// Summary description for GeolocationAnswer.
    /// </summary>
    [Serializable]
    public sealed class GeolocationAnswer : Answer
    {
        public GeolocationAnswer() : base()
        {
            // Preset data field for new answers; Clone(Answer) copies DataField anyway, so a clone
            // keeps the source's current value.
            DataField = "latitude,longitude";
        }

        public override Answer Clone()
        {
            var result = new GeolocationAnswer();
            return base.Clone(result);
        }
    }

    /// <summary>
    /// Summary description for RichTextAnswer.
    /// </summary>
    [Serializable]
    public sealed class RichTextAnswer : Answer
    {
        public override Answer Clone()
        {
            var result = new RichTextAnswer();
            // Preset before the shared clone, which copies the source's mode unless it is
            // SaveByLabel. Only a SaveByLabel source therefore ends with SaveById; a None source
            // gives None and a SaveById source gives SaveById.
            result.SaveToAnswerFileBy = Answer.SaveAnswerByEnum.SaveById;
            return base.Clone(result);
        }

        /// <summary>
        /// Typed view of Question with the same cast behaviour as AddressAnswer.AddressQuestion.
        /// </summary>
        public RichTextQuestion RichTextQuestion
        {
            get { return (RichTextQuestion)base.Question; }
            set { base.Question = value; }
        }
    }

    /// <summary>
    /// Summary description for DatasourceAnswer.
    /// </summary>
    [Serializable]
    public sealed class DatasourceAnswer : Answer
    {
        public DatasourceAnswer()
            : base()
        {
            // Conversion starts off and the formula empty, while DataConvertPattern stays null
            // until set.
            DataConvertType = DataConvertType.None;
            Formula = "";
        }

        public override Answer Clone()
        {
            // The datasource-specific fields are plain values and strings assigned directly,
            // before the shared fields are copied.
            var result = new DatasourceAnswer();

            result.Concatenate = Concatenate;
            result.DataConvertType = DataConvertType;
            result.DataConvertPattern = DataConvertPattern;
            result.Formula = Formula;

            return base.Clone(result);
        }

        public bool Concatenate { get; set; }

        public DataConvertType DataConvertType { get; set; }

        public string DataConvertPattern { get; set; }

        public string Formula { get; set; }

        /// <summary>
        /// Casts Question, so it throws InvalidCastException when the answer belongs to another
        /// question type.
        /// </summary>
        public DatasourceQuestion DatasourceQuestion
        {
            get { return (DatasourceQuestion)base.Question; }
            set { base.Question = value; }
        }
    }
}
