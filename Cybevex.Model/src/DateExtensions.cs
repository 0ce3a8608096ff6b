/*
 * Returns the earliest date in a sequence, or DateTime.MinValue for an empty one, where Min alone
 * would throw InvalidOperationException.
 */
using System;
using System.Linq;
using System.Collections.Generic;

namespace Cybevex.Model
{
    public static class DateExtensions
    {
        public static DateTime MinOrDefault(this IEnumerable<DateTime> source)
        {
            if (source.Any())
                return source.Min();
            return DateTime.MinValue;
        }
    }
}
