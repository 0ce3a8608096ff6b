/*
 * Adds working days to a date, skipping Saturdays and Sundays.
 */
using System;

namespace Cybevex.Common
{
    public static class DateTimeExtensions
    {
        public static DateTime AddWorkingDays(this DateTime originalDate, int workDays)
        {
            DateTime tmpDate = originalDate;
            while (workDays > 0)
            {
                tmpDate = tmpDate.AddDays(1);
                // Friday plus one working day gives Monday; zero or negative counts return the
                // date unchanged.
                if (tmpDate.DayOfWeek < DayOfWeek.Saturday &&
                    tmpDate.DayOfWeek > DayOfWeek.Sunday)
                    workDays--;
            }
            return tmpDate;
        }
    }
}
