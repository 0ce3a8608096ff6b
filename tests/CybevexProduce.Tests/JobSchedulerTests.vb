Imports System.Text
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports Cybevex.Produce

''' <summary>
''' The scheduler's three steps through the real controllers, worker and data services, with the data layer on the SQL
''' Server stand-in (an empty database) run in this process; the stand-in's packet dump shows which calls reached it.
''' </summary>
Public Class JobSchedulerTests
    Shared Sub New()
        ProduceWebRoot.UseServices()
    End Sub

    <Fact>
    Public Sub DueDefinitionHasItsNextRunMovedOnAndAJobQueued()
        Dim definition As New JobDefinition With {.JobDefinitionId = Guid.NewGuid(), .OwnerGuid = Guid.NewGuid()}

        JobScheduler.QueueDueJob(definition)

        Assert.True(Received("spJob_RecurrencePatternList", definition.JobDefinitionId))
        Assert.True(Received("spJob_UpdateNextRun", definition.JobDefinitionId))
        Assert.True(Received("spJob_LodgeJob", definition.JobDefinitionId, definition.OwnerGuid))
    End Sub

    <Fact>
    Public Sub QueuedDataFileJobGoesToTheWorkerAndItsFailureIsLoggedAndMarked()
        Dim job As New QueuedJob With {.JobId = Guid.NewGuid()}

        JobScheduler.RunQueuedJobAsync(job).Wait()

        ' The worker reads the job (the empty database has none, so it fails).
        Assert.True(Received("spJob_QueuedJobList", job.JobId))
        Assert.True(Received("spAudit_UpdateSiteEvent", "Queued job error: jobGuid " & job.JobId.ToString()))
        Assert.True(Received("spJob_UpdateStatus", job.JobId))
    End Sub

    <Fact>
    Public Sub DueEscalationIsRunForItsTaskStateAndLeftWithNoTime()
        Dim escalation As New WorkflowEscalation With {.WorkflowEscalationId = Guid.NewGuid(), .ActionListStateId = Guid.NewGuid(),
            .EscalateOnUtc = DateTime.UtcNow.AddMinutes(-1), .EscalationTypeId = Guid.NewGuid()}

        JobScheduler.RunEscalationAsync(escalation, New WorkflowEscalationService()).Wait()

        ' Its task state is looked up (the empty database has none, so the run fails and is logged) and, as it does
        ' not recur, it is saved with no time.
        Assert.True(Received("FROM [dbo].[ActionListState]", escalation.ActionListStateId))
        Assert.True(Received("spAudit_UpdateSiteEvent", "Escalation error: escalationId " & escalation.WorkflowEscalationId.ToString()))
        Assert.Null(escalation.EscalateOnUtc)
        Assert.True(Received("UPDATE [dbo].[Workflow_Escalation]", escalation.WorkflowEscalationId))
    End Sub

    ''' <summary>Whether one call that reached the stand-in holds each text (as SqlClient sends it, UTF-16) and Guid.</summary>
    Private Shared Function Received(ParamArray values As Object()) As Boolean
        Dim parts = values.Select(Function(v) BitConverter.ToString(If(TypeOf v Is Guid, DirectCast(v, Guid).ToByteArray(), Encoding.Unicode.GetBytes(CStr(v)))))
        Return ProduceWebRoot.StandIn.Dump.ToString().Split({vbLf}, StringSplitOptions.None).Any(Function(line) line.StartsWith("<- type 0x03") AndAlso parts.All(Function(p) line.Contains(p)))
    End Function
End Class
