Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure.Interception
Imports System.Text
Imports System.Text.RegularExpressions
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
    Public Sub FormThatCannotBeStoredForItsProgressPageFailsItsJob()
        ' A value an action kept in the form session that cannot be serialized.
        Dim wizard = ProduceWebRoot.FormSession("TestForm.xtf")
        wizard.SessionPropertyBag("Result") = New Xml.XmlDocument()
        Dim job = Guid.NewGuid()

        Assert.Throws(Of Runtime.Serialization.SerializationException)(Sub() Call New Cybevex.Worker.Worker().StoreWizard(True, job, wizard))
        Assert.True(Received("spJob_UpdateStatus", job))
    End Sub

    <Fact>
    Public Sub DueEscalationsAreEachReadAndSavedOnTheirOwn()
        ' Three due escalations that do not recur, through the scheduler's tick: the first's run re-points its task
        ' state's escalations to a new state (as a reassignment does), the second's row is removed while it runs, the
        ' third is on the first's task state (as its e-mail escalation).
        Dim oldState = Guid.NewGuid(), newState = Guid.NewGuid(), goneState = Guid.NewGuid()
        Dim rows As New EscalationRows()
        Dim ids = {oldState, goneState, oldState}.Select(Function(state) CType(rows.Table.Rows.Add(Guid.NewGuid(), Guid.Empty, state, DateTime.UtcNow.AddMinutes(-1), Guid.NewGuid())(0), Guid)).ToArray()
        rows.OnRun(oldState) = Sub() Array.ForEach(rows.Table.Select(), Sub(r) If r(2).Equals(oldState) Then r(2) = newState)
        rows.OnRun(goneState) = Sub() rows.Table.Rows.Remove(rows.Table.Rows.Find(ids(1)))
        DbInterception.Add(rows)
        Try
            JobScheduler.RunDueAsync().Wait()
        Finally
            DbInterception.Remove(rows)
        End Try

        ' The third is run for the new state; each save carries only its own change (no time, so its one value is its
        ' id) and writes no state back; the second's save alone fails, once, and is logged.
        Assert.True(Received("FROM [dbo].[ActionListState]", newState))
        Assert.All(ids, Sub(id) Assert.Contains(rows.Updates, Function(values) values.SequenceEqual({CObj(id)})))
        Assert.Equal(1, rows.Updates.Where(Function(values) values.Contains(ids(1))).Count())
        Assert.True(Received("spAudit_UpdateSiteEvent", "Escalation error: escalationId " & ids(1).ToString(), "unexpected number of rows"))
        Assert.False(Received("spAudit_UpdateSiteEvent", "Escalation error: escalationId " & ids(0).ToString(), "unexpected number of rows"))
        Assert.False(Received("spAudit_UpdateSiteEvent", "Escalation error: escalationId " & ids(2).ToString(), "unexpected number of rows"))
    End Sub

    ''' <summary>Whether one call that reached the stand-in holds each text (as SqlClient sends it, UTF-16) and Guid.</summary>
    Private Shared Function Received(ParamArray values As Object()) As Boolean
        Dim parts = values.Select(Function(v) BitConverter.ToString(If(TypeOf v Is Guid, DirectCast(v, Guid).ToByteArray(), Encoding.Unicode.GetBytes(CStr(v)))))
        Return ProduceWebRoot.StandIn.Dump.ToString().Split({vbLf}, StringSplitOptions.None).Any(Function(line) line.StartsWith("<- type 0x03") AndAlso parts.All(Function(p) line.Contains(p)))
    End Function

    ''' <summary>
    ''' Workflow_Escalation rows for the data services, whose calls still reach the stand-in: a read gets the rows (those
    ''' of the escalation it names, if any), an update of a row that is here updates one row (the stand-in's answer, none,
    ''' stays for one that is not) and is kept in Updates, and the first read of a task state in OnRun runs its action.
    ''' </summary>
    Private Class EscalationRows
        Inherits DbCommandInterceptor

        Public ReadOnly Table As New DataTable()
        Public ReadOnly Updates As New List(Of Object())
        Public ReadOnly OnRun As New Dictionary(Of Guid, Action)

        Public Sub New()
            Table.Columns.Add("EscalationId", GetType(Guid))
            Table.Columns.Add("RecurrenceId", GetType(Guid))
            Table.Columns.Add("ActionListStateId", GetType(Guid))
            Table.Columns.Add("EscalateOnUtc", GetType(DateTime))
            Table.Columns.Add("EscalationTypeId", GetType(Guid))
            Table.PrimaryKey = {Table.Columns(0)}
        End Sub

        Public Overrides Sub ReaderExecuted(command As DbCommand, context As DbCommandInterceptionContext(Of DbDataReader))
            Dim guids = command.Parameters.Cast(Of DbParameter)().Select(Function(p) p.Value).OfType(Of Guid)().ToList()
            Dim text = command.CommandText
            If text.Contains("FROM [dbo].[ActionListState]") Then
                For Each state In guids.Where(Function(g) OnRun.ContainsKey(g)).ToList()
                    OnRun(state)()
                    OnRun.Remove(state)
                Next
            ElseIf text.Contains("FROM [dbo].[Workflow_Escalation]") Then
                Dim found = Table.Clone()
                For Each row In Table.Rows.Cast(Of DataRow)().Where(Function(r) guids.Count = 0 OrElse guids.Contains(CType(r(0), Guid)))
                    found.ImportRow(row)
                Next
                Dim columns = Regex.Matches(text.Substring(0, text.IndexOf("FROM")), "AS \[(\w+)\]").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
                context.Result.Dispose()
                context.Result = found.DefaultView.ToTable(False, columns).CreateDataReader()
            End If
        End Sub

        Public Overrides Sub NonQueryExecuted(command As DbCommand, context As DbCommandInterceptionContext(Of Integer))
            If Not command.CommandText.StartsWith("UPDATE [dbo].[Workflow_Escalation]") Then Return
            Dim values = command.Parameters.Cast(Of DbParameter)().Select(Function(p) p.Value).ToArray()
            Updates.Add(values)
            If Table.Rows.Cast(Of DataRow)().Any(Function(r) values.Contains(r(0))) Then context.Result = 1
        End Sub
    End Class
End Class
