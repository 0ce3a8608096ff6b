using System;
using System.Globalization;
using Cybevex.Common.Extensions;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Outputs one field of a location: longitude, latitude, or the whole location as text.
    /// </summary>
    [Serializable()]
    public sealed class GeolocationAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="GeolocationAnswer" /> class.
        /// </summary>
        public GeolocationAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="GeolocationAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public GeolocationAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            object result = this.Question.Value;
            string dataField = AnswerModel.DataField;

            // A value that is not a Location is replaced by an empty Location, so the ToString
            // fallback always has a Location to work on.
            if (!(result is Location))
                result = new Location();

            // Field names are matched without regard to case. Longitude and latitude come from the
            // question, not from the Location held in result.
            if ("longitude".Equals(dataField, StringComparison.OrdinalIgnoreCase))
                result = ((GeolocationQuestion)this.Question).LongitudeValue;
            else if ("latitude".Equals(dataField, StringComparison.OrdinalIgnoreCase))
                result = ((GeolocationQuestion)this.Question).LatitudeValue;
            else
                result = result.ToString();

            // The null check is needed because the longitude or latitude value may be null.
            if (formatOutput && !string.IsNullOrEmpty(AnswerModel.FormatString) && result != null && !string.IsNullOrEmpty(result.ToString()))
                result = FormatData(result, AnswerModel.FormatString);

            return result;
        }

        /// <summary>
        /// Decimals are written with the invariant culture, so a saved value such as 12.5 reads the
        /// same in any locale.
        /// </summary>
        internal override string GetValueAsString(bool includeDefaults)
        {
            object value = OutputValue(false);

            if (value == null)
                return string.Empty;
            else if (value is decimal)
                return ((decimal)value).ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
            else
                return value.ToString();
        }

        /// <summary>
        /// Restoring from text does nothing; the location is never set from a saved string.
        /// </summary>
        internal override void SetValueAsString(string value, IFormatProvider formatProvider)
        {
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            GeolocationAnswer answer = new GeolocationAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }
    }
}
