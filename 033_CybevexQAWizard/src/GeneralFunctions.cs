using System;
using Microsoft.VisualBasic;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// General conversion and formatting helpers used by the runtime wizard. The interval numbers
    /// of DateAdd and DateDiff are those of <see cref="DateInterval"/>.
    /// </summary>
    public class GeneralFunctions
    {
        public static bool ToBool(object inputValue)
        {
            return Design.GeneralFunctions.ToBool(inputValue);
        }

        public static bool IsDBNull(object value)
        {
            return Convert.IsDBNull(value);
        }

        public static string Format(object value, string pattern)
        {
            return Strings.Format(value, pattern);
        }

        public static DateTime FromOADate(double value)
        {
            return DateTime.FromOADate(value);
        }

        public static DateTime DateAdd(int interval, double number, DateTime date)
        {
            return DateAndTime.DateAdd((DateInterval)interval, number, date);
        }

        public static long DateDiff(int interval, DateTime date1, DateTime date2)
        {
            return DateAndTime.DateDiff((DateInterval)interval, date1, date2);
        }
    }
}
