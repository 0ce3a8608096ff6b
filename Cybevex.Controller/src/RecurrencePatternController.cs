/*
 * Loads, saves and deletes job recurrence patterns and expands a pattern into UTC run dates.
 * FillPattern splits the stored comma-separated By* columns into lists and Update joins them back
 * with commas. GeneratePattern picks one generator by Frequency; each converts the start into the
 * pattern's time zone, steps forward from StartDateUtc by whole hours or days, adds matching steps
 * converted back to UTC, and asks CheckForEnd after every step whether to stop. GetNextDate takes
 * the earliest generated date not before now. All generators but the yearly one write "UTC" into a
 * null pattern.Timezone, changing the caller's object.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class RecurrencePatternController
    {
        /// <summary>
        /// Retrieves the recurrence pattern with the specified unique identifier.
        /// </summary>
        /// <param name="recurrencePatternId">The recurrence pattern id.</param>
        /// <returns>The recurrence pattern</returns>
        public static RecurrencePattern GetRecurrencePattern(Guid recurrencePatternId)
        {
            // A pattern object is returned even when no row matches, holding only the model's
            // defaults, so callers cannot test for null; only the first row is read.
            RecurrencePattern recurInfo = new RecurrencePattern();

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetRecurrencePattern(
                DbUtils.Conn(), recurrencePatternId))
            {
                if (dr.Read())
                    FillPattern(recurInfo, dr);
            }
            return recurInfo;
        }

        /// <summary>
        /// Retrieves the collection of recurrence patterns for the specified job definintion.
        /// </summary>
        /// <param name="jobDefinitionGuid">The job definition unique identifier.</param>
        /// <returns>A collection of recurrence patterns</returns>
        public static List<RecurrencePattern> GetRecurrencePatterns(Guid jobDefinitionGuid)
        {
            // An unknown job id yields an empty list.
            List<RecurrencePattern> list = new List<RecurrencePattern>();
            
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetRecurrencePatterns(
                DbUtils.Conn(), jobDefinitionGuid))
            {
                while (dr.Read())
                {
                    RecurrencePattern recurInfo = new RecurrencePattern();
                    FillPattern(recurInfo, dr);
                    list.Add(recurInfo);
                }
            }
            return list;
        }

        /// <summary>
        /// Fills the pattern.
        /// </summary>
        /// <param name="recurInfo">The recurrence pattern object.</param>
        /// <param name="dr">The data reader.</param>
        private static void FillPattern(RecurrencePattern recurInfo, DbDataReader dr)
        {
            recurInfo.RecurrencePatternId = DbUtils.ToGuid(dr["RecurrencePatternId"]);
            recurInfo.JobDefinitionId = DbUtils.ToGuid(dr["JobDefinitionId"]);
            // Enum.Parse throws ArgumentException when the stored text names no FrequencyEnum
            // member; Update stores Frequency.ToString(), which parses back.
            recurInfo.Frequency = (RecurrencePattern.FrequencyEnum)Enum.Parse(
                typeof(RecurrencePattern.FrequencyEnum),
                dr["Frequency"].ToString());
            recurInfo.StartDateUtc = DbUtils.ToUtcDate(dr["StartDate"]);
            recurInfo.RepeatUntilUtc = DbUtils.ToUtcDate(dr["RepeatUntil"]);
            recurInfo.RepeatCount = DbUtils.ToInt(dr["RepeatCount"]);
            recurInfo.Interval = DbUtils.ToInt(dr["Interval"]);
            // The lists are appended to rather than replaced, and a DBNull column reads as an
            // empty string and adds nothing; Split does not trim, so "MO,WE" gives "MO" and "WE"
            // but "MO, WE" gives "MO" and " WE".
            if (!string.IsNullOrEmpty(dr["ByDay"].ToString()))
                recurInfo.ByDay.AddRange(dr["ByDay"].ToString().Split(','));
            if (!string.IsNullOrEmpty(dr["ByMonthDay"].ToString()))
                recurInfo.ByMonthDay.AddRange(dr["ByMonthDay"].ToString().Split(','));
            if (!string.IsNullOrEmpty(dr["ByYearDay"].ToString()))
                recurInfo.ByYearDay.AddRange(dr["ByYearDay"].ToString().Split(','));
            if (!string.IsNullOrEmpty(dr["ByWeekNo"].ToString()))
                recurInfo.ByWeekNo.AddRange(dr["ByWeekNo"].ToString().Split(','));
            if (!string.IsNullOrEmpty(dr["ByMonth"].ToString()))
                recurInfo.ByMonth.AddRange(dr["ByMonth"].ToString().Split(','));
            recurInfo.BySetPosition = DbUtils.ToInt(dr["BySetPosition"]);
            // WeekStart is parsed like Frequency, so an empty or DBNull column throws rather than
            // defaulting.
            recurInfo.WeekStart = (RecurrencePattern.DayOfWeekEnum)Enum.Parse(
                typeof(RecurrencePattern.DayOfWeekEnum),
                dr["WeekStart"].ToString());
            // An empty column leaves Timezone as the model has it; the generators fall back to UTC
            // only when it is null, except the yearly one, which also accepts empty.
            if (!string.IsNullOrEmpty(dr["Timezone"].ToString()))
            {
                recurInfo.Timezone = dr["Timezone"].ToString();
            }
        }

        /// <summary>
        /// Updates the specified recurrence pattern.
        /// </summary>
        /// <param name="recurInfo">The recurrence pattern.</param>
        public static void Update(RecurrencePattern recurInfo)
        {
            // Lists go back as comma-joined text, the format FillPattern splits, so an item
            // holding a comma would come back as two items; an empty list is stored as an empty
            // string.
            DataService.Instance().UpdateRecurrencePattern(DbUtils.Conn(), 
                recurInfo.RecurrencePatternId, 
                recurInfo.JobDefinitionId, 
                recurInfo.Frequency.ToString(), 
                recurInfo.StartDateUtc, 
                recurInfo.RepeatUntilUtc, 
                recurInfo.RepeatCount, 
                recurInfo.Interval, 
                string.Join(",", recurInfo.ByDay.ToArray()), 
                string.Join(",", recurInfo.ByMonthDay.ToArray()), 
                string.Join(",", recurInfo.ByYearDay.ToArray()), 
                string.Join(",", recurInfo.ByWeekNo.ToArray()), 
                string.Join(",", recurInfo.ByMonth.ToArray()), 
                recurInfo.BySetPosition, 
                recurInfo.WeekStart.ToString(), 
                recurInfo.Timezone);
        }

        /// <summary>
        /// Deletes the recurrence patterns for the specified job.
        /// </summary>
        /// <param name="jobDefinitionId">The job definition unique identifier.</param>
        public static void DeleteByJobId(Guid jobDefinitionId)
        {
            DataService.Instance().DeleteRecurrencePatternByJobId(DbUtils.Conn(), jobDefinitionId);
        }

        /// <summary>
        /// Deletes the recurrence pattern with the specified unique identifier.
        /// </summary>
        /// <param name="recurrencePatternId">The recurrence pattern unique identifier.</param>
        public static void DeleteById(Guid recurrencePatternId)
        {
            DataService.Instance().DeleteRecurrenceById(DbUtils.Conn(), recurrencePatternId);
        }

        /// <summary>
        /// Gets the first date from now onwards based on the recurrence pattern.
        /// </summary>
        /// <param name="pattern">Recurrence pattern.</param>
        /// <returns>The next date.</returns>
        public static DateTime GetNextDate(RecurrencePattern pattern)
        {
            // Only the hourly generator uses the start-from time; the others build their whole
            // list from StartDateUtc. DateTime.UtcNow is read again for each filter test, so the
            // cut-off moves slightly during the call.
            return GeneratePattern(pattern, DateTime.UtcNow).Where(d => d >= DateTime.UtcNow).MinOrDefault();
        }

        /// <summary>
        /// Generates all run dates for a given recurrence pattern
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <returns>A collection of DateTimes that represent the recurrence pattern</returns>
        public static List<DateTime> GeneratePattern(RecurrencePattern pattern, DateTime nextDateFrom)
        {
            // Any Frequency without a case gets an empty list, so GetNextDate then has no date to
            // choose from.
            switch (pattern.Frequency)
            {
                case RecurrencePattern.FrequencyEnum.Hourly:
                    return GeneratePatternHourly(pattern, nextDateFrom);
                case RecurrencePattern.FrequencyEnum.Daily:
                    return GeneratePatternDaily(pattern);
                case RecurrencePattern.FrequencyEnum.Weekly:
                    return GeneratePatternWeekly(pattern);
                case RecurrencePattern.FrequencyEnum.Monthly:
                    return GeneratePatternMonthly(pattern);
                case RecurrencePattern.FrequencyEnum.Yearly:
                    return GeneratePatternYearly(pattern);
                default:
                    return new List<DateTime>();
            }
        }

        /// <summary>
        /// Generates all run dates for a given hourly frequency recurrence pattern
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <returns>A collection of DateTimes that represent the recurrence pattern</returns>
        private static List<DateTime> GeneratePatternHourly(RecurrencePattern pattern, DateTime nextDateAfterUtc)
        {
            List<DateTime> dates = new List<DateTime>();
            int next = 0;
            bool breakOut = false;
            int safetyNet = 0;
            if(pattern.Timezone == null)
            {
                pattern.Timezone = "UTC";
            }
            // FindSystemTimeZoneById throws TimeZoneNotFoundException for an id unknown on this
            // machine, and the same zone can have different ids on Windows and other systems.
            TimeZoneInfo tz = TimeZoneInfo.FindSystemTimeZoneById(pattern.Timezone);
            DateTime tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc, tz);
            DateTime nextDate = TimeZoneInfo.ConvertTimeFromUtc(nextDateAfterUtc, tz);
            int hours = 0;

            // Every step is recomputed as StartDateUtc plus a whole number of hours in UTC and
            // only then converted, so a daylight-saving change in the zone does not shift the
            // hourly grid; Interval must be positive for the date to move on.
            next = pattern.Interval;

            while (!breakOut)
            {
                safetyNet++;

                // Only the first step later than nextDateAfterUtc is added, so this generator
                // returns at most one date; e.g. start 08:00 UTC, Interval 3, from 13:30 UTC steps
                // 08:00, 11:00, 14:00 and returns 14:00.
                if (tempDate > nextDate)
                {
                    dates.Add(TimeZoneInfo.ConvertTimeToUtc(tempDate, tz));
                    break;
                }

                hours = hours + next;
                tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddHours(hours), tz);
                // dates stays empty until the break, so the step count safetyNet is what counts
                // against RepeatCount; with RepeatCount 2 in the example above, the loop stops as
                // soon as 14:00 is computed, before it can be added, and returns no date.
                breakOut = CheckForEnd(pattern, safetyNet, tempDate, dates);
            }

            return dates;
        }

        /// <summary>
        /// Generates all run dates for a given daily frequency recurrence pattern
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <returns>A collection of DateTimes that represent the recurrence pattern</returns>
        private static List<DateTime> GeneratePatternDaily(RecurrencePattern pattern)
        {
            List<DateTime> dates = new List<DateTime>();
            bool breakOut = false;
            if (pattern.Timezone == null)
            {
                pattern.Timezone = "UTC";
            }
            TimeZoneInfo tz = TimeZoneInfo.FindSystemTimeZoneById(pattern.Timezone);
            DateTime tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc, tz);
            
            int safetyNet = 0;

            // Any non-empty ByDay selects Monday to Friday here; the codes in the list are not
            // read in this branch.
            if (pattern.ByDay.Count > 0)
            {
                while (!breakOut)
                {
                    if (tempDate.DayOfWeek == DayOfWeek.Monday ||
                        tempDate.DayOfWeek == DayOfWeek.Tuesday ||
                        tempDate.DayOfWeek == DayOfWeek.Wednesday ||
                        tempDate.DayOfWeek == DayOfWeek.Thursday ||
                        tempDate.DayOfWeek == DayOfWeek.Friday)
                    {
                        dates.Add(TimeZoneInfo.ConvertTimeToUtc(tempDate, tz));
                    }

                    safetyNet++;
                    // Days are counted from StartDateUtc in UTC and converted each time, so the
                    // time of day stays fixed in UTC and may move by an hour in local time across
                    // a daylight-saving change.
                    tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                    breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
                }
            }
            else
            {
                int thisInterval = 0;
                thisInterval = pattern.Interval;

                while (!breakOut)
                {
                    // thisInterval starts at Interval so the start day is included, then cycles
                    // through 1 to Interval; with Interval 3 the counter runs 3, 1, 2, 3 and days
                    // 0, 3, 6 and so on are added.
                    if (thisInterval == pattern.Interval)
                    {
                        dates.Add(TimeZoneInfo.ConvertTimeToUtc(tempDate, tz));
                    }

                    safetyNet++;
                    tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);

                    thisInterval++;
                    if (thisInterval > pattern.Interval)
                    {
                        thisInterval = 1;
                    }

                    breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
                }
            }
            
            return dates;
        }

        /// <summary>
        /// Generates all run dates for a given weekly frequency recurrence pattern
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <returns>A collection of DateTimes that represent the recurrence pattern</returns>
        private static List<DateTime> GeneratePatternWeekly(RecurrencePattern pattern)
        {
            List<DateTime> dates = new List<DateTime>();
            bool breakOut = false;
            int interval = 0;
            if (pattern.Timezone == null)
            {
                pattern.Timezone = "UTC";
            }
            TimeZoneInfo tz = TimeZoneInfo.FindSystemTimeZoneById(pattern.Timezone);
            DateTime tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc, tz);
            interval = pattern.Interval;
            int safetyNet = 0;

            while (!breakOut)
            {
                bool dayMatch = false; 
                // Each ByDay code is found with IndexOf, so it must appear exactly as stored, such
                // as "MO"; several codes in the list give several runs per week.
                if (tempDate.DayOfWeek == DayOfWeek.Sunday && pattern.ByDay.IndexOf("SU") > -1)
                    dayMatch = true;
                if (tempDate.DayOfWeek == DayOfWeek.Monday && pattern.ByDay.IndexOf("MO") > -1)
                    dayMatch = true;
                if (tempDate.DayOfWeek == DayOfWeek.Tuesday && pattern.ByDay.IndexOf("TU") > -1)
                    dayMatch = true;
                if (tempDate.DayOfWeek == DayOfWeek.Wednesday && pattern.ByDay.IndexOf("WE") > -1)
                    dayMatch = true;
                if (tempDate.DayOfWeek == DayOfWeek.Thursday && pattern.ByDay.IndexOf("TH") > -1)
                    dayMatch = true;
                if (tempDate.DayOfWeek == DayOfWeek.Friday && pattern.ByDay.IndexOf("FR") > -1)
                    dayMatch = true;
                if (tempDate.DayOfWeek == DayOfWeek.Saturday && pattern.ByDay.IndexOf("SA") > -1)
                    dayMatch = true;

                if (dayMatch)
                {
                    dates.Add(TimeZoneInfo.ConvertTimeToUtc(tempDate, tz));
                }

                safetyNet++;
                tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                // Weeks turn over on Sunday whatever WeekStart holds. With Interval above 1 the
                // jump of 7*(Interval-1) days lands on another Sunday; e.g. Interval 2 from a
                // Wednesday checks Wednesday to Saturday, skips the following full week and
                // resumes on the Sunday after it.
                if (tempDate.DayOfWeek == DayOfWeek.Sunday)
                {
                    if (pattern.Interval > 1)
                    {
                        safetyNet = safetyNet + (7 * (pattern.Interval - 1));
                        tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                    }

                    interval++;
                    if (interval > pattern.Interval)
                        interval = 1;
                }

                breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
            }
            
            return dates;
        }

        /// <summary>
        /// Generates all run dates for a given monthly frequency recurrence pattern
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <returns>A collection of DateTimes that represent the recurrence pattern</returns>
        private static List<DateTime> GeneratePatternMonthly(RecurrencePattern pattern)
        {
            List<DateTime> dates = new List<DateTime>();
            bool breakOut = false;
            int interval = pattern.Interval;
            int currentMonth = 0;
            if (pattern.Timezone == null)
            {
                pattern.Timezone = "UTC";
            }
            TimeZoneInfo tz = TimeZoneInfo.FindSystemTimeZoneById(pattern.Timezone);
            DateTime tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc, tz);
            int safetyNet = 0;

            if (pattern.ByDay.Count == 0)
            {
                while (!breakOut)
                {
                    if (interval == pattern.Interval)
                    {
                        // Day numbers are compared as text, so a ByMonthDay[0] of "5" matches the
                        // 5th but "05" never matches, and 31 adds nothing in shorter months; an
                        // empty ByMonthDay throws when indexed.
                        if (tempDate.Day.ToString() == pattern.ByMonthDay[0].ToString())
                        {
                            dates.Add(TimeZoneInfo.ConvertTimeToUtc(tempDate, tz));
                        }
                    }

                    safetyNet++;
                    tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                    // On the 1st of a month with Interval above 1, the whole skip is done at once:
                    // with Interval 3 from a January start, reaching February 1 adds two months
                    // and jumps to April 1, so runs fall in January, April, July.
                    if (tempDate.Day == 1)
                    {
                        if (pattern.Interval > 1)
                        {
                            safetyNet = (int)((pattern.StartDateUtc.AddDays(safetyNet).AddMonths(pattern.Interval - 1))
                                              - pattern.StartDateUtc).TotalDays;
                            tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                            // The skip already covers the interval, so the month reached is due.
                            interval = pattern.Interval - 1;
                        }

                        interval++;
                        if (interval > pattern.Interval)
                            interval = 1;
                    }

                    breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
                }
            }
            else
            {
                while (!breakOut)
                {
                    // Work is done once per month, on the first day seen in it; currentMonth
                    // starts at 0 so the start month is always considered, and the counter cycles
                    // so that every Interval-th month is due, starting with the start month.
                    if (tempDate.Month != currentMonth)
                    {
                        if (interval == pattern.Interval)
                        {

                            DateTime dt;
                            if (pattern.BySetPosition == -1)
                            {
                                // Only ByDay[0] is used, with BySetPosition -1 meaning the last
                                // such weekday and any other value the n-th; the result has no
                                // time, so the start's local time of day is added next.
                                dt = GetLastDayOfWeekInMonth(tempDate.Month, tempDate.Year, pattern.ByDay[0].ToString());
                            }
                            else
                            {
                                dt = GetDayOfWeekInMonth(tempDate.Month, tempDate.Year,
                                                         pattern.BySetPosition, pattern.ByDay[0].ToString());
                            }

                            dt = dt.Add(new TimeSpan(tempDate.Hour, tempDate.Minute, tempDate.Second));
                            DateTime dtutc = TimeZoneInfo.ConvertTimeToUtc(dt, tz);

                            // CheckForEnd tests tempDate, a day near the start of the month, so a
                            // run date later in the month can still be past RepeatUntilUtc; this
                            // test drops it, and the month check drops an n-th weekday that
                            // spilled into the next month.
                            if (pattern.RepeatUntilUtc == DateTime.MinValue || dtutc <= pattern.RepeatUntilUtc)
                            {
                                if (dtutc >= pattern.StartDateUtc && dt.Month == tempDate.Month)
                                {
                                    dates.Add(dtutc);
                                }
                            }
                        }
                        interval++;
                        if (interval > pattern.Interval)
                            interval = 1;

                        currentMonth = tempDate.Month;
                    }

                    safetyNet++;
                    tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                    breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
                }
            }
            return dates;
        }

        /// <summary>
        /// Generates all run dates for a given yearly frequency recurrence pattern
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <returns>A collection of DateTimes that represent the recurrence pattern</returns>
        private static List<DateTime> GeneratePatternYearly(RecurrencePattern pattern)
        {
            List<DateTime> dates = new List<DateTime>();
            bool breakOut = false;
            int currentYear = 0;
            TimeZoneInfo tz;
            string timezone = pattern.Timezone;
            // Unlike the other generators, null and empty both mean UTC here, and pattern.Timezone
            // is left unchanged.
            if(string.IsNullOrEmpty(timezone))
            {
                tz = TimeZoneInfo.Utc;
            }
            else
            {
                tz = TimeZoneInfo.FindSystemTimeZoneById(timezone);
            }
            DateTime tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc, tz);
            int startYear = tempDate.Year;
            int safetyNet = 0;

            if (pattern.ByDay.Count == 0)
            {
                while (!breakOut)
                {
                    // Due years count from the start year in local time: with Interval 2 and a
                    // start year Y, only Y, Y+2, Y+4 and so on produce a date.
                    if (tempDate.Year != currentYear
                        && (pattern.Interval <= 1 || (tempDate.Year - startYear) % pattern.Interval == 0)
                        && Convert.ToInt32(pattern.ByMonthDay[0]) <= DateTime.DaysInMonth(tempDate.Year, Convert.ToInt32(pattern.ByMonth[0])))
                    {
                        // ByMonth[0] and ByMonthDay[0] must hold a valid month and day; a year
                        // whose month is too short for the day, such as 29 February, is skipped.
                        DateTime dt = TimeZoneInfo.ConvertTimeToUtc(new DateTime(tempDate.Year, Convert.ToInt32(pattern.ByMonth[0]), 
                            Convert.ToInt32(pattern.ByMonthDay[0]),
                            tempDate.Hour, tempDate.Minute, tempDate.Second), tz);
                        // A date in the start year that falls before StartDateUtc is dropped, so a
                        // start in June with ByMonth 3 first runs in the next due year.
                        if(pattern.StartDateUtc <= dt && (pattern.RepeatUntilUtc == DateTime.MinValue || dt <= pattern.RepeatUntilUtc))
                            dates.Add(dt);
                        // currentYear is set only when the branch runs, so in a year where the day
                        // does not fit the month the test is repeated on each day and fails each
                        // time.
                        currentYear = tempDate.Year;
                    }

                    safetyNet++;
                    tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                    breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
                }
            }
            else
            {
                while (!breakOut)
                {
                    // Works once per due year, on the first day seen in a new year.
                    if (tempDate.Year != currentYear
                        && (pattern.Interval <= 1 || (tempDate.Year - startYear) % pattern.Interval == 0))
                    {
                        DateTime dt;
                        if (pattern.BySetPosition == -1)
                        {
                            dt = GetLastDayOfWeekInMonth(Convert.ToInt32(pattern.ByMonth[0]), tempDate.Year, 
                                pattern.ByDay[0].ToString());
                        }
                        else
                        {
                            dt = GetDayOfWeekInMonth(Convert.ToInt32(pattern.ByMonth[0]), tempDate.Year, 
                                pattern.BySetPosition, pattern.ByDay[0].ToString());
                        }

                        dt = dt.Add(new TimeSpan(tempDate.Hour, tempDate.Minute, tempDate.Second));
                        DateTime dtutc = TimeZoneInfo.ConvertTimeToUtc(dt, tz);
                        if (pattern.RepeatUntilUtc == DateTime.MinValue || dtutc <= pattern.RepeatUntilUtc)
                        {
                            // The month test drops an n-th weekday that GetDayOfWeekInMonth found
                            // past the end of ByMonth[0], such as a fifth Monday in a month with
                            // four.
                            if (dtutc >= pattern.StartDateUtc && dt.Month == Convert.ToInt32(pattern.ByMonth[0]))
                            {
                                dates.Add(dtutc);
                            }
                        }

                        currentYear = tempDate.Year;
                    }

                    safetyNet++;
                    // The loop walks every day, also through years that are not due, so a large
                    // Interval with a distant RepeatUntilUtc means many iterations.
                    tempDate = TimeZoneInfo.ConvertTimeFromUtc(pattern.StartDateUtc.AddDays(safetyNet), tz);
                    breakOut = CheckForEnd(pattern, dates.Count, tempDate, dates);
                }
            }
            return dates;
        }

        /// <summary>
        /// Determines if the recurrence pattern is complete.
        /// </summary>
        /// <param name="pattern">The recurrence pattern.</param>
        /// <param name="matchCount">The match count.</param>
        /// <param name="currentDate">The current date.</param>
        /// <param name="dateList">The date list.</param>
        /// <returns>True if the pattern is complete; otherwise false</returns>
        private static bool CheckForEnd(RecurrencePattern pattern, int matchCount, DateTime currentDate, List<DateTime> dateList)
        {
            // The checks run in order: a RepeatUntilUtc on the last calendar day
            // (DateTime.MaxValue's date) stops as soon as some date is at or after now; otherwise
            // a set RepeatUntilUtc stops once currentDate passes it; otherwise a positive
            // RepeatCount stops once matchCount reaches it; otherwise the loop stops at the first
            // date at or after now.
            DateTime defaultDate = DateTime.MaxValue;
            defaultDate = defaultDate.Date;

            if (defaultDate.Equals(pattern.RepeatUntilUtc.Date))
            {
                if (dateList.Any(d => d >= DateTime.UtcNow))
                {
                    return true;
                }
            }

            if (pattern.RepeatUntilUtc != DateTime.MinValue)
            {
                if (currentDate.ToUniversalTime() > pattern.RepeatUntilUtc)
                    return true;
                return false;
            }
            else
            {
                if (pattern.RepeatCount > 0)
                {
                    // Generated dates count even when they lie in the past, so with RepeatCount 10
                    // and an old StartDateUtc all ten dates can be before now and GetNextDate
                    // finds none.
                    if (matchCount >= pattern.RepeatCount)
                        return true;
                    return false;
                }
                else
                {
                    // With no end set, generation stops at the first date at or after now, so an
                    // old start produces every date from the start up to that one.
                    return dateList.Any(d => d >= DateTime.UtcNow);
                }
            }
        }

        /// <summary>
        /// Gets the last day of week in a month.
        /// </summary>
        /// <param name="month">The month.</param>
        /// <param name="year">The year.</param>
        /// <param name="dayType">The day type (Monday etc)</param>
        /// <returns>The specific day of the month</returns>
        private static DateTime GetLastDayOfWeekInMonth(int month, int year, string dayType)
        {
            // Walks back from the month's last day; e.g. a 31-day month ending on a Wednesday with
            // "FR" checks the 31st down to the 26th and returns the 26th at midnight.
            DateTime dtCheck = new DateTime(year, month, DateTime.DaysInMonth(year, month));
            do
            {
                // Days match on the first two letters of the English DayOfWeek name, ignoring
                // case, so "MO", "Mon" and "monday" all select Monday; a dayType shorter than two
                // characters makes Substring throw.
                if (String.Compare(dtCheck.DayOfWeek.ToString().Substring(0, 2), dayType.Substring(0, 2), true) == 0)
                {
                    return dtCheck;
                }
                else
                {
                    dtCheck = dtCheck.AddDays(-1);
                }
            } while (true);
        }

        /// <summary>
        /// Gets the day of week in month.
        /// </summary>
        /// <param name="month">The month.</param>
        /// <param name="year">The year.</param>
        /// <param name="count">The count.</param>
        /// <param name="dayType">The day type.</param>
        /// <returns>The specific day of the month</returns>
        private static DateTime GetDayOfWeekInMonth(int month, int year, int count, string dayType)
        {
            // Counts matching weekdays from the 1st and returns the count-th one. A count of 0 or
            // less never matches and the loop never ends, and a count that is too big moves on
            // into later months, so callers drop a date outside the month asked for.
            int found = 0;
            DateTime dtCheck = new DateTime(year, month, 1);
            do
            {
                // E.g. count 2 with "TU" in a month whose 1st is a Friday: Tuesdays fall on the
                // 5th and 12th, so the 12th is returned.
                if (String.Compare(dtCheck.DayOfWeek.ToString().Substring(0, 2), dayType.Substring(0, 2), true) == 0)
                {
                    found++;
                    if (found == count)
                    {
                        return dtCheck;
                    }
                }

                dtCheck = dtCheck.AddDays(1);
            } while (true);
        }
    }
}
