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

        /// <summary>
        /// The folder generated files are written to (the platform's product temp folder), created
        /// when missing, with a trailing separator so a file name can be appended.
        /// </summary>
        public static string GetTempFolder()
        {
            var io = Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<Cybevex.Model.IPlatformIO>();
            string folder = io.GetProductTempPath();
            if (!io.DirectoryExists(folder))
            {
                io.CreateDirectory(folder);
            }
            return folder.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
        }
    }
}
