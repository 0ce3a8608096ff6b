/*
 * Reads and writes job definitions and queued job runs through the shared DataService instance,
 * opening each call with DbUtils.Conn() and mapping reader rows into QueuedJob and JobDefinition
 * objects. Every JobDefinition read goes through FillJobInfo, so the four definition queries must
 * return the same columns. QueuedJob rows are mapped inline, and each queue query fills a
 * different subset of QueuedJob fields. Writes pass model values to the data layer, adding current
 * UTC timestamps and converting JobStatus to its integer value. No state is kept between calls,
 * and each method wraps a single data-layer call.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Linq.Dynamic.Core;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class JobController
    {
        #region Methods

        /// <summary>
        /// An unset start or finish is replaced before querying, and the finish bound is pushed one
        /// day later. Passing DateTime.MinValue for both therefore asks for everything from the
        /// fixed early start through the end of today.
        /// </summary>
        public static List<QueuedJob> GetQueue(Guid businessUnitGuid, DateTime startDate, DateTime finishDate, int currentStatus)
        {
            List<QueuedJob> returnValue = new List<QueuedJob>();

            if (startDate == DateTime.MinValue)
            {
                // A MinValue start means no lower limit was given, so it becomes a fixed early
                // date. It is parsed with the invariant culture so the result does not depend on
                // the thread culture.
                startDate = DateTime.Parse("1900-1-1", System.Globalization.CultureInfo.InvariantCulture);
            }

            // MinValue and MaxValue both count as no finish date and become today. This also keeps
            // AddDays(1) below from throwing ArgumentOutOfRangeException, which MaxValue plus a
            // day would cause.
            if (finishDate == DateTime.MinValue || finishDate == DateTime.MaxValue)
            {
                finishDate = DateTime.Today;
            }
            // The finish bound is moved one day later, so a finish of midnight on day D is passed
            // as midnight on D+1 and entries started during day D fall before it. The using block
            // disposes the reader once all rows are read.
            using (DbDataReader dr = DataService.Instance().GetQueue(DbUtils.Conn(), businessUnitGuid, startDate, finishDate.AddDays(1), currentStatus))
            {
                while (dr.Read())
                {
                    QueuedJob queuedInfo = new QueuedJob();

                    queuedInfo.JobId = DbUtils.ToGuid(dr["JobId"]);
                    queuedInfo.DateStartedUtc = DbUtils.ToUtcDate(dr["DateStarted"]);
                    queuedInfo.ProjectName = dr["ProjectName"].ToString();
                    // This is an unboxing cast, so the column must come back boxed as JobStatus's
                    // underlying type; any other numeric type makes the cast throw
                    // InvalidCastException.
                    queuedInfo.Status = (JobStatus)dr["CurrentStatus"];
                    queuedInfo.UserName = dr["UserName"].ToString();
                    queuedInfo.UserGuid = DbUtils.ToGuid(dr["UserGuid"]);
                    queuedInfo.LogGuid = DbUtils.ToGuid(dr["LogGuid"]);
                    // Convert.ToBoolean is applied directly, so a DBNull in HasMessages throws
                    // InvalidCastException rather than becoming false.
                    queuedInfo.HasMessages = Convert.ToBoolean(dr["HasMessages"]);
                    queuedInfo.QueueUntilUtc = DbUtils.ToNullableUtcDate(dr["QueueUntil"]);

                    returnValue.Add(queuedInfo);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// The id arrives as an object and is converted through its string form, so either a Guid
        /// or a GUID string works. Other text makes the Guid constructor throw FormatException, and
        /// null throws from ToString. Unlike the date-range overload, UserGuid is not read here and
        /// keeps its default.
        /// </summary>
        public static List<QueuedJob> GetQueue(object jobDefinitionId)
        {
            List<QueuedJob> returnValue = new List<QueuedJob>();

            using (DbDataReader dr = DataService.Instance().GetQueue(DbUtils.Conn(), new Guid(jobDefinitionId.ToString())))
            {
                while (dr.Read())
                {
                    QueuedJob queuedInfo = new QueuedJob();

                    queuedInfo.JobId = DbUtils.ToGuid(dr["JobId"]);
                    queuedInfo.DateStartedUtc = DbUtils.ToUtcDate(dr["DateStarted"]);
                    queuedInfo.ProjectName = dr["ProjectName"].ToString();
                    queuedInfo.Status = (JobStatus)dr["CurrentStatus"];
                    queuedInfo.UserName = dr["UserName"].ToString();
                    queuedInfo.LogGuid = DbUtils.ToGuid(dr["LogGuid"]);
                    queuedInfo.HasMessages = Convert.ToBoolean(dr["HasMessages"]);
                    queuedInfo.QueueUntilUtc = DbUtils.ToNullableUtcDate(dr["QueueUntil"]);

                    returnValue.Add(queuedInfo);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Returns null when no row matches the job id. If several rows come back, each replaces
        /// the previous one, so the last row read is returned. JobDefinitionGuid is filled, but
        /// ProjectName and UserName are not.
        /// </summary>
        public static QueuedJob GetQueuedJob(Guid jobId)
        {
            QueuedJob queuedInfo = null;

            using (DbDataReader dr = DataService.Instance().GetQueuedJob(DbUtils.Conn(), jobId))
            {
                while (dr.Read())
                {
                    queuedInfo = new QueuedJob();

                    queuedInfo.JobId = DbUtils.ToGuid(dr["JobId"]);
                    queuedInfo.DateStartedUtc = DbUtils.ToUtcDate(dr["DateStarted"]);
                    queuedInfo.Status = (JobStatus)dr["CurrentStatus"];
                    queuedInfo.LogGuid = DbUtils.ToGuid(dr["LogGuid"]);
                    queuedInfo.JobDefinitionGuid = DbUtils.ToGuid(dr["JobDefinitionGuid"]);
                    queuedInfo.UserGuid = DbUtils.ToGuid(dr["UserGuid"]);
                    queuedInfo.QueueUntilUtc = DbUtils.ToNullableUtcDate(dr["QueueUntil"]);
                }
            }

            return queuedInfo;
        }

        /// <summary>
        /// The current UTC time is read once per call and passed as GetQueued's reference time. The
        /// entries carry JobDefinitionGuid but no user or project names.
        /// </summary>
        public static List<QueuedJob> GetQueuedToProcess()
        {
            List<QueuedJob> returnValue = new List<QueuedJob>();

            using (DbDataReader dr = DataService.Instance().GetQueued(DbUtils.Conn(), DateTime.UtcNow))
            {
                while (dr.Read())
                {
                    var queuedInfo = new QueuedJob();

                    queuedInfo.JobId = DbUtils.ToGuid(dr["JobId"]);
                    queuedInfo.DateStartedUtc = DbUtils.ToUtcDate(dr["DateStarted"]);
                    queuedInfo.Status = (JobStatus)dr["CurrentStatus"];
                    queuedInfo.LogGuid = DbUtils.ToGuid(dr["LogGuid"]);
                    queuedInfo.JobDefinitionGuid = DbUtils.ToGuid(dr["JobDefinitionGuid"]);
                    queuedInfo.QueueUntilUtc = DbUtils.ToNullableUtcDate(dr["QueueUntil"]);

                    returnValue.Add(queuedInfo);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Retrieves the jobdefinition
        /// </summary>
        public static JobDefinition GetJobDefinition(Guid jobDefinitionId)
        {
            JobDefinition returnValue = null;

            using (DbDataReader dr = DataService.Instance().GetJobDefinition(DbUtils.Conn(), jobDefinitionId))
            {
                // Only the first row is mapped, and the method returns null when no definition has
                // the given id.
                if (dr.Read())
                {
                    returnValue = new JobDefinition();
                    FillJobInfo(returnValue, dr);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Retrieves all Job Definitions
        /// </summary>
        public static List<JobDefinition> GetJobDefinitions()
        {
            List<JobDefinition> returnValue = new List<JobDefinition>();
            using (DbDataReader dr = DataService.Instance().GetJobDefinitions(DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    JobDefinition jobInfo = new JobDefinition();
                    FillJobInfo(jobInfo, dr);
                    returnValue.Add(jobInfo);
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Retrieves a collection of job definitions by search filters
        /// </summary>
        public static List<JobDefinition> GetJobDefinitionsBySearch(Guid businessUnitGuid, string name, DateTime dateCreatedFrom, DateTime dateCreatedTo, DateTime nextRunFrom, DateTime nextRunTo, string sortExpression)
        {
            List<JobDefinition> returnValue = new List<JobDefinition>();

            using (DbDataReader dr = DataService.Instance().GetJobDefinitionsBySearch(DbUtils.Conn(), businessUnitGuid, name, dateCreatedFrom, dateCreatedTo, nextRunFrom, nextRunTo))
            {
                while (dr.Read())
                {
                    JobDefinition jobInfo = new JobDefinition();
                    FillJobInfo(jobInfo, dr);
                    returnValue.Add(jobInfo);
                }
            }

            // A null or empty sort expression falls back to ordering by Name.
            if (String.IsNullOrEmpty(sortExpression))
            {
                sortExpression = "Name";
            }

            // Sorting happens in memory after all rows are read. System.Linq.Dynamic.Core parses
            // the expression against JobDefinition properties; for example, "NextRunDateUtc desc"
            // puts the latest next run first. An expression naming an unknown property throws when
            // it is parsed.
            return returnValue.AsQueryable().OrderBy(sortExpression).ToList();
        }

        /// <summary>
        /// Retrieves any job definitions due to run
        /// </summary>
        public static List<JobDefinition> GetJobsDue(DateTime fromDate)
        {
            List<JobDefinition> returnValue = new List<JobDefinition>();
            // fromDate is passed through unchanged, and the GetJobsDue query decides which
            // definitions count as due.
            using (DbDataReader dr = DataService.Instance().GetJobsDue(DbUtils.Conn(), fromDate))
            {
                while (dr.Read())
                {
                    JobDefinition jobInfo = new JobDefinition();
                    FillJobInfo(jobInfo, dr);
                    returnValue.Add(jobInfo);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Creates a new job definition
        /// </summary>
        public static void CreateJob(JobDefinition newJob)
        {
            // The created and modified dates are stamped with the current UTC time here rather
            // than taken from newJob. A null WatchFolder is sent as an empty string.
            DataService.Instance().CreateJobDefinition(DbUtils.Conn(), newJob.JobDefinitionId, newJob.Name, newJob.IsEnabled, newJob.OwnerGuid, DateTime.UtcNow, DateTime.UtcNow, newJob.DefinitionXml, newJob.NextRunDateUtc, newJob.WatchFolder == null ? "" : newJob.WatchFolder, newJob.DataSourceGuid, newJob.DeleteAfterDays);
        }

        /// <summary>
        /// Deletes an existing job definition 
        /// </summary>
        public static void Delete(Guid jobDefinitionId)
        {
            DataService.Instance().DeleteJobDefinition(DbUtils.Conn(), jobDefinitionId);
        }

        /// <summary>
        /// Updates an existing job definition
        /// </summary>
        public static void Update(JobDefinition updateJob)
        {
            // Only the modified date is stamped, and no creation date is among the values sent. A
            // null WatchFolder is again sent as an empty string.
            DataService.Instance().UpdateJobDefinition(DbUtils.Conn(), updateJob.JobDefinitionId, updateJob.Name, updateJob.IsEnabled, updateJob.OwnerGuid, DateTime.UtcNow, updateJob.DefinitionXml, updateJob.NextRunDateUtc, updateJob.WatchFolder == null ? "" : updateJob.WatchFolder, updateJob.DataSourceGuid, updateJob.DeleteAfterDays);
        }

        public static void UpdateQueuedJob(QueuedJob updateJob)
        {
            // Sends the start time, the status as its integer value, and the log and definition
            // ids. Other QueuedJob fields, such as QueueUntilUtc, are not sent.
            DataService.Instance().UpdateQueuedJob(DbUtils.Conn(), updateJob.JobId, updateJob.DateStartedUtc, (int)updateJob.Status, updateJob.LogGuid, updateJob.JobDefinitionGuid);
        }

        /// <summary>
        /// Determines whether this job is complete
        /// </summary>
        public static bool IsComplete(Guid jobId)
        {
            // The status is read once and five statuses count as finished: Completed, Notified,
            // FailedWorkflowValidation, Cancelled and Failed. Any other status returns false.
            JobStatus status = (JobStatus)DataService.Instance().GetJobStatus(DbUtils.Conn(), jobId);

            return status == JobStatus.Completed ||
                status == JobStatus.Notified ||
                status == JobStatus.FailedWorkflowValidation ||
                status == JobStatus.Cancelled ||
                status == JobStatus.Failed;
        }

        /// <summary>
        /// Gets the status of the specified job
        /// </summary>
        public static JobStatus GetJobStatus(Guid jobId)
        {
            return (JobStatus)DataService.Instance().GetJobStatus(DbUtils.Conn(), jobId);
        }

        /// <summary>
        /// Queue up a project for processing
        /// </summary>
        public static void Queue(Guid jobId, Guid userGuid, Guid projectGroupGuid, Guid logGuid, JobStatus initialStatus)
        {
            // Queues a run under a caller-supplied job id with no job definition (Guid.Empty) and
            // no QueueUntil, timestamped with the current UTC time.
            DataService.Instance().QueueJob(DbUtils.Conn(), jobId, userGuid, DateTime.UtcNow, projectGroupGuid, logGuid, Guid.Empty, (int)initialStatus, null);
        }

        /// <summary>
        /// Queue up a project for processing
        /// </summary>
        public static void Queue(Guid jobId, Guid userGuid, Guid projectGroupGuid, Guid logGuid, JobStatus initialStatus, DateTime queueUntilUtc)
        {
            // Same as the overload above, but with a QueueUntil time that is passed through as
            // given.
            DataService.Instance().QueueJob(DbUtils.Conn(), jobId, userGuid, DateTime.UtcNow, projectGroupGuid, logGuid, Guid.Empty, (int)initialStatus, queueUntilUtc);
        }

        /// <summary>
        /// Queue up a job for the job definition
        /// </summary>
        public static void Queue(Guid jobDefinitionId, Guid userGuid, JobStatus initialStatus)
        {
            // A fresh job id is generated on every call and Guid.Empty is sent for project group
            // and log, so calling this twice queues two separate runs of the definition.
            DataService.Instance().QueueJob(DbUtils.Conn(), Guid.NewGuid(), userGuid, DateTime.UtcNow, Guid.Empty, Guid.Empty, jobDefinitionId, (int)initialStatus, null);
        }

        /// <summary>
        /// Updates the current status.
        /// </summary>
        /// <param name="jobId">The job id.</param>
        /// <param name="currentStatus">The current status.</param>
        public static void UpdateStatus(Guid jobId, JobStatus currentStatus)
        {
            DataService.Instance().UpdateJobStatus(DbUtils.Conn(), jobId, (int)currentStatus);
        }

        public static void UpdateNextRun(Guid jobDefinitionId, DateTime lastRunDate, DateTime runDate)
        {
            // Both dates are passed as given, with no UTC conversion or stamping here.
            DataService.Instance().UpdateJobDefinitionNextRun(DbUtils.Conn(), jobDefinitionId, lastRunDate, runDate);
        }

        public static void SetQueueStatus(JobStatus newState)
        {
            // Guid.Empty is sent as the job id, while the overload below targets one job.
            DataService.Instance().SetQueueStatus(DbUtils.Conn(), (int)newState, Guid.Empty);
        }

        public static void SetQueueStatus(JobStatus newState, Guid jobId)
        {
            DataService.Instance().SetQueueStatus(DbUtils.Conn(), (int)newState, jobId);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Fills the job definition information
        /// </summary>
        private static void FillJobInfo(JobDefinition jobInfo, DbDataReader dr)
        {
            // Shared by every JobDefinition query above, so each of those readers must return all
            // of these columns; a missing column makes the name indexer throw.
            jobInfo.DateCreatedUtc = DbUtils.ToUtcDate(dr["DateCreated"]);
            jobInfo.DateModifiedUtc = DbUtils.ToUtcDate(dr["DateModified"]);
            jobInfo.IsEnabled = DbUtils.ToBool(dr["IsEnabled"]);
            // Text columns go through ToString, so a DBNull value becomes an empty string.
            jobInfo.DefinitionXml = dr["JobDefinition"].ToString();
            jobInfo.JobDefinitionId = DbUtils.ToGuid(dr["JobDefinitionId"]);
            jobInfo.Name = dr["Name"].ToString();
            jobInfo.NextRunDateUtc = DbUtils.ToUtcDate(dr["NextRunDate"]);
            jobInfo.OwnerGuid = DbUtils.ToGuid(dr["OwnerGuid"]);
            jobInfo.WatchFolder = dr["WatchFolder"].ToString();
            jobInfo.DataSourceGuid = DbUtils.ToGuid(dr["DataSourceGuid"]);
            jobInfo.DeleteAfterDays = DbUtils.ToInt(dr["DeleteAfterDays"]);
            jobInfo.LastRunDateUtc = DbUtils.ToUtcDate(dr["LastRunDate"]);
        }
        #endregion
    }
}
