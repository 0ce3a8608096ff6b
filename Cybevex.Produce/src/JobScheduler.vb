Imports System.Threading
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports Cybevex.QAWizard

''' <summary>
''' Runs what falls due, once a minute from Application_Start: the due job definitions (each is queued and its next
''' run moved on), the queued jobs (through the worker) and the due workflow escalations (through their extensions).
''' A failing item is logged and does not stop the others.
''' </summary>
Public Class JobScheduler
    Private Shared m_Timer As Timer
    Private Shared m_Running As Integer

    Public Shared Sub Start()
        m_Timer = New Timer(AddressOf Tick, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
    End Sub

    Private Shared Sub Tick(state As Object)
        ' A tick that comes while the last one still runs does nothing.
        If Interlocked.Exchange(m_Running, 1) = 1 Then Return
        Try
            RunDueAsync().Wait()
        Catch ex As Exception
            EventLogController.LogException("Scheduler error: ", ex)
        Finally
            m_Running = 0
        End Try
    End Sub

    Public Shared Async Function RunDueAsync() As Task
        For Each definition In JobController.GetJobsDue(DateTime.UtcNow)
            QueueDueJob(definition)
        Next

        For Each job In JobController.GetQueuedToProcess()
            Await RunQueuedJobAsync(job)
        Next

        ' Each due escalation is read again at its turn and run and saved through a service (data context) of its own, so
        ' that its save carries only its own change (its time) and a failed save stays with it.
        Dim now = DateTime.UtcNow
        For Each id In New WorkflowEscalationService().All().Where(Function(e) e.EscalateOnUtc.HasValue AndAlso e.EscalateOnUtc.Value <= now).Select(Function(e) e.WorkflowEscalationId).ToList()
            Dim service As New WorkflowEscalationService()
            Dim escalation = service.All().FirstOrDefault(Function(e) e.WorkflowEscalationId = id)
            If escalation IsNot Nothing Then Await RunEscalationAsync(escalation, service)
        Next
    End Function

    ''' <summary>
    ''' Moves the definition's next run on to its recurrence pattern's next date (none when it has no pattern or the
    ''' pattern has ended), then queues a job for it; the queued-job step runs that job.
    ''' </summary>
    Public Shared Sub QueueDueJob(definition As JobDefinition)
        Try
            Dim patterns = RecurrencePatternController.GetRecurrencePatterns(definition.JobDefinitionId)
            Dim nextRun = If(patterns.Count = 0, DateTime.MinValue, RecurrencePatternController.GetNextDate(patterns(0)))
            JobController.UpdateNextRun(definition.JobDefinitionId, DateTime.UtcNow, nextRun)
            JobController.Queue(definition.JobDefinitionId, definition.OwnerGuid, JobStatus.Queued)
        Catch ex As Exception
            EventLogController.LogException("Scheduled job error: jobDefinitionId " & definition.JobDefinitionId.ToString() & " ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a queued job through the worker: with its job definition, or with none for a data-file job that a
    ''' watch-folder job queued. A job that throws is logged and marked Failed.
    ''' </summary>
    Public Shared Async Function RunQueuedJobAsync(job As QueuedJob) As Task
        Try
            Dim definition As JobDefinition = Nothing
            If job.JobDefinitionGuid <> Guid.Empty Then definition = JobController.GetJobDefinition(job.JobDefinitionGuid)
            Await New Worker.Worker().ProcessQueuedJobAsync(job.JobId, definition)
        Catch ex As Exception
            EventLogController.LogException("Queued job error: jobGuid " & job.JobId.ToString() & " ", ex)
            JobController.UpdateStatus(job.JobId, JobStatus.Failed)
        End Try
    End Function

    ''' <summary>
    ''' Runs the escalation's extension for its task state, then moves it on to its recurrence pattern's next date,
    ''' or leaves it with no time (so it does not run again) when it does not recur or its pattern has ended; the service
    ''' is the one the escalation was read through, so its save writes only that time.
    ''' </summary>
    Public Shared Async Function RunEscalationAsync(escalation As WorkflowEscalation, service As WorkflowEscalationService) As Task
        Try
            Dim properties As New EscalationProperties(escalation.WorkflowEscalationId)
            Dim state = New TaskListStateService().GetTaskListStateNoXml(escalation.ActionListStateId)
            Dim taskList = New TaskListService().All().First(Function(t) t.TaskListId = state.TaskListId)
            properties.Context.CurrentStateGuid = escalation.ActionListStateId
            properties.Context.BusinessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(taskList.CreatorGuid)
            properties.Context.ProjectGuid = ProjectGroupController.GetProjectGroup(taskList.ProjectGroupGuid).ContentGuid
            Await ExtensionService.ExtensionService.RunEscalationAsync(escalation.EscalationTypeId, properties)
        Catch ex As Exception
            EventLogController.LogException("Escalation error: escalationId " & escalation.WorkflowEscalationId.ToString() & " ", ex)
        End Try

        Try
            Dim nextDate = DateTime.MinValue
            If escalation.RecurrenceId <> Guid.Empty Then
                Dim pattern = RecurrencePatternController.GetRecurrencePattern(escalation.RecurrenceId)
                If pattern.RecurrencePatternId <> Guid.Empty Then nextDate = RecurrencePatternController.GetNextDate(pattern)
            End If
            escalation.EscalateOnUtc = If(nextDate = DateTime.MinValue, CType(Nothing, DateTime?), nextDate)
            service.Save()
        Catch ex As Exception
            EventLogController.LogException("Escalation error: escalationId " & escalation.WorkflowEscalationId.ToString() & " ", ex)
        End Try
    End Function
End Class
