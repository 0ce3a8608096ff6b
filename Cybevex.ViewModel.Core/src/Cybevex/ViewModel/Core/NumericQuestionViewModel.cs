/*
 * Connects a numeric question's value to bindings. Value stores numeric input as a decimal and
 * passes any other input through unchanged. ValueDouble converts in both directions, and Width
 * reads NaN when no positive width is set.
 */
using System;
using Cybevex.QAWizard;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common;

namespace Cybevex.ViewModel.Core
{
    public class NumericQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.NumericQuestion>
    {
        public object Value
        {
            get { return Question.Value; }
            set
            {
                // Input that Functions.IsNumeric accepts is parsed as a decimal from its text
                // using the current culture. Anything else is stored as given.
                if (Functions.IsNumeric(value))
                {
                    Question.Value = decimal.Parse(value.ToString());
                }
                else
                {
                    Question.Value = value;
                }
            }
        }

        public double ValueDouble
        {
            get { return Convert.ToDouble(Question.Value); }
            set { Question.Value = Convert.ToDecimal(value); }
        }

        public double Width
        {
            // A width of zero or less reads as NaN, meaning no width is set.
            get { return Question.NumericQuestionModel.Width > 0 ? Question.NumericQuestionModel.Width : Double.NaN; }
        }

        public NumericQuestionViewModel(NumericQuestion model)
            : base(model) { }
    }
}
