/*
 * Maps the data provider's calls for routing types, escalation properties, workflow lookups, job
 * definitions and queues, recurrence patterns, users, business units and audit logs onto SQL
 * Server. Almost every method builds an array of SqlParameter objects from its arguments and hands
 * it, with a stored procedure name and the caller's connection string, to SqlHelper. Results come
 * back in three shapes: nothing for writes, an open DbDataReader for lists, or a scalar that is
 * either returned raw or turned into a Guid or int. Sentinel arguments are translated on the way
 * in: DateTime.MinValue, Guid.Empty and null strings become DBNull.Value or an empty string,
 * depending on the method. The methods keep no state between calls; ExecuteSQLScript differs from
 * the rest by opening its own SqlConnection and running a multi-batch script.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;
using Cybevex.Dal;

namespace Cybevex.SqlServerDal
{
	/// <summary>
	/// Represents the Microsoft SQL Server implementation of the DataAccess class.
	/// </summary>
	public partial class SqlDataProvider : DataProvider
	{
        /// <summary>Registers a routing type.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="id">The GUID uniquely identifying the type.</param>
        /// <param name="description">The friendly description of the type.</param>
        /// <param name="providerType">The type or category of the type.</param>
        /// <param name="runForAllProjects">If true the routing type will be available for all projects.</param>
        /// <param name="supportsRun">If true the actions within this routing type can execute when Documents are generated.</param>
        /// <param name="supportsUI">If true the actions within this routing type can execute when a User Interface is presented to users.</param>
        /// <param name="supportsRecurring">If true the actions within this routing type can execute as a part of a Job.</param>
        /// <param name="moduleId">The ID of the optional module the type is a dependency of.</param>
        /// <param name="usesDocuments">Whether the type's actions use documents (0 never, 1 sometimes, 2 always).</param>
        public override void RegisterRoutingType(string connectionString, Guid id,
            string description, int providerType, bool runForAllProjects, bool supportsRun, bool supportsUI, 
            bool supportsRecurring, string moduleId, int usesDocuments = 0)
		{
            // Sends one parameter per argument to spRouting_RegisterType. moduleId is the only
            // argument given a null substitute: a null string is sent as DBNull.Value so the
            // column can hold NULL. usesDocuments is 0 when the caller omits it. Nothing is read
            // back, so apart from an exception the caller learns nothing about what the procedure
            // did.
            SqlHelper.ExecuteNonQuery(connectionString, "spRouting_RegisterType",
                new[]
                    {
                        new SqlParameter("@Id", id),
                        new SqlParameter("@Description", description),
                        new SqlParameter("@ProviderType", providerType),
                        new SqlParameter("@RunForAllProjects", runForAllProjects),
                        new SqlParameter("@SupportsRun", supportsRun),
                        new SqlParameter("@SupportsUI", supportsUI),
                        new SqlParameter("@SupportsRecurring", supportsRecurring),
                        new SqlParameter("@ModuleId", (moduleId ?? (object)DBNull.Value)),
                        new SqlParameter("@UsesDocuments", usesDocuments)
                    });
		}

        /// <summary>Registers a routing type attribute.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="routingTypeId">The GUID identifying the routing type that will own this attribute.</param>
        /// <param name="id">The GUID uniquely identifying the attribute within the routing type.</param>
        /// <param name="description">The friendly description of the attribute.</param>
        /// <param name="elementLimit">The maximum number of properties that the attribute can contain.</param>
        /// <param name="required">If true, properties with a empty value will not be saved.</param>
        /// <param name="allowTranslation">Whether the attribute allows translation.</param>
        /// <param name="isKeyValue">Whether the attribute is a key value.</param>
        /// <param name="parentRoutingElementTypeId">The attribute this one is a child of, or Guid.Empty (stored as NULL) at the top.</param>
        /// <param name="valueType">The kind of value the attribute takes.</param>
        /// <param name="enumValues">The allowed values joined with "|", or null.</param>
        public override void RegisterRoutingTypeAttribute(string connectionString, Guid routingTypeId,
            Guid id, string description, int elementLimit, bool required, bool allowTranslation, bool isKeyValue,
            Guid parentRoutingElementTypeId = default(Guid), int valueType = 0, string enumValues = null)
		{
            // Follows the same pattern as RegisterRoutingType, for one attribute owned by a
            // routing type. A null enumValues becomes DBNull.Value. The cast to object before ??
            // is needed because string and DBNull have no common type for that operator. A caller
            // that omits parentRoutingElementTypeId passes default(Guid), which is Guid.Empty,
            // into DBUtils.FromGuid.
            SqlHelper.ExecuteNonQuery(connectionString, "spRouting_RegisterTypeAttribute",
                new[]
                    {
                        new SqlParameter("@RoutingTypeId", routingTypeId),
                        new SqlParameter("@Id", id),
                        new SqlParameter("@Description", description),
                        new SqlParameter("@ElementLimit", elementLimit),
                        new SqlParameter("@Required", required),
                        new SqlParameter("@AllowTranslation", allowTranslation),
                        new SqlParameter("IsKeyValue", isKeyValue),
                        new SqlParameter("@ParentRoutingElementTypeId", DBUtils.FromGuid(parentRoutingElementTypeId)),
                        new SqlParameter("@ValueType", valueType),
                        new SqlParameter("@EnumValues", (object)enumValues ?? DBNull.Value)
                    });
		}

        /// <summary>Inserts an escalation property.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="escalationId">The GUID identifying the escalation.</param>
        /// <param name="escalationTypeId">The GUID identifying the escalation type.</param>
        /// <param name="escalationInputValue">The value of the property.</param>
        /// <param name="language">The language to save the property for translation, or an empty string if it is not to be translated.</param>
        public override void InsertEscalationProperty(string connectionString, Guid escalationId, 
            Guid escalationTypeId, string escalationInputValue, string language)
		{
            // Sends the four values unchanged. Unlike the register methods, no argument here is
            // swapped for DBNull, so whatever string the caller gives for the value and the
            // language goes straight into its parameter.
            SqlHelper.ExecuteNonQuery(connectionString, "spRouting_InsertEscalationProperty",
                new[]
                    {
                        new SqlParameter("@EscalationId", escalationId),
                        new SqlParameter("@EscalationTypeId", escalationTypeId),
                        new SqlParameter("@EscalationInputValue", escalationInputValue),
                        new SqlParameter("@Language", language)
                    });
		}

        /// <summary>Update an escalation property.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="escalationId">The GUID identifying the escalation.</param>
        /// <param name="escalationTypeId">The GUID identifying the escalation type.</param>
        /// <param name="escalationInputValue">The value of the property.</param>
        /// <param name="language">The language to save the property for translation, or an empty string if it is not to be translated.</param>
        public override void UpdateEscalationProperty(string connectionString, Guid escalationId, 
            Guid escalationTypeId, string escalationInputValue, string language)
		{
            // Takes the same four parameters, with the same names and order, as
            // InsertEscalationProperty; only the procedure differs. A change to the parameter list
            // usually has to be made in both methods.
            SqlHelper.ExecuteNonQuery(connectionString, "spRouting_UpdateEscalationProperty",
                new[]
                    {
                        new SqlParameter("@EscalationId", escalationId),
                        new SqlParameter("@EscalationTypeId", escalationTypeId),
                        new SqlParameter("@EscalationInputValue", escalationInputValue),
                        new SqlParameter("@Language", language)
                    });
		}

        /// <summary>Clears the escalation states associated with a TaskListState.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="taskListStateId">The GUID identifying the TaskListState.</param>
        /// <param name="clearCompleteOnly">If true, only escalation steps that have been completed will be cleared.</param>
		public override void WorkflowEscalationCleanup(string connectionString, Guid taskListStateId, bool clearCompleteOnly)
		{
			// clearCompleteOnly is passed straight through as a bit. The choice between clearing
			// every escalation state of the TaskListState and clearing only completed steps is
			// made inside the procedure.
			SqlHelper.ExecuteNonQuery(connectionString, "spWorkflowEscalationCleanup",
				new[]
                    {
                        new SqlParameter("@TaskListStateId", taskListStateId), 
                        new SqlParameter("@ClearCompleteOnly", clearCompleteOnly)
                    });
		}

        /// <summary>Returns the User GUID associated with a TaskListState.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="taskListStateId">The GUID identifying the TaskListState.</param>
        /// <returns>The GUID of the user, or Guid.Empty if not found.</returns>
        public override Guid WorkflowUserByTaskListStateGuid(string connectionString, Guid taskListStateId)                                                                                                                          
		{	
			// The scalar comes back typed as object and is converted below, so no typed reader is
			// involved for this single value.
			object userGuid = SqlHelper.ExecuteScalar(connectionString, "spWorkflow_WorkflowUserByTaskListStateGuid",
				new[]
                        { 
                            new SqlParameter("@taskListStateGuid", taskListStateId)
                        });
			
			// Two empty outcomes are folded into one: a null reference and DBNull.Value both
			// become Guid.Empty. Callers therefore test the result against Guid.Empty rather than
			// catching an exception.
			if (userGuid == DBNull.Value || userGuid == null)
			{
				return Guid.Empty;
			} 
			else
			{
				// An unboxing cast. It succeeds only when the procedure yields a uniqueidentifier;
				// any other column type throws InvalidCastException here.
				return (Guid)userGuid;
			}
		}

        /// <summary>Returns all properties for an escalation.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="escalationId">The GUID identifying the escalation.</param>
        /// <returns>A DbDataReader for all of the properties.</returns>
        /// <remarks>
        /// Output fields:
        /// <ul>
        /// <li>EscalationTypeID (<see cref="Guid"/>)</li>
		/// <li>EscalationInputValue (<see cref="string"/>)</li>
        /// </ul>
        /// </remarks>
        public override DbDataReader GetEscalationProperties(string connectionString, Guid escalationId)                                                                                                                          
		{	
			// The reader is handed back still open, positioned before its first row. Nothing in
			// this method reads or disposes it, so closing it falls to the caller.
			var reader = SqlHelper.ExecuteReader(connectionString, "spRouting_GetEscalationProperties",
				new[]
				{ 
					new SqlParameter("@EscalationId", escalationId)
				});
			
			return reader;
		}

        /// <summary>Deletes all properties for an escalation.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="escalationId">The GUID identifying the escalation.</param>
        public override void DeleteEscalationPropertiesByEscalationId(string connectionString, Guid escalationId)
		{	
			// Removes every property row of the escalation in one call. A caller rebuilding the
			// property set can run this first and then call InsertEscalationProperty once per
			// value.
			SqlHelper.ExecuteNonQuery(connectionString, "spRouting_DeleteEscalationProperties",
				new[]
				{ 
					new SqlParameter("@EscalationId", escalationId)
				});
			
		}

        /// <summary>Registers an output of an action.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="actionTypeId">The GUID identifying the action.</param>
        /// <param name="actionOutputId">The GUID uniquely identifying this output of this action.</param>
        /// <param name="name">The friendly name of this output (e.g. PDF, HTML).</param>
		public override void RegisterActionOutput(string connectionString, Guid actionTypeId,
			Guid actionOutputId, string name)
		{
            // Stores the pair of action type and output id together with a display name. Going by
            // its parameter description, the output id identifies one output of one action, so an
            // action can register several outputs.
            SqlHelper.ExecuteNonQuery(connectionString, "spRouting_RegisterActionOutput",
                new[]
                    {
                        new SqlParameter("@ActionTypeId", actionTypeId),
                        new SqlParameter("@ActionOutputId", actionOutputId),
                        new SqlParameter("@Name", name)
                    });
		}

	    /// <summary>
	    /// Inserts a job definition. The caller supplies the id and both timestamps, so nothing is
	    /// generated here. A nextRunDate equal to DateTime.MinValue, which is also
	    /// default(DateTime), is sent as NULL. dataSourceGuid goes through DBUtils.FromGuid in the
	    /// same way as the parent id in RegisterRoutingTypeAttribute.
	    /// </summary>
	    public override void CreateJobDefinition(string connectionString, Guid jobDefinitionId, string name, bool isEnabled, Guid ownerGuid, 
            DateTime dateCreated, DateTime dateModified, string jobDefinition, DateTime nextRunDate, string watchFolder, Guid dataSourceGuid,
            int deleteAfterDays)
	    {
	        // jobDefinition and watchFolder go in as given. The jobDefinition string is stored as
	        // a single value and is not parsed or checked here.
	        SqlHelper.ExecuteNonQuery(connectionString, "spJob_CreateJobDefinition",
	            new[]
	                {
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId),
	                    new SqlParameter("@Name", name),
	                    new SqlParameter("@IsEnabled", isEnabled),
	                    new SqlParameter("@OwnerGuid", ownerGuid),
	                    new SqlParameter("@DateCreated", dateCreated),
	                    new SqlParameter("@DateModified", dateModified),
	                    new SqlParameter("@JobDefinition", jobDefinition),
	                    new SqlParameter("@NextRunDate", nextRunDate == DateTime.MinValue ? DBNull.Value : (object) nextRunDate),
                        new SqlParameter("@WatchFolder", watchFolder),
                        new SqlParameter("@DataSourceGuid", DBUtils.FromGuid(dataSourceGuid)),
                        new SqlParameter("@DeleteAfterDays", deleteAfterDays)
	                    
	                });
	    }

        /// <summary>Updates the status of a Project Log.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="logGuid">The GUID of the Project Log to update.</param>
        /// <param name="messageXml">An XML message for the log.</param>
        /// <param name="updateRecent"><c>true</c> to update the recent project records.</param>
        /// <param name="isWorkflowState"><c>true</c> if the log is a workflow state.</param>
        /// <param name="runId">The optional run ID.</param>
        /// <param name="latitude">The optional latitude.</param>
        /// <param name="longitude">The optional longitude.</param>
		public override void CompleteProjectLog(string connectionString, Guid logGuid, string messageXml, bool updateRecent,
            bool isWorkflowState, Guid? runId, decimal? latitude, decimal? longitude)
		{
            // FinishDate is not an argument. It is read from DateTime.UtcNow at the moment of the
            // call, so the stored finish time is UTC and records when this method ran. The three
            // nullable arguments become DBNull.Value when they have no value. A Guid? or decimal?
            // that has a value is boxed as the plain Guid or decimal.
            SqlHelper.ExecuteNonQuery(connectionString, "spLog_CompleteProjectLog",
                new[]
                {
                    new SqlParameter("@LogGuid", logGuid),
                    new SqlParameter("@FinishDate", DateTime.UtcNow),
                    new SqlParameter("@MessageXml", messageXml),
                    new SqlParameter("@UpdateRecent", updateRecent),
                    new SqlParameter("@IsWorkflowState", isWorkflowState),
                    new SqlParameter("@RunId", runId ?? (object)DBNull.Value),
                    new SqlParameter("@Latitude", latitude ?? (object)DBNull.Value),
                    new SqlParameter("@Longitude", longitude ?? (object)DBNull.Value)
                });
		}

        /// <summary>
        /// This queue overload filters by business unit, a start and finish date, and an int status
        /// code. Unlike the job definition dates, the two dates here get no MinValue-to-NULL
        /// mapping and are sent exactly as given.
        /// </summary>
        public override DbDataReader GetQueue(string connectionString, Guid businessUnitGuid, DateTime startDate, DateTime finishDate,
            int currentStatus)
	    {
	        // The open reader is returned directly; disposing it is the caller's task.
	        return SqlHelper.ExecuteReader(connectionString, "spJob_QueueList",
	            new[]
	                {
	                    new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                        new SqlParameter("@StartDate", startDate),
                        new SqlParameter("@FinishDate", finishDate),
                        new SqlParameter("@CurrentStatus", currentStatus)
	                });
	    }

        /// <summary>
        /// This overload lists the queue of a single job definition. It uses its own procedure
        /// rather than the filtered one above.
        /// </summary>
        public override DbDataReader GetQueue(string connectionString, Guid jobDefinitionId)
	    {
	        return SqlHelper.ExecuteReader(connectionString, "spJob_QueueListByDefinition",
	            new[]
	                {
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId)
	                });
	    }

        /// <summary>
        /// Reads one job definition by id. GetJobDefinitions calls the same procedure with DBNull
        /// in place of the id, so any change to this procedure's parameters affects both methods.
        /// </summary>
        public override DbDataReader GetJobDefinition(string connectionString, Guid jobDefinitionId)
	    {
	        return SqlHelper.ExecuteReader(connectionString, "spJob_JobDefinitionList",
	            new[]
	                {
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId),
	                });
	    }

        public override DbDataReader GetJobDefinitions(string connectionString)
        {
            // Uses the same procedure as GetJobDefinition. The only difference is that
            // @JobDefinitionId carries DBNull.Value instead of an id.
            return SqlHelper.ExecuteReader(connectionString, "spJob_JobDefinitionList",
                new[]
                {
                    new SqlParameter("@JobDefinitionId", DBNull.Value)
                });
        }

        /// <summary>
        /// Removes a job definition by id. What happens to its queued jobs or recurrence patterns
        /// is decided by the procedure, not here.
        /// </summary>
        public override void DeleteJobDefinition(string connectionString, Guid jobDefinitionId)
	    {
	        SqlHelper.ExecuteNonQuery(connectionString, "spJob_RemoveJobDefinition",
	            new[]
	                {
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId)
	                });
	    }

        /// <summary>
        /// This is the update counterpart of CreateJobDefinition. It takes the same values except
        /// dateCreated, so the creation time written at insert is not sent again. Dates and GUIDs
        /// get the same MinValue and FromGuid treatment as in CreateJobDefinition.
        /// </summary>
        public override void UpdateJobDefinition(string connectionString, Guid jobDefinitionId, string name, bool isEnabled,
            Guid ownerGuid, DateTime dateModified, string jobDefinition, DateTime nextRunDate, string watchFolder, Guid dataSourceGuid,
            int deleteAfterDays)
	    {
	        // @NextRunDate comes last in this array but sits in the middle in CreateJobDefinition.
	        // When editing the two methods, compare their parameters by name, not by position.
	        SqlHelper.ExecuteNonQuery(connectionString, "spJob_UpdateJobDefinition",
	            new[]
	                {
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId),
	                    new SqlParameter("@Name", name),
	                    new SqlParameter("@IsEnabled", isEnabled),
	                    new SqlParameter("@OwnerGuid", ownerGuid),
	                    new SqlParameter("@DateModified", dateModified),
	                    new SqlParameter("@JobDefinition", jobDefinition),
	                    new SqlParameter("@WatchFolder", watchFolder),
                        new SqlParameter("@DataSourceGuid", DBUtils.FromGuid(dataSourceGuid)),
                        new SqlParameter("@DeleteAfterDays", deleteAfterDays),
	                    new SqlParameter("@NextRunDate", nextRunDate == DateTime.MinValue ? DBNull.Value : (object) nextRunDate),
	                });
	    }

        /// <summary>
        /// The current time is supplied by the caller instead of being read here. A scheduler can
        /// therefore use one instant for several calls and get consistent answers.
        /// </summary>
        public override DbDataReader GetQueued(string connectionString, DateTime utcNow)
	    {
	        return SqlHelper.ExecuteReader(connectionString, "spJob_Queued",
	            new[]
	                {
	                    new SqlParameter("@UtcNow", utcNow)
	                });
	    }

        /// <summary>
        /// Lists due jobs relative to fromDate, as spJob_DueList defines "due". The date is sent
        /// unchanged.
        /// </summary>
        public override DbDataReader GetJobsDue(string connectionString, DateTime fromDate)
	    {
	        return SqlHelper.ExecuteReader(connectionString, "spJob_DueList",
	            new[]
	                {
	                    new SqlParameter("@FromDate", fromDate)
	                });
	    }

        /// <summary>
        /// Reads a single queued job by its job id and returns the reader open.
        /// </summary>
        public override DbDataReader GetQueuedJob(string connectionString, Guid jobId)
	    {
	        return SqlHelper.ExecuteReader(connectionString, "spJob_QueuedJobList",
	            new[]
	                {
	                    new SqlParameter("@JobId", jobId)
	                });
	    }

        /// <summary>
        /// Records the start time, status code, log GUID and job definition of a queued job in one
        /// call. No argument is converted to DBNull here, not even an empty GUID.
        /// </summary>
        public override void UpdateQueuedJob(string connectionString, Guid jobId, DateTime dateStarted, int status,
            Guid logGuid, Guid jobDefinitionGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spJob_UpdateQueuedJob",
                new[]
                    {
                        new SqlParameter("@JobId", jobId),
                        new SqlParameter("@DateStarted", dateStarted),
                        new SqlParameter("@Status", status),
                        new SqlParameter("@LogGuid", logGuid),
                        new SqlParameter("@JobDefinitionGuid", jobDefinitionGuid)
                    });
        }

        /// <summary>
        /// Writes every field of one recurrence rule belonging to a job definition: frequency,
        /// start and end bounds, repeat count, interval, the BY-lists, set position, week start and
        /// timezone.
        /// </summary>
        public override void UpdateRecurrencePattern(string connectionString, Guid recurrencePatternId, Guid jobDefinitionId, string frequency, DateTime startDate, 
            DateTime repeatUntil, int repeatCount, int interval, string byDay, string byMonthDay, string byYearDay, string byWeekNo,
            string byMonth, int bySetPosition, string weekStart, string timezone)
	    {
	        // A repeatUntil of DateTime.MinValue is sent as NULL; repeatCount, interval and
	        // bySetPosition are plain ints with no sentinel mapping. The five BY-list strings are
	        // treated differently from the dates: a null list becomes an empty string, not NULL.
	        // weekStart and timezone get neither substitution.
	        SqlHelper.ExecuteNonQuery(connectionString, "spJob_UpdateRecurrencePattern",
	            new[]
	                {
	                    new SqlParameter("@RecurrencePatternId", recurrencePatternId),
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId),
                        new SqlParameter("@Frequency", frequency),
                        new SqlParameter("@StartDate", startDate),
                        new SqlParameter("@RepeatUntil", repeatUntil == DateTime.MinValue ? DBNull.Value : (object) repeatUntil),
                        new SqlParameter("@RepeatCount", repeatCount),
                        new SqlParameter("@Interval", interval), 
                        new SqlParameter("@ByDay", byDay == null ? "" : byDay), 
                        new SqlParameter("@ByMonthDay", byMonthDay == null ? "" : byMonthDay),
                        new SqlParameter("@ByYearDay", byYearDay == null ? "" : byYearDay), 
                        new SqlParameter("@ByWeekNo", byWeekNo == null ? "" : byWeekNo), 
                        new SqlParameter("@ByMonth", byMonth == null ? "" : byMonth),
                        new SqlParameter("@BySetPosition", bySetPosition), 
                        new SqlParameter("@WeekStart", weekStart),
                        new SqlParameter("@Timezone", timezone)
	                });
	    }

        public override DbDataReader GetRecurrencePattern(string connectionString, Guid recurrencePatternId)
	    {
	        // Selects by pattern id alone. @JobDefinitionId is DBNull.Value here, which is the
	        // mirror image of GetRecurrencePatterns, so both methods depend on the procedure
	        // accepting either filter as NULL.
	        return SqlHelper.ExecuteReader(connectionString, "spJob_RecurrencePatternList",
	            new[]
	                {
	                    new SqlParameter("@RecurrencePatternId", recurrencePatternId),
                        new SqlParameter("@JobDefinitionId", DBNull.Value)
	                });
	    }

        public override DbDataReader GetRecurrencePatterns(string connectionString, Guid jobDefinitionId)
	    {
	        // Selects the patterns of one job definition. @RecurrencePatternId is DBNull.Value
	        // here, the reverse of GetRecurrencePattern.
	        return SqlHelper.ExecuteReader(connectionString, "spJob_RecurrencePatternList",
	            new[]
	                {
	                    new SqlParameter("@RecurrencePatternId", DBNull.Value),
                        new SqlParameter("@JobDefinitionId", jobDefinitionId)
	                });
	    }

        public override void UpdateJobDefinitionNextRun(string connectionString, Guid jobDefinitionId, DateTime lastRunDate,
            DateTime runDate)
	    {
	        SqlHelper.ExecuteNonQuery(connectionString, "spJob_UpdateNextRun",
	            new[]
	                {
	                    new SqlParameter("@JobDefinitionId", jobDefinitionId),
                        new SqlParameter("@LastRunDate", lastRunDate == DateTime.MinValue ? DBNull.Value : (object) lastRunDate),
                        new SqlParameter("@RunDate", runDate == DateTime.MinValue ? DBNull.Value : (object) runDate)
	                });
	    }

        public override void SetQueueStatus(string connectionString, int newState, Guid jobId)
	    {
	        // newState is an int code whose meaning lives in the procedure and its callers. A
	        // jobId of Guid.Empty is sent as DBNull.Value instead of a GUID, so the procedure
	        // receives NULL for the job in that case.
	        SqlHelper.ExecuteNonQuery(connectionString, "spJob_SetQueueStatus",
	            new[]
	                {
	                    new SqlParameter("@NewState", newState),
	                    new SqlParameter("@JobId", jobId == Guid.Empty ? DBNull.Value : (object) jobId)
	                });
	    }

        /// <summary>
        /// Deletes a user by GUID. Nothing is returned, so a GUID that matches no user raises no
        /// error here.
        /// </summary>
        public override void DeleteUser(string connectionString, Guid id)
	    {
	        SqlHelper.ExecuteNonQuery(connectionString, "spUsers_RemoveUser",
	            new[]
	                {
	                    new SqlParameter("@UserGuid", id)
	                });
	    }

        public override Guid UserIdToGuid(string connectionString, int id)
	    {
            // Maps an int user id to its GUID through a stored procedure; the scalar is converted
            // below.
            object returnVal = SqlHelper.ExecuteScalar(connectionString, "spUsers_IdToGuid",
                new[]
                        {
                            new SqlParameter("@Id", id)
                        });

	        // Both DBNull and a null result, when no row comes back, are mapped to Guid.Empty
	        // here.
	        if (returnVal == DBNull.Value || returnVal == null)
	        {
	            // Guid.Empty is the not-found value, the same sentinel that
	            // WorkflowUserByTaskListStateGuid uses.
	            return Guid.Empty;
	        }

            // An unboxing cast that throws InvalidCastException if the scalar is not a Guid.
            return (Guid)returnVal;
	    }

        /// <summary>
        /// The group counterpart of UserIdToGuid: the same empty-result handling, but a different
        /// procedure.
        /// </summary>
        public override Guid UserGroupIdToGuid(string connectionString, int id)
        {
            object returnVal = SqlHelper.ExecuteScalar(connectionString, "spUsers_GroupIdToGuid",
                new[]
                        {
                            new SqlParameter("@Id", id)
                        });

            // Both DBNull and a null result, when no row comes back, are mapped to Guid.Empty
            // here.
            if (returnVal == DBNull.Value || returnVal == null)
            {
                return Guid.Empty;
            }

            return (Guid) returnVal;
        }

        public override int UserGuidToId(string connectionString, Guid id)
        {
            using (var reader = SqlHelper.ExecuteReaderText(connectionString,
                "SELECT User_Id FROM Cybevex_User WHERE User_Guid = @UserGuid",
                    new[] {new SqlParameter("@UserGuid", id)}))
            {
                // Only the first row is read. The using block disposes the reader on both the
                // found and the not-found path.
                if (reader.Read())
                {
                    // reader[0] is the single selected User_Id column; the unboxing cast requires
                    // it to be an int.
                    return (int) reader[0];
                }
                // -1 is the not-found sentinel, so callers have to test for it before using the
                // id.
                return -1;
            }
        }

        /// <summary>
        /// Runs the same query as UserGuidToId but reports not-found through the bool result
        /// instead of the -1 sentinel.
        /// </summary>
        public override bool TryUserGuidToId(string connectionString, Guid userGuid, out int userId)
        {
            using (DbDataReader rdr = SqlHelper.ExecuteReaderText(connectionString,
                "SELECT User_Id FROM Cybevex_User WHERE User_Guid = @UserGuid", 
                new[] {new SqlParameter("@UserGuid", userGuid)}))
            {
                if (rdr.Read())
                {
                    // The cast requires User_Id to be an int, as in UserGuidToId.
                    userId = (int) rdr[0];
                    return true;
                }
                else
                {
                    // An out parameter must be assigned on every path. 0 is what it holds when
                    // false is returned, so callers should check the result, not the value.
                    userId = 0;
                    return false;
                }
            }
        }

        /// <summary>
        /// Returns the default group of a user as an open reader.
        /// </summary>
        public override DbDataReader GetDefaultGroup(string connectionString, Guid userGuid)
	    {
	        return SqlHelper.ExecuteReader(connectionString, "spUsers_DefaultUserGroup",
	            new[]
	                {
	                    new SqlParameter("@UserGuid", userGuid)
	                });
	    }

        /// <summary>Returns the details of a Business Unit.</summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="id">The BusinessUnit GUID.</param>
        /// <returns>A DbDataReader for the BusinessUnit.</returns>
        /// <remarks>
        /// Output fields:
        /// <ul>
        /// <li>BusinessUnit_Name (<see cref="string"/>)</li>
        /// <li>DefaultCulture (<see cref="string"/>)</li>
        /// <li>TenantKey (Byte[])</li>
        /// </ul>
        /// </remarks>
        public override DbDataReader GetBusinessUnit(string connectionString, Guid id)
        {
            // @ErrorCode is fixed here rather than taken from the arguments. Only the business
            // unit GUID comes from the caller.
            return SqlHelper.ExecuteReader(connectionString, "spTenant_BusinessUnitList",
                new[]
                        {
                            new SqlParameter("@BusinessUnitGuid", id),
                            new SqlParameter("@ErrorCode", 0)
                        });
        }

        public override object GetTenantLogoBinary(string connectionString, Guid id)
        {
            // The scalar is returned as object with no null or DBNull check. The caller must
            // handle null, DBNull or the binary value and cast it itself.
            return SqlHelper.ExecuteScalar(connectionString, "spTenant_GetTenantLogoBinary", 
                    new[] { new SqlParameter("@BusinessUnitGuid", id) });
        }

        /// <summary>
        /// Writes the full set of business unit settings in one procedure call: name, culture,
        /// language, timezone, SAML options, tenant key, EULA and key date. Every value must be
        /// supplied even when only one of them changes.
        /// </summary>
        public override void UpdateBusinessUnit(string connectionString, Guid businessUnitGuid, string name, string defaultCulture,
            string defaultLanguage, string defaultTimezone, bool samlEnabled, string samlCertificate, int samlCertificateType,
            bool samlCreateUsers, string samlIssuer, string samlLoginUrl, string samlLogoutUrl, string samlManageEntityId,
            string samlProduceEntityId, string samlLastLoginFail, bool samlLog, byte[] tenantKey, string eula, bool enforceEula,
            DateTime tenancyKeyDateUtc)
        {
            // A null tenantKey becomes DBNull.Value.
            var tenantKeyParam = new SqlParameter("@TenantKey", tenantKey ?? (object) DBNull.Value);
            // This fixes the parameter type as Binary instead of leaving it to be inferred from
            // the value. DBNull carries no type of its own, so without this line a NULL key would
            // be sent with whatever type inference picks.
            tenantKeyParam.SqlDbType = System.Data.SqlDbType.Binary;

            // @subscriptionType, @ExpiryDate, @TenantFee and @UserFee are fixed in this array and
            // take nothing from the arguments. The rest pass through unchanged, and
            // tenancyKeyDateUtc gets no MinValue mapping, unlike the job dates above.
            SqlHelper.ExecuteNonQuery(connectionString, "spTenant_UpdateBusinessUnit",
                new[]
                        {
                            new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                            new SqlParameter("@Name", name),
                            new SqlParameter("@subscriptionType", 0),
                            new SqlParameter("@ExpiryDate", DBNull.Value),
                            new SqlParameter("@TenantFee", 0),                            
                            new SqlParameter("@DefaultCulture", defaultCulture),
                            new SqlParameter("@DefaultLanguage", defaultLanguage),
                            new SqlParameter("@DefaultTimezone", defaultTimezone),                            
                            new SqlParameter("@UserFee", 0),
                            new SqlParameter("@SamlEnabled", samlEnabled),
                            new SqlParameter("@SamlCertificate", samlCertificate),
                            new SqlParameter("@SamlCertificateType", samlCertificateType),
                            new SqlParameter("@SamlCreateUsers", samlCreateUsers),
                            new SqlParameter("@SamlIssuer", samlIssuer),
                            new SqlParameter("@SamlLoginUrl", samlLoginUrl),
                            new SqlParameter("@SamlLogoutUrl", samlLogoutUrl),
                            new SqlParameter("@SamlManageEntityId", samlManageEntityId),
                            new SqlParameter("@SamlProduceEntityId", samlProduceEntityId),
                            new SqlParameter("@SamlLastLoginFail", samlLastLoginFail),
                            new SqlParameter("@SamlLog", samlLog),
                            tenantKeyParam,
                            new SqlParameter("@Eula", eula),
                            new SqlParameter("@EnforceEula", enforceEula),
                            new SqlParameter("@TenancyKeyDateUtc", tenancyKeyDateUtc),
                        });
        }

        /// <summary>
        /// Writes a site event with its time, message and level id.
        /// </summary>
        public override void LogEvent(string connectionString, DateTime eventTime, string message, int level)
		{
            // Every exception is swallowed, so a failed write, for example one caused by a bad
            // connection string, returns normally. The caller gets no sign that the event was
            // lost.
            try
            {
                SqlHelper.ExecuteNonQuery(connectionString, "spAudit_UpdateSiteEvent",
                    new[]
                        {
                            new SqlParameter("@DateTime", eventTime),
                            new SqlParameter("@Message", message),
                            new SqlParameter("@LevelId", level)
                        });
            }
            catch
            {
                //If anything goes wrong logging, ignore to avoid errors cascading
            }
		}

		public override void InsertActionLog(string connectionString, Guid actionTypeId,
			Guid logGuid, Guid userGuid, double timeTaken, int actionResult, byte[] encryptedChecksum, Guid businessUnitGuid)
		{
			SqlHelper.ExecuteNonQuery(connectionString, "spLog_InsertActionLog",
				new[]
                    {
                        new SqlParameter("@ActionGuid", actionTypeId), 
                        new SqlParameter("@Log_Guid", logGuid),
						new SqlParameter("@User_Guid", userGuid),
						new SqlParameter("@ProcessingMS", timeTaken),
						new SqlParameter("@Result", actionResult),
						new SqlParameter("@EncryptedChecksum", encryptedChecksum),
						new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
                    });
		}

        public override object GetTransactionLog(string connectionString, Guid businessUnitGuid)
		{
			// Pairs with SaveTransactionLog, which writes a byte array under the same business
			// unit GUID. No conversion back to byte[] is done here; the caller casts the object.
			return SqlHelper.ExecuteScalar(connectionString, "spLog_GetTransactionLog",
				new[]
                    {
                        new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
                    });
		}

		/// <summary>
		/// Reads action log rows for one business unit from startDateUTC. As the name says, the
		/// date should already be UTC; it is sent without conversion.
		/// </summary>
		public override DbDataReader GetActionLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid)
		{
			var reader = SqlHelper.ExecuteReader(connectionString, "spLog_GetActionLog",
				new[]
                    {
                        new SqlParameter("@StartDateUTC", startDateUTC), 
                        new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
                    });
			return reader;
		}

		/// <summary>
		/// Stores the whole transaction log as a single byte array for the business unit.
		/// </summary>
		public override void SaveTransactionLog(string connectionString, Guid businessUnitGuid, byte[] transactionLog)
		{
			SqlHelper.ExecuteNonQuery(connectionString, "spLog_SaveTransactionLog",
				new[]
                    {
                        new SqlParameter("@BusinessUnitGuid", businessUnitGuid), 
                        new SqlParameter("@TransactionLog", transactionLog)
                    });
		}

		/// <summary>
		/// Has the same shape and parameters as GetActionLog, but reads the submission log
		/// procedure.
		/// </summary>
		public override DbDataReader GetSubmissionLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid)
		{
			var reader = SqlHelper.ExecuteReader(connectionString, "spLog_GetSubmissionLog",
				new[]
                    {
                        new SqlParameter("@StartDateUTC", startDateUTC), 
                        new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
                    });
			return reader;
		}

		/// <summary>
		/// Has the same shape and parameters as GetActionLog, but reads the document log procedure.
		/// </summary>
		public override DbDataReader GetDocumentLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid)
		{
			var reader = SqlHelper.ExecuteReader(connectionString, "spLog_GetDocumentLog", 
				new[]
                    {
                        new SqlParameter("@StartDateUTC", startDateUTC), 
                        new SqlParameter("@BusinessUnitGuid", businessUnitGuid)
                    });
			return reader;
		}

        /// <summary>
        /// The escalation counterpart of InsertActionLog. It keys the entry by escalation type and
        /// current state instead of action and user, and it adds projectGuid.
        /// </summary>
        public override void InsertEscalationLog(string connectionString, Guid escalationTypeId, Guid currentStateGuid,
            double timeTaken, byte[] encryptedChecksum, Guid businessUnitGuid, Guid projectGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spLog_InsertEscalationLog",
                new[]
                        {
                            new SqlParameter("@EscalationTypeId", escalationTypeId), 
                            new SqlParameter("@CurrentStateGuid", currentStateGuid),
                            new SqlParameter("@ProcessingMS", timeTaken),
                            new SqlParameter("@EncryptedChecksum", encryptedChecksum),
                            new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                            new SqlParameter("@ProjectGuid", projectGuid),
                        });
        }

        /// <summary>
        /// Reads escalation log entries with the same date and business unit filter as the other
        /// log readers.
        /// </summary>
        public override DbDataReader GetEscalationLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid)
        {
            var reader = SqlHelper.ExecuteReader(connectionString, "spLog_GetEscalationLog",
                new[]
                    {
                        new SqlParameter("@StartDateUTC", startDateUTC),
                        new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                    });
            return reader;
        }

	    /// <summary>
	    /// Records an email send: its type string, an id, the number of addressees and a checksum
	    /// computed by the caller, scoped to a business unit and project.
	    /// </summary>
	    public override void InsertEmailLog(string connectionString, string emailType, Guid id, int numAddressees, byte[] encryptedChecksum,
            Guid businessUnitGuid, Guid projectGuid)
	    {
            SqlHelper.ExecuteNonQuery(connectionString, "spLog_InsertEmailLog",
                new[]
                        {
                            new SqlParameter("@EmailType", emailType),
                            new SqlParameter("@Id", id),
                            new SqlParameter("@NumAddressees", numAddressees),
                            new SqlParameter("@EncryptedChecksum", encryptedChecksum),
                            new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                            new SqlParameter("@ProjectGuid", projectGuid),
                        });
	    }

        /// <summary>
        /// The email counterpart of the other log readers. The reader is returned open.
        /// </summary>
        public override DbDataReader GetEmailLog(string connectionString, DateTime startDateUTC, Guid businessUnitGuid)
	    {
	        var reader = SqlHelper.ExecuteReader(connectionString, "spLog_GetEmailLog",
	            new[]
	                {
                        new SqlParameter("@StartDateUTC", startDateUTC), 
	                    new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
	                });
	        return reader;
	    }

	    /// <summary>
	    /// Runs a multi-batch SQL script on its own connection, without SqlHelper. It returns the
	    /// text of every error not on the ignore list, or an empty string.
	    /// </summary>
	    public override string ExecuteSQLScript(string connectionString, string script)
	    {
	        // Errors collect in this string, so a failed batch is reported through the return
	        // value instead of being thrown.
	        string err = string.Empty;
            // Splits the script into batches on lines that hold only "GO", ignoring case and
            // surrounding spaces or tabs, with CRLF or bare LF line endings.
            string[] scriptSplit = System.Text.RegularExpressions.Regex.Split(script, @"^[ \t]*GO[ \t]*\r?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Multiline);
            // The split above handles both upper and lower case. For example, "CREATE TABLE
            // T(...)\r\nGO\r\nINSERT ..." gives two batches and drops the GO line itself. A line
            // such as "GO 5" is not treated as a separator.
            SqlConnection sqlconn = new SqlConnection(connectionString);
            SqlCommand sqlcomm = new SqlCommand();
            // One connection and one command serve every batch. Session settings made by an
            // earlier batch, such as SET options, therefore stay in effect for later ones.
            sqlcomm.Connection = sqlconn;
            // The timeout applies to each ExecuteNonQuery call, so every batch gets up to 7200
            // seconds on its own, not the script as a whole.
            sqlcomm.CommandTimeout = 7200; //2 hours
            // Text, because each batch is raw T-SQL rather than a procedure name.
            sqlcomm.CommandType = System.Data.CommandType.Text;
            // The connection is opened once before the loop. A failure here is outside the try
            // below and propagates to the caller.
            sqlconn.Open();

            foreach (string sqlexec in scriptSplit)
            {
                // Skips pieces that are empty or only whitespace. The split produces these between
                // consecutive GO lines and after a final GO.
                if (!string.IsNullOrEmpty(sqlexec.Trim()))
                {
                    // The untrimmed piece is sent, so any leading line break left by the split
                    // stays at the start of the batch text.
                    sqlcomm.CommandText = sqlexec;
                    // A failing batch does not stop the loop. The error is caught, perhaps
                    // recorded, and the next batch runs.
                    try
                    {
                        sqlcomm.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        // The full exception text, message plus stack trace, is uppercased and
                        // searched for each phrase; if any one appears, the error is dropped. For
                        // example, text containing "There is already an object named 'T'" is
                        // ignored, while a syntax error matches none and is recorded.
                        if (ex.ToString().ToUpper().IndexOf("ALREADY EXISTS") == -1 &&
                            ex.ToString().ToUpper().IndexOf("DUPLICATE VALUES IN THE INDEX") == -1 &&
                            ex.ToString().ToUpper().IndexOf("THERE IS ALREADY AN OBJECT NAMED") == -1 &&
                            ex.ToString().ToUpper().IndexOf("COLUMN NAMES IN EACH TABLE MUST BE UNIQUE") == -1 &&
                            ex.ToString().ToUpper().IndexOf("SETUSER PERMISSION DENIED") == -1 &&
                            ex.ToString().ToUpper().IndexOf("IS NOT A CONSTRAINT") == -1 &&
                            ex.ToString().ToUpper().IndexOf("THERE IS ALREADY AN INDEX ON TABLE") == -1 &&
                            ex.ToString().ToUpper().IndexOf("CANNOT DROP THE INDEX") == -1 &&
                            ex.ToString().ToUpper().IndexOf("CANNOT DROP THE PROCEDURE") == -1 &&
                            ex.ToString().ToUpper().IndexOf("CANNOT CREATE MORE THAN ONE CLUSTERED INDEX ON TABLE") == -1 &&
                            ex.ToString().ToUpper().IndexOf("ALREADY HAS A PRIMARY KEY DEFINED ON IT") == -1 &&
                            ex.ToString().ToUpper().IndexOf("THERE IS NO FIELD NAMED") == -1 &&
                            ex.ToString().ToUpper().IndexOf("CANNOT USE A CONTAINS OR FREETEXT PREDICATE") == -1)
                        {
                            // Each recorded error is followed by the batch that caused it and a
                            // blank line, so the result reads as error, batch, error, batch.
                            err += ex.ToString() + "\r\n" + sqlexec + "\r\n\r\n";
                        }
                    }
                }
            }
            // Exceptions from ExecuteNonQuery are all caught above, so the loop normally finishes
            // and reaches this close.
            sqlconn.Close();

            // An empty result means every non-blank batch either succeeded or failed only with an
            // ignored error.
            return err;
	    }
	}
}
