/*
 * Runs queued jobs. ProcessQueuedJobAsync gets the owner, the tenant key and the answer XML in one
 * of two ways: from an existing queued job's project log, or from a job definition. A definition
 * with a watch folder turns each file into its own project log and newly queued job. Any other job
 * loads a WizardSession and passes it to ProcessJobViaWizardAsync. That method starts the job,
 * optionally saves the answer file, runs generation, tidies comments, writes the project log, sets
 * the final job status and completes the log, calling StoreWizard to persist the serialized
 * session when asked.
 */
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.Generation;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Claims;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;

namespace Cybevex.Worker
{
    /// <summary>
    /// Has no fields, so each method works only on its arguments and on the static controllers it
    /// calls.
    /// </summary>
    public class Worker
    {
        /// <summary>
        /// A null jobDefinition means the job already has a project log whose answer file is the
        /// input. A non-null definition supplies the owner and the XML directly and gets a fresh
        /// project log under logGuid.
        /// </summary>
        public async Task ProcessQueuedJobAsync(Guid jobId, JobDefinition jobDefinition)
        {
            // Used only for definition jobs; for an existing job the log is job.LogGuid.
            var logGuid = Guid.NewGuid();
            // Fetched in both branches; for a definition job its LogGuid is replaced with logGuid
            // below.
            var job = JobController.GetQueuedJob(jobId);

            Guid userGuid;
            string answerXml;

            // Get UserGuid and answerXml header data from project log or job definition
            byte[] tenantKey;
            if (jobDefinition == null)
            {
                userGuid = job.UserGuid;
                // The tenant key comes from the business unit of the job's user and is needed to
                // read the project log.
                tenantKey = BusinessUnitController.GetTenantKey(BusinessUnitController.GetBusinessUnitForUser(userGuid));
                var projectLog = ProjectLogController.GetProjectLog(job.LogGuid, tenantKey);
                answerXml = projectLog.AnswerFile;
            }
            else
            {
                userGuid = jobDefinition.OwnerGuid;
                answerXml = jobDefinition.DefinitionXml;
                // Resolved here as well because loading the wizard session below needs it.
                tenantKey = BusinessUnitController.GetTenantKey(BusinessUnitController.GetBusinessUnitForUser(userGuid));
            }

            // Read from the answer XML in both cases; for a watch folder it becomes the project
            // group of every per-file log and job.
            var projectGroupGuid = AnswerFileController.GetIdFromAnswerFile(answerXml);

            if (jobDefinition != null)
            {
                // Create the project log for the job definition task
                var projectLog = new ProjectLog();
                projectLog.LogGuid = logGuid;
                projectLog.StartTimeUtc = DateTime.UtcNow;
                projectLog.ProjectGroupGuid = projectGroupGuid;
                projectLog.UserGuid = userGuid;
                // Inserted before the job row points at it, so the later Complete(logGuid, ...)
                // calls have a log to close.
                await ProjectLogController.InsertAsync(projectLog, false);

                //set job's projectLogGuid
                job.LogGuid = logGuid;
                // Persisting the new LogGuid makes the generation branch below, which uses
                // job.LogGuid, write to this fresh log.
                JobController.UpdateQueuedJob(job);
            }

            // Watch-folder definitions only enqueue work: each file becomes its own queued job,
            // and this job completes once the folder has been walked.
            if (jobDefinition != null && !String.IsNullOrEmpty(jobDefinition.WatchFolder))
            {
                string[] files = Array.Empty<string>();

                // Set to Started before listing, so a folder error can move the job straight to
                // Failed.
                JobController.UpdateStatus(jobId, JobStatus.Started);
                try
                {
                    // The single-argument Directory.GetFiles lists only top-level files, not
                    // subfolders.
                    files = Directory.GetFiles(jobDefinition.WatchFolder);
                }
                catch (Exception ex)
                {
                    var messages = new List<Message>();
                    messages.Add(new Message(ex.ToString(), MessageLevel.Error));
                    JobController.UpdateStatus(jobId, JobStatus.Failed);
                    ProjectLogController.Complete(logGuid, messages, false, false);
                    return;
                }

                foreach (var currentFile in files)
                {
                    // Files ending in appsettings.json or .config are skipped, so they are neither
                    // queued nor deleted.
                    if (!currentFile.EndsWith("appsettings.json", StringComparison.OrdinalIgnoreCase) &&
                        !currentFile.EndsWith(".config", StringComparison.OrdinalIgnoreCase))
                    {
                        var dataLog = new ProjectLog();
                        dataLog.LogGuid = Guid.NewGuid();
                        dataLog.StartTimeUtc = DateTime.UtcNow;
                        dataLog.ProjectGroupGuid = projectGroupGuid;
                        dataLog.UserGuid = userGuid;
                        // An empty DataSourceGuid means each file is a whole answer file;
                        // otherwise the file's text is data for that one data source and is
                        // wrapped into an answer file.
                        if (jobDefinition.DataSourceGuid == Guid.Empty)
                        {
                            //data file is an answer file
                            bool isXml = true;

                            try 
                            {
                                XmlDocument doc = new XmlDocument();
                                // Loading through XmlDocument checks the file is well-formed XML;
                                // OuterXml then stores the re-serialized document rather than the
                                // raw file text.
                                doc.Load(currentFile);
                                dataLog.AnswerFile = doc.OuterXml;
                            }
                            catch
                            {
                                // Any load error, including an I/O error, is treated as invalid
                                // XML.
                                isXml = false;
                            }

                            // An unreadable answer file still gets its own log and a Failed job,
                            // so the failure is visible per file. The file is then deleted so it
                            // is not picked up again.
                            if (!isXml)
                            {
                                var xmlFailMessages = new List<Message>();
                                xmlFailMessages.Add(new Message("Watch file invalid answer file xml: " + currentFile, MessageLevel.Error));
                                await ProjectLogController.InsertAsync(dataLog, false);
                                ProjectLogController.Complete(dataLog.LogGuid, xmlFailMessages, false, false);

                                var logJobId = Guid.NewGuid();
                                // The job row is created directly in Failed rather than Queued,
                                // linked to the failed file's log.
                                JobController.Queue(logJobId, userGuid, projectGroupGuid, dataLog.LogGuid, JobStatus.Failed);
                                JobController.UpdateStatus(logJobId, JobStatus.Failed);

                                File.Delete(currentFile);
                                continue;
                            }
                        }
                        else
                        {
                            // Example: with DataSourceGuid G and a file whose text is T, the
                            // dictionary is { G: T }, and GetProvidedDataAnswerFile builds the
                            // answer XML from it for this user and project group.
                            var dataDictionary = new Dictionary<Guid, string> { { jobDefinition.DataSourceGuid, File.ReadAllText(currentFile) } };
                            dataLog.AnswerFile = AnswerFileController.GetProvidedDataAnswerFile(userGuid, projectGroupGuid, dataDictionary);
                        }

                        await ProjectLogController.InsertAsync(dataLog, false);

                        // Each file's job gets a new id, starts as Queued and is linked to that
                        // file's dataLog.
                        JobController.Queue(Guid.NewGuid(), userGuid, projectGroupGuid, dataLog.LogGuid, JobStatus.Queued);
                        // Deleted only after its log and job exist; an exception earlier in this
                        // iteration leaves the file in the folder and ends the method.
                        File.Delete(currentFile);
                    }
                }

                // Completion means the folder was walked; each file's outcome is tracked under its
                // own log and job.
                JobController.UpdateStatus(jobId, JobStatus.Completed);
                ProjectLogController.Complete(logGuid, null, false, false);
            }
            else
            {
                // Culture changes made inside this task stay within it and don't alter the
                // caller's culture.
                await Task.Run(async() =>
                {
                    var user = UserController.GetUser(userGuid);

                    // With both flags on, ProcessJobViaWizardAsync writes the answer XML to the
                    // project log and runs the Finish-stage and run-for-all actions.
                    var options = new GenerationOptions { LogGeneration = true, RunProviders = true };

                    //run as user
                    WizardSession completedWizard;
                    try
                    {
                        if (user != null)
                        {
                            // Each of language and culture is applied only when the lookup returns
                            // a non-empty name.
                            var language = LocalisationHelper.GetLanguage(user.Language, user.BusinessUnitGuid);
                            var culture = LocalisationHelper.GetCulture(user.Culture, user.BusinessUnitGuid);
                            if (!string.IsNullOrEmpty(language))
                            {
                                // The false argument makes CultureInfo ignore user overrides from
                                // the machine's regional settings.
                                CultureInfo.CurrentUICulture = new CultureInfo(language, false);
                            }
                            if (!string.IsNullOrEmpty(culture))
                            {
                                CultureInfo.CurrentCulture = new CultureInfo(culture, false);
                            }
                        }

                        // If user is null, reading user.UserGuid throws. The catch below then
                        // marks the job Failed.
                        completedWizard = new WizardSession(new WizardLoadProperties
                        { UserGuid = user.UserGuid, UserId = user.UserId, AnswerFiles = new List<string> { answerXml }, BusinessUnitGuid = user.BusinessUnitGuid, ProjectGroupGuid = projectGroupGuid, TenantKey = tenantKey,
                            PublishedBy = DateTime.MaxValue, Troubleshooting = ProjectGroupController.TroubleshootingMode(projectGroupGuid, user.BusinessUnitGuid) });
                        // Advances the workflow from the loaded answers; any exception from
                        // loading or from this step lands in the catch below.
                        completedWizard.Workflow.AutoSelectNextState(completedWizard);
                    }
                    catch
                    {
                        JobController.UpdateStatus(jobId, JobStatus.Failed);
                        // Closes job.LogGuid, the log this branch works on.
                        ProjectLogController.Complete(job.LogGuid, null, false, false);

                        //We can't propagate the exception back up as the original thread no longer exists!
                        return;
                    }

                    // Models that enforce validation are validated here, before generation;
                    // ProcessJobViaWizardAsync validates the others only after a complete
                    // generation.
                    if (completedWizard.WizardModel.EnforceValidation)
                    {
                        completedWizard.Validate();
                    }

                    // isQueued true makes the callee return without work if the job is no longer
                    // Queued; serializeWizard false means no session snapshot is stored.
                    await ProcessJobViaWizardAsync(job.LogGuid, jobId, completedWizard, options, GenerationType.Completion, true, false, null, completedWizard.Messages);
                    // The fourth argument is true when the model has a workflow whose next state
                    // is not Finish; the run id ties the log to this session run.
                    ProjectLogController.Complete(job.LogGuid, completedWizard.Messages, false, completedWizard.Workflow.WorkflowModel.HasWorkflow && !completedWizard.Workflow.IsNextStateFinish(), null, null, completedWizard.Variables.RunId);
                });
            }
        }

        /// <summary>
        /// Overload with no location: both coordinates are null, so saved answer files and log
        /// updates carry no latitude or longitude.
        /// </summary>
        public Task ProcessJobViaWizardAsync(Guid logGuid, Guid jobGuid, WizardSession completedWizard, GenerationOptions options,
            GenerationType genType, bool isQueued, bool serializeWizard, List<QAWizard.Action> actions, List<Message> messages)
        {
            var entryLocation = ((decimal?)null, (decimal?)null);
            return ProcessJobViaWizardAsync(logGuid, jobGuid, completedWizard, options, genType, isQueued, serializeWizard, entryLocation, actions, messages);
        }

        /// <summary>
        /// location holds latitude then longitude. Steps run in a fixed order: start the job, save
        /// the answer file, generate, tidy comments, write the project log, set the final status,
        /// complete the log.
        /// </summary>
        public async Task ProcessJobViaWizardAsync(Guid logGuid, Guid jobGuid, WizardSession completedWizard, GenerationOptions options,
            GenerationType genType, bool isQueued, bool serializeWizard, (decimal?, decimal?) location, List<QAWizard.Action> actions, List<Message> messages)
        {
            if (isQueued)
            {
                var queuedJob = JobController.GetQueuedJob(jobGuid);

                // Any other status makes the method return without changing the status or
                // completing the log.
                if (queuedJob.Status != JobStatus.Queued)
                {
                    return;
                }

                JobController.UpdateStatus(jobGuid, JobStatus.Started);
            }
            else
            {
                // A job that was not queued has no job row yet, so one is created directly in
                // Started.
                JobController.Queue(jobGuid, completedWizard.UserGuid, completedWizard.ProjectGroupGuid, logGuid, JobStatus.Started);
            }

            // Used below to save the answer file, the task list states and the project logs.
            var tenantKey = BusinessUnitController.GetTenantKey(completedWizard.BusinessUnitGuid);

            ProcessResults processResults = null;
            bool finished = false;
            XDocument answerFileToSave = null;
            bool hasCommentsOrNewMarkers = false;

            // Answerfile and ListExport runs skip action creation and answer-file saving, and
            // later end as Completed without validation or providers.
            if (genType != GenerationType.Answerfile && genType != GenerationType.ListExport)
            {
                completedWizard.CreateActions();

                //Check if answerfile has comments or newmarkers so we will process them
                hasCommentsOrNewMarkers = completedWizard.Questions.Any(question => question.HasComments);

                //Save answer file
                //Must be before Processing otherwise the document stamped with the answer file guid is not saved with the document.
                if (completedWizard.IsSavingAnswerFile)
                {
                    answerFileToSave = completedWizard.WizardToXml(AnswerFileFormat.Full);
                    // XDocument's copy constructor makes a deep clone, so stripping comments from
                    // the saved copy leaves answerFileToSave intact for logging and the later
                    // purge.
                    var answerFile = new XDocument(answerFileToSave);
                    if (hasCommentsOrNewMarkers)
                    {
                        XmlHelper.PurgeNonArchivedComments(answerFile);
                        XmlHelper.RemoveDeletedCommentsAndNewMarkers(answerFile);
                        XmlHelper.RemoveAllCommentsLastViewedInAnswerFile(answerFile);
                    }
                    // A present, non-blank Timestamp claim is parsed with the invariant culture as
                    // the previous login time; a malformed value makes DateTime.Parse throw
                    // FormatException.
                    var loginClaim = ClaimsPrincipal.Current.FindFirst("Timestamp");
                    DateTime? previousLogin = null;
                    if (!string.IsNullOrWhiteSpace(loginClaim?.Value))
                    {
                        previousLogin = DateTime.Parse(loginClaim.Value, CultureInfo.InvariantCulture);
                    }

                    // The entity gets a new guid, which is copied back into the session after the
                    // update so generation can use it.
                    var answerFileEntity = new AnswerFile()
                    {
                        AnswerString = answerFile.ToString(SaveOptions.DisableFormatting),
                        Description = completedWizard.SaveAnswerFileName,
                        AnswerFileId = 0,
                        AnswerFileGuid = Guid.NewGuid(),
                        RunDateUtc = DateTime.UtcNow,
                        ProjectGroupGuid = completedWizard.ProjectGroupGuid,
                        UserGuid = completedWizard.UserGuid,
                        FirstLaunchTimeUtc = completedWizard.FirstLaunchTimeUtc,
                        RunID = completedWizard.Variables.RunId,
                        LoginTimeUtc = previousLogin,
                        Latitude = location.Item1,
                        Longitude = location.Item2
                    };

                    AnswerFileController.Update(answerFileEntity, tenantKey);
                    completedWizard.AnswerFileGuid = answerFileEntity.AnswerFileGuid;
                }
            }

            // When logging is on or there are no options, answerFileToSave is needed for the
            // project-log update; it is built here if no answer file was saved.
            if (options == null || options.LogGeneration)
            {
                if (answerFileToSave == null)
                {
                    answerFileToSave = completedWizard.WizardToXml(AnswerFileFormat.Full);
                }
            }

            // Starts from the default display names and overrides any document id for which the
            // user entered a name.
            var docDisplayNames = completedWizard.DocumentDisplayNames(true);
            if (completedWizard.DocumentUserEnteredNames != null)
            {
                foreach (var documentId in completedWizard.DocumentUserEnteredNames.Keys)
                {
                    docDisplayNames[documentId] = completedWizard.DocumentUserEnteredNames[documentId];
                }
            }

            // finished is passed to Complete: without a workflow it is always true; with one, it
            // can be true only at the start state.
            if (completedWizard.Workflow.WorkflowModel.HasWorkflow)
            {
                if (completedWizard.Workflow.CurrentState != null &&
                    completedWizard.Workflow.CurrentState.Id == StartWorkflowState.FixedId)
                {
                    var tlsService = new TaskListStateService();
                    // Self-joins all task list states on TaskListId and filters to the current
                    // state. Example: a task list holding only the current state yields 1 row, so
                    // finished is true; two states in that list yield 2, so it is false.
                    finished = (from tl in tlsService.All()
                                join tls in tlsService.All() on tl.TaskListId equals tls.TaskListId
                                where tls.TaskListStateId == completedWizard.Workflow.TaskListStateGuid
                                select tl).Count() <= 1;
                }
            }
            else
            {
                finished = true;
            }

            try
            {
                // On an exception, an error message is added to the session and logged, and
                // processResults stays null. The comment purges are then skipped, but validation,
                // providers and the HasSevereError status check still run.
                processResults = await GenerationStrategy.ProcessAsync(completedWizard, genType, docDisplayNames, jobGuid, options, actions);
            }
            catch (Exception ex)
            {
                var msg = "Document Generation Error: jobGuid " + jobGuid.ToString() + " ";
                completedWizard.AddMessage(new Message(msg + ex.Message, MessageLevel.Error));
                EventLogController.LogException(msg, ex);
            }

            // Comment cleanup runs only after a complete generation of a document run whose
            // answers had comments.
            if (((genType != GenerationType.Answerfile && genType != GenerationType.ListExport) && hasCommentsOrNewMarkers) &&
                (processResults != null && processResults.IsComplete))
            {
                XmlHelper.RemoveDeletedCommentsAndNewMarkers(answerFileToSave);
                if (completedWizard.EnableCommentsPurge && completedWizard.Workflow.TaskListStateGuid != Guid.Empty)
                {
                    // The cid attributes of the ct elements that remain after deleted ones are
                    // removed (null where absent) form the list passed to both purges below.
                    IEnumerable<XElement> tgs = answerFileToSave.Descendants("ct");
                    List<XAttribute> RemainingComments = tgs.Select(c => c.Attribute("cid")).ToList();
                    // The current task list's states are purged and saved back only when the
                    // business unit keeps workflow history.
                    if (GlobalOptionsController.GetKeepWorkflowHistory(completedWizard.BusinessUnitGuid, false))
                    {
                        //purge the comments recursilly from the answerfile back into from the time the questions are answered, if there are any remaining comments after submission

                        var tlsService = new TaskListStateService();
                        var currentTls = tlsService.GetTaskListStateNoXml(completedWizard.Workflow.TaskListStateGuid);
                        var taskLists = tlsService.GetTaskStateList(currentTls.TaskListId, tenantKey);

                        AnswerFileController.PurgeNonArchivedCommentsInActionList(taskLists, RemainingComments);

                        foreach (var tl in taskLists)
                        {
                            tlsService.SaveTaskListState(tl, tenantKey);
                        }
                    }

                    // Each project log with this run id is reparsed, purged against the remaining
                    // ids, and written back with its own last page and action list state.
                    var projectlogs = ProjectLogController.GetProjectLogs(completedWizard.Variables.RunId, tenantKey);
                    foreach (var projectlog in projectlogs)
                    {
                        var projectlogXml = XDocument.Parse(projectlog.AnswerFile);
                        XmlHelper.PurgeNonArchivedComments(projectlogXml, false, RemainingComments);
                        await ProjectLogController.UpdateAsync(projectlog.LogGuid, projectlogXml, projectlog.LastPageGuid, projectlog.ActionListStateId, tenantKey, location.Item1, location.Item2);
                    }
                }
            }

            if (options == null || options.LogGeneration)
            {
                //purge the comments from the answerfile back into project log, if there are any remaining after submission

                if ((genType != GenerationType.Answerfile && genType != GenerationType.ListExport) && hasCommentsOrNewMarkers && (processResults != null && processResults.IsComplete) &&
                    completedWizard.EnableCommentsPurge)
                {
                    // Here the logged XML is purged with no id list, whereas the earlier purges
                    // were given RemainingComments.
                    XmlHelper.PurgeNonArchivedComments(answerFileToSave, false, null);
                }
                // Records Guid.Empty as the last page and the workflow's current task list state
                // for this log.
                await ProjectLogController.UpdateAsync(logGuid, answerFileToSave, Guid.Empty, completedWizard.Workflow.TaskListStateGuid, tenantKey, location.Item1, location.Item2);
            }

            // These runs store the session when asked and end as Completed, returning before the
            // log is completed and before the page-transition record.
            if (genType == GenerationType.Answerfile || genType == GenerationType.ListExport)
            {
                StoreWizard(serializeWizard, jobGuid, completedWizard);
                JobController.UpdateStatus(jobGuid, JobStatus.Completed);
                return;
            }
            else
            {
                // An incomplete result pauses the job with its session stored; validation and
                // providers are not run.
                if (processResults != null && !processResults.IsComplete)
                {
                    StoreWizard(serializeWizard, jobGuid, completedWizard);
                    JobController.UpdateStatus(jobGuid, JobStatus.Paused);
                }
                else
                {
                    // Models that enforce validation are validated before this call, as
                    // ProcessQueuedJobAsync does, so they are not validated again here.
                    if (!completedWizard.WizardModel.EnforceValidation)
                    {
                        completedWizard.Validate();
                    }

                    if (options == null || options.RunProviders)
                    {
                        // Finish-stage actions run before the run-for-all actions, and both run
                        // before the severe-error check, so errors they add affect the status.
                        await ActionRunner.ExecuteStageAsync(SubmissionStage.Finish, jobGuid, completedWizard);

                        await ActionRunner.ExecuteRunForAllAsync(jobGuid, completedWizard);
                    }

                    // Status is Failed when the session has a severe error after validation and
                    // providers have run; otherwise it is Completed.
                    JobStatus status = completedWizard.HasSevereError() ? JobStatus.Failed : JobStatus.Completed;
                    // Stored before the status is written: if the store fails, StoreWizard marks
                    // the job Failed and throws, so this update and the log completion are not
                    // reached.
                    StoreWizard(serializeWizard, jobGuid, completedWizard);
                    JobController.UpdateStatus(jobGuid, status);
                }
            }

            // Reached for both paused and finished document runs; finished comes from the workflow
            // check above.
            ProjectLogController.Complete(logGuid, messages, finished, completedWizard.Workflow.WorkflowModel.HasWorkflow && !completedWizard.Workflow.IsNextStateFinish(), location.Item1, location.Item2, completedWizard.Variables.RunId);
            if (completedWizard.LogPageTransition)
            {
                // Records a submit interaction at the current UTC time when the session logs page
                // transitions.
                ProjectLogController.InsertInteractionSubmit(logGuid, DateTime.UtcNow);
            }
        }

        /// <summary>
        /// Does nothing when serializeWizard is false. Otherwise the whole session graph goes
        /// through BinaryFormatter, so every type reachable from the session must be serializable
        /// for the store to succeed.
        /// </summary>
        public void StoreWizard(bool serializeWizard, Guid jobGuid, WizardSession completedWizard)
        {
            if (serializeWizard)
            {
                // Up to 10 attempts; an exception while serializing or storing is retried after a
                // 10 ms pause. Setting x to 10 after a successful store ends the loop. If all 10
                // attempts fail, the job is marked Failed and the last error reaches the caller.
                for (int x = 0; x < 10; x++)
                {
                    try
                    {
                        var bf = new BinaryFormatter();

                        using (var ms = new MemoryStream())
                        {
                            bf.Serialize(ms, completedWizard);
                            // Stored under the job guid; each retry serializes again into a fresh
                            // stream.
                            ProjectController.StoreWizard(jobGuid, ms.ToArray());
                        }
                        x = 10;
                    }
                    catch (Exception)
                    {
                        // Possible deadlock from constraint violation when storing the workflow
                        // Retry
                        if (x == 9)
                        {
                            JobController.UpdateStatus(jobGuid, JobStatus.Failed);
                            throw;
                        }
                        // Blocks the calling thread; the nine possible waits add up to about 90
                        // ms.
                        Thread.Sleep(10);
                    }
                }
            }
        }
    }
}
