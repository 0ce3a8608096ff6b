/*
 * Describes how a job definition repeats: frequency and interval, start and end, repeat count,
 * day, month, year-day and week filters, week start and time zone. The constructor and Clear both
 * leave the filter lists non-null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class RecurrencePattern
    {
        /// <summary>
        /// Minutely is the first value, and the constructor never sets Frequency, so a new pattern
        /// has Frequency Minutely.
        /// </summary>
        public enum FrequencyEnum
        {
            Minutely,
            Hourly,
            Daily,
            Weekly,
            Monthly,
            Yearly
        }

        public enum DayOfWeekEnum
        {
            /// <summary>
            /// Values run from SU = 0 to SA = 6, the same numbering as System.DayOfWeek.
            /// </summary>
            SU,
            MO,
            TU,
            WE,
            TH,
            FR,
            SA
        }

        public RecurrencePattern()
        {
            // RepeatUntilUtc starts at DateTime.MinValue and RepeatCount at 0.
            // DataContractSerializer skips this constructor, so members missing from the data
            // deserialize as 0, null or MinValue, Interval included.
            RepeatUntilUtc = DateTime.MinValue;
            Interval = 1;
            ByDay = new List<string>();
            ByMonthDay = new List<string>();
            ByYearDay = new List<string>();
            ByWeekNo = new List<string>();
            ByMonth = new List<string>();
            WeekStart = DayOfWeekEnum.MO;
        }

        [DataMember]
        public Guid RecurrencePatternId { get; set; }

        [DataMember]
        public Guid JobDefinitionId { get; set; }

        [DataMember]
        public FrequencyEnum Frequency { get; set; }

        [DataMember]
        public DateTime StartDateUtc { get; set; }

        [DataMember]
        public DateTime RepeatUntilUtc { get; set; }

        [DataMember]
        public int RepeatCount { get; set; }

        [DataMember]
        public int Interval { get; set; }

        [DataMember]
        public int RepeatDays { get; set; }

        [DataMember]
        public bool WorkingDays { get; set; }

        [DataMember]
        public Guid RecurDateQuestionReference { get; set; }

        [DataMember]
        public Guid RecurDateAnswerReference { get; set; }

        [DataMember]
        public List<string> ByDay { get; set; }

        [DataMember]
        public List<string> ByMonthDay { get; set; }

        [DataMember]
        public List<string> ByYearDay { get; set; }

        [DataMember]
        public List<string> ByWeekNo { get; set; }

        [DataMember]
        public List<string> ByMonth { get; set; }

        [DataMember]
        public int BySetPosition { get; set; }

        [DataMember]
        public DayOfWeekEnum WeekStart { get; set; }

        [DataMember]
        public string Timezone { get; set; }

        public void Clear()
        {
            // Empties the five filter lists in place, keeping the same list objects; Frequency,
            // Interval, dates and counts stay as they were. A list set to null makes this throw
            // NullReferenceException.
            ByDay.Clear();
            ByMonthDay.Clear();
            ByYearDay.Clear();
            ByWeekNo.Clear();
            ByMonth.Clear();
        }
    }
}
