/*
 * A routing option tied to a template and element type, with source type, question and answer
 * Guids, field, fixed, type and output values, language and key. Clone builds a copy through
 * CloneInternal, and OutputValue trims its stored text on each read.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class RoutingOption
    {
        public RoutingOption()
        {
            // Every string value except Language starts empty; Language stays null, and
            // XmlSerializer omits a null attribute.
            FieldName = string.Empty;
            FixedValue = string.Empty;
            OutputValue = string.Empty;
            Key = string.Empty;
            TypeValue = string.Empty;
        }
        [XmlAttribute]
        public int RoutingOptionId { get; set; }
        [XmlAttribute]
        public Guid RoutingTypeId { get; set; }
        [XmlAttribute]
        public Guid RoutingOptionGuid { get; set; }
        [XmlAttribute]
        public Guid TemplateGuid { get; set; }
        [XmlAttribute]
        public Guid ElementTypeId { get; set; }
        [XmlAttribute]
        public RoutingSourceType SourceType { get; set; }
        [XmlAttribute]
        public Guid QuestionGuid { get; set; }
        [XmlAttribute]
        public Guid AnswerGuid { get; set; }
        [XmlAttribute]
        public string FieldName { get; set; }
        [XmlAttribute]
        public string FixedValue { get; set; }
        [XmlAttribute]
        public string TypeValue { get; set; }
        [XmlAttribute]
        public string Language { get; set; }
        [XmlAttribute]
        public string Key { get; set; }

        /// <summary>
        /// Backing store for OutputValue, kept exactly as set, without trimming.
        /// </summary>
        private string m_OutputValue;

        /// <summary>
        /// A copy of this option; derived options return their own type.
        /// </summary>
        public virtual RoutingOption Clone()
        {
            // A derived override must call CloneInternal on its own new instance; CloneInternal
            // sets only the values declared in this class.
            RoutingOption clone = new RoutingOption();
            CloneInternal(clone);
            return clone;
        }

        /// <summary>
        /// Copies every value of this option onto result.
        /// </summary>
        protected void CloneInternal(RoutingOption result)
        {
            // The Guid, int and string values share nothing mutable with the source. m_OutputValue
            // is copied directly, so surrounding spaces are kept and any OutputValue override is
            // bypassed.
            result.RoutingOptionId = RoutingOptionId;
            result.RoutingTypeId = RoutingTypeId;
            result.RoutingOptionGuid = RoutingOptionGuid;
            result.TemplateGuid = TemplateGuid;
            result.ElementTypeId = ElementTypeId;
            result.SourceType = SourceType;
            result.QuestionGuid = QuestionGuid;
            result.AnswerGuid = AnswerGuid;
            result.FieldName = FieldName;
            result.FixedValue = FixedValue;
            result.TypeValue = TypeValue;
            result.Language = Language;
            result.Key = Key;
            result.m_OutputValue = m_OutputValue;
        }

        /// <summary>
        /// XmlIgnore keeps this out of XML, so after XML deserialization it holds the constructor's
        /// empty string. Each read trims: a stored "  A1 " reads as "A1", and a null stored value
        /// throws NullReferenceException.
        /// </summary>
        [XmlIgnore]
        public virtual string OutputValue
        {
            get { return this.m_OutputValue.Trim(); }
            set { m_OutputValue = value; }
        }
    }
}
