/*
 * Computes the value that a datasource-bound answer produces, either from its question's data
 * source and current selection or from one given data row. Raw column values go through
 * ConvertData, which follows the answer model's convert type, and are then optionally formatted
 * with the model's FormatString. Special DataField tokens such as [formula], [aggregate],
 * [rownumber] and [rowcount] switch the value to a formula result or a row position instead of a
 * column read. With the Concatenate flag set, ConcatField builds text from a space-separated
 * template of literals and bracketed column names. ConvertValueToString and SetValueAsString turn
 * values into invariant strings for storage and restore the selection from such a string.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using Cybevex.Common;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The answer's settings are read by casting AnswerModel to Design.DatasourceAnswer, and its
    /// data comes from the parent question's DataSource.
    /// </summary>
    [Serializable()]
    public sealed class DatasourceAnswer : Answer
    {
        public DatasourceAnswer()
            : base()
        {
        }

        public DatasourceAnswer(QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Casts the parent Question, so an answer placed under any other question type throws
        /// InvalidCastException when this property is read.
        /// </summary>
        public DatasourceQuestion DatasourceQuestion
        {
            get
            {
                return (DatasourceQuestion)Question;
            }
        }

        /// <summary>
        /// Reads from the data source's current position or selection. Any exception is logged as a
        /// session error message and turns into DBNull.Value, which ConvertValueToString later
        /// writes as "{NULL}".
        /// </summary>
        public override object OutputValue(bool formatOutput)
        {
            try
            {
                // Under 2014 compatibility, an inactive answer returns an empty result (null or
                // empty string, depending on the branch) without touching the data source.
                var bypassData = Question.WizardFragment.IsCompatible(Design.CompatibilityLevel.Version2014) && !IsActive;

                //If not multiple, then only return data values from selected row
                if (DatasourceQuestion.QuestionModel.SelectionType != Cybevex.Model.SelectionType.Multiple || DatasourceQuestion == Question.WizardFragment.WizardSession.RepeatSource)
                {
                    // Image columns are returned raw, with no conversion or formatting. A DBNull
                    // value becomes null.
                    if (((Design.DatasourceAnswer)AnswerModel).DataConvertType == Design.DataConvertType.Image)
                    {
                        if (bypassData)
                            return null;

                        object outputData = DatasourceQuestion.DataSource.ColumnValue(AnswerModel.DataField);
                        if (!GeneralFunctions.IsDBNull(outputData))
                            return outputData;
                        else
                            return null;
                    }
                    else
                    {
                        if (bypassData)
                            return string.Empty;

                        // In this mode FormatString is used as the concatenation template, not as
                        // a display format, so formatOutput has no effect here.
                        if (((Design.DatasourceAnswer)AnswerModel).Concatenate)
                        {
                            return ConcatField(DatasourceQuestion.DataSource, AnswerModel.FormatString);
                        }
                        else if (AnswerModel.DataField.EqualsIgnoreCase("[formula]"))
                        {
                            // The formula is resolved without a data row and with the aggregate
                            // flag false.
                            var output = ResolveAnswerFormula(((Design.DatasourceAnswer)AnswerModel).Formula, null, false);
                            return formatOutput ? Answer.FormatData(output, AnswerModel.FormatString) : output;

                        }
                        else if (string.IsNullOrEmpty(AnswerModel.DataField))
                        {
                            // An empty DataField returns an empty string instead of attempting a
                            // column read.
                            return "";
                        }
                        else
                        {
                            object outputData = DatasourceQuestion.DataSource.ColumnValue(AnswerModel.DataField);

                            if (!GeneralFunctions.IsDBNull(outputData))
                                return formatOutput
                                    ? Answer.FormatData(ConvertData(outputData), AnswerModel.FormatString)
                                    : ConvertData(outputData);
                            else
                                return "";
                        }
                    }
                }
                else
                {
                    if (AnswerModel.DataField.EqualsIgnoreCase("[rownumber]") && DatasourceQuestion.WizardFragment.WizardSession.RepeatSource == DatasourceQuestion)
                    {
                        return DatasourceQuestion.DataSource.ColumnValue(AnswerModel.DataField);
                    }

                    if (bypassData)
                        return null;

                    // Values from the selected rows are joined with '|'. A null value still adds its
                    // delimiter, so every position stays in place. Example: "a", null, "c" gives
                    // "a||c".
                    StringBuilder csvList = new StringBuilder();

                    foreach (object value in DatasourceQuestion.OutputValues(AnswerModel.DataField, true))
                    {
                        if (value != null)
                        {
                            csvList.Append(value.ToString());
                        }

                        csvList.Append('|');
                    }

                    //remove last delimiter
                    if (csvList.Length > 0)
                        csvList.Length--;

                    return csvList.ToString();
                }
            }
            catch (Exception Ex)
            {
                // The message names the question text and the answer name, so the failing answer
                // can be found in the session log.
                this.Question.WizardFragment.WizardSession.AddMessage(new Cybevex.Model.Message("Error Reading Datasource Answer Value: " + Ex.Message + " (Question: " + this.Question.QuestionModel.Text + ", Answer: " + AnswerModel.Name + ")", Cybevex.Model.MessageLevel.Error));
                return DBNull.Value;
            }
        }

        /// <summary>
        /// Output value for this answer with given datasource row
        /// </summary>
        public object OutputValue(IDataRow row, bool formatOutput = false)
        {
            object outputData;

            var dsAnswer = (Design.DatasourceAnswer)this.AnswerModel;

            string dataField = dsAnswer.DataField;

            // When the model has no format string, formatting is switched off so converted values
            // keep their DateTime or decimal type.
            if (formatOutput)
            {
                //Do not format output if the provided answer does not have a format string
                if (string.IsNullOrEmpty(dsAnswer.FormatString))
                {
                    formatOutput = false;
                }
            }

            if (string.Equals(dataField, "[formula]", StringComparison.OrdinalIgnoreCase))
            {
                outputData = ResolveAnswerFormula(dsAnswer.Formula, row, false);

                return formatOutput ? Answer.FormatData(outputData, dsAnswer.FormatString) : outputData;
            }
            else if (string.Equals(dataField, "[aggregate]", StringComparison.OrdinalIgnoreCase))
            {
                // Same as [formula], but the formula is resolved with the aggregate flag set to
                // true.
                outputData = ResolveAnswerFormula(dsAnswer.Formula, row, true);

                return formatOutput ? Answer.FormatData(outputData, dsAnswer.FormatString) : outputData;
            }
            else if (dsAnswer.Concatenate)
            {
                // The template is passed only when formatting is requested. With an empty
                // template, ConcatField returns an empty string.
                return ConcatField(row, formatOutput ? dsAnswer.FormatString : "");
            }
            else
            {
                if (string.Equals(dataField, "[rownumber]", StringComparison.OrdinalIgnoreCase))
                {
                    // The row number is 1-based, so a row with Index 0 gives 1.
                    return row.Index + 1;
                }
                else if (string.Equals(dataField, "[rowcount]", StringComparison.OrdinalIgnoreCase))
                {
                    // A missing row counts as zero rows.
                    if (row == null)
                        return 0;

                    return row.DataResults.Count;
                }

                outputData = row[dataField];

                if (!GeneralFunctions.IsDBNull(outputData))
                {
                    if (dsAnswer.DataConvertType == Design.DataConvertType.Image)
                    {
                        return outputData;
                    }

                    outputData = ConvertData(outputData);

                    // The converted value is formatted from its ToString form, so a DateTime or
                    // decimal reaches FormatData as text.
                    return formatOutput ? Answer.FormatData(outputData.ToString(), dsAnswer.FormatString) : outputData;
                }

                // A DBNull column gives null here, whereas the selection-based overload gives "".
                return null;
            }
        }

        /// <summary>
        /// Maps every row from GetData(true) through the row overload without formatting.
        /// </summary>
        public List<object> OutputValues(bool formatOutput)
        {
            var output = this.DatasourceQuestion.DataSource.GetData(true).Select(row => OutputValue(row, false)).ToList();

            return output;
        }

        /// <summary>
        /// Gets the output value by index
        /// </summary>
        public object OutputValue(int index, bool onlySelectedValues, bool formatOutput)
        {
            // The row list is either the selected rows or all rows, depending on
            // onlySelectedValues.
            IDataResult dataRows = this.DatasourceQuestion.DataSource.GetData(onlySelectedValues);

            // With no rows, index 0 yields "" instead of indexing an empty result.
            if (index == 0 && dataRows.Count == 0)
                return "";

            return OutputValue(dataRows[index], formatOutput);
        }

        public override object OutputValue(RepeatRow callingRepeatRow, bool formatOutput)
        {
            // A null default row falls back to the selection-based value. A data row is read by
            // its DataIndex over all rows, not only the selected ones. Any other row type gives an
            // empty string.
            RepeatRow drow = DatasourceQuestion.GetRepeatDefaultRow(callingRepeatRow);

            if (drow == null)
            {
                return OutputValue(formatOutput);
            }
            else if (drow.IsDataRow)
            {
                return OutputValue(drow.DataIndex, false, formatOutput);
            }
            else
            {
                return string.Empty;
            }
        }

        private object ConvertData(object data)
        {
            try
            {
                Design.DatasourceAnswer dsAnswer = (Design.DatasourceAnswer)AnswerModel;
                // None and Image values pass through untouched.
                if (dsAnswer.DataConvertType == Design.DataConvertType.None || dsAnswer.DataConvertType == Design.DataConvertType.Image)
                {
                    return data;
                }

                string dataString = data.ToString().Trim();

                switch (dsAnswer.DataConvertType)
                {
                    case Design.DataConvertType.Date:
                        DateTime d;
                        // Dates must match DataConvertPattern exactly under the invariant culture.
                        // If parsing fails, the trimmed text is returned.
                        if (DateTime.TryParseExact(dataString, dsAnswer.DataConvertPattern, System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, out d))
                        {
                            return d;
                        }
                        else
                        {
                            return dataString;
                        }
                    case Design.DataConvertType.Number:
                        decimal n;
                        // The invariant culture is tried before the current culture. Because
                        // NumberStyles.Any allows thousands separators, "1,5" parses invariantly
                        // as 15, so the current-culture fallback only sees strings that the
                        // invariant parse rejects.
                        if (Decimal.TryParse(dataString, NumberStyles.Any, CultureInfo.InvariantCulture, out n))
                        {
                            return n;
                        }
                        else if (Decimal.TryParse(dataString, NumberStyles.Any, CultureInfo.CurrentCulture, out n))
                        {
                            return n;
                        }
                        else
                        {
                            return dataString;
                        }
                    // Text and Html both return the trimmed string.
                    case Design.DataConvertType.Text:
                    case Design.DataConvertType.Html:
                        return dataString;
                }
            }
            catch
            { }

            // Reached for convert types not listed above, or when an exception (for example a null
            // data) is swallowed, and returns the input unchanged.
            return data;
        }

        /// <summary>
        /// The template is split on single spaces. A part wrapped in brackets names a field; any
        /// other part is copied literally. Prefix "+-" capitalises the first letter and lowercases
        /// the rest, "+" uppercases, and "-" lowercases. Example: "[+-Name] [Code]" with Name "aBC"
        /// and Code "x1" gives "Abc x1". A DBNull field adds nothing, but its separating space
        /// remains. Any exception returns null.
        /// </summary>
        private string ConcatField(object data, string formula)
        {
            string concatenated = "";
            try
            {
                // Remove leading & trailing spaces
                formula = formula.Trim();
                int currentPos = 0;
                int prevPos = 0;
                string formulaPart;
                bool moreParts = true;
                while (moreParts)
                {
                    // IndexOf returns -1 when no space is left, so currentPos becomes 0 and marks
                    // the last part. Consecutive spaces produce empty parts, and each adds a space
                    // back, so runs of spaces are kept.
                    currentPos = formula.IndexOf(' ', currentPos) + 1;
                    if (currentPos == 0)
                    {
                        formulaPart = formula.Substring(prevPos);
                        moreParts = false;
                    }
                    else
                    {
                        formulaPart = formula.Substring(prevPos, currentPos - 1 - prevPos);
                    }

                    if (formulaPart.StartsWith('[') && formulaPart.EndsWith(']'))
                    {
                        formulaPart = formulaPart.Substring(1, formulaPart.Length - 2);
                        // Empty brackets "[]" contribute nothing.
                        if (formulaPart.Length > 0)
                        {
                            if (Functions.Left(formulaPart, 2) == "+-")
                            {
                                if (!GeneralFunctions.IsDBNull(GetObjectDataValue(data, formulaPart.Substring(2))))
                                {
                                    if (Convert.ToString(GetObjectDataValue(data, formulaPart.Substring(2))).Length > 1)
                                    {
                                        concatenated += Functions.Left(Convert.ToString(GetObjectDataValue(data, formulaPart.Substring(2))), 1).ToUpper() + Convert.ToString(GetObjectDataValue(data, formulaPart.Substring(2))).Substring(1).ToLower();
                                    }
                                    else
                                    {
                                        concatenated += Functions.Left(Convert.ToString(GetObjectDataValue(data, formulaPart.Substring(2))), 1).ToUpper();
                                    }
                                }
                            }
                            else if (formulaPart.StartsWith('+'))
                            {
                                if (!GeneralFunctions.IsDBNull(GetObjectDataValue(data, formulaPart.Substring(1))))
                                {
                                    concatenated += Convert.ToString(GetObjectDataValue(data, formulaPart.Substring(1))).ToUpper();
                                }
                            }
                            else if (formulaPart.StartsWith('-'))
                            {
                                if (!GeneralFunctions.IsDBNull(GetObjectDataValue(data, formulaPart.Substring(1))))
                                {
                                    concatenated += Convert.ToString(GetObjectDataValue(data, formulaPart.Substring(1))).ToLower();
                                }
                            }
                            else if (!GeneralFunctions.IsDBNull(GetObjectDataValue(data, formulaPart)))
                            {
                                concatenated += Convert.ToString(GetObjectDataValue(data, formulaPart));
                            }
                        }
                    }
                    else
                    {
                        concatenated += formulaPart;
                    }
                    // Spaces go between parts only, never after the final one.
                    if (moreParts)
                    {
                        concatenated += " ";
                    }
                    prevPos = currentPos;
                }

                return concatenated;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Accepts either a data source (read at its current position) or a single data row. Any
        /// other object throws InvalidCastException, which ConcatField catches and turns into null.
        /// </summary>
        private object GetObjectDataValue(object data, string field)
        {
            if (data is IDataSource)
            {
                return ((IDataSource)data).ColumnValue(field);
            }

            return ((IDataRow)data)[field];
        }

        internal override string GetValueAsString(bool includeDefaults)
        {
            // Stores the unformatted selection-based value, run through the invariant string
            // conversion below.
            return ConvertValueToString(OutputValue(false));
        }

        internal override void SetValueAsString(string value, IFormatProvider formatProvider)
        {
            // The selection is restored by value only when nothing is selected yet or when this
            // answer reads the question's value field. Other answers leave the selection alone.
            if (DatasourceQuestion.SelectedIndex == -1 || DatasourceQuestion.DatasourceQuestionModel.ValueField == AnswerModel.DataField)
            {
                DatasourceQuestion.DataSource.SetIndexByValue(value);
            }
        }

        /// <summary>
        /// A DateTime with a time part is written with seconds and milliseconds, and FFF drops
        /// trailing zero digits. A midnight value is written as the date alone. Float and double go
        /// through decimal, so values outside decimal's range or NaN throw OverflowException.
        /// DBNull becomes "{NULL}" and null becomes an empty string.
        /// </summary>
        public static string ConvertValueToString(object value)
        {
            if (value is DateTime)
            {
                if (((DateTime)value).TimeOfDay.TotalSeconds > 0)
                    return ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss.FFF", CultureInfo.InvariantCulture);

                return ((DateTime)value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            }
            else if (value is decimal || value is float || value is double)
            {
                return Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture.NumberFormat);
            }
            else if (value is DBNull)
            {
                return "{NULL}";
            }
            else
            {
                return value == null ? string.Empty : value.ToString();
            }
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            // Creates an empty answer and lets the base class copy state and attach it to the new
            // parent question and repeat row.
            DatasourceAnswer newAns = new DatasourceAnswer();
            base.Clone(newAns, layoutRepeatParent, parentQuestion);
            return newAns;
        }

        internal override void WireReferences(RepeatRow changedRow)
        {
            // Only formula answers subscribe to changes in the pages, repeats and rows their
            // formula references. Other data fields wire nothing.
            if (AnswerModel.DataField.Equals("[formula]", StringComparison.OrdinalIgnoreCase))
            {
                AnswerExpressionBuilder.WireParentReferences(((Design.DatasourceAnswer)AnswerModel).Formula,
                            Question.FindPage(), Question.LayoutRepeatParent,
                            ParentValueChanged, ParentRepeatModified, ParentRepeatRowMoved,
                            changedRow, Question.IsParentQuestion, this, Question.WizardFragment);
            }
        }
    }
}
