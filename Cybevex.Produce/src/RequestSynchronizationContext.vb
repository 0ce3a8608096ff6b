Imports System.Threading
Imports System.Web

''' <summary>
''' The request's synchronization context where the runtime sets none (Mono's System.Web has no
''' AspNetSynchronizationContext): a continuation after an Await runs on a pool thread that carries
''' this request as HttpContext.Current, so an action goes on with its request (views, session, user).
''' Nothing waits for the request's own thread, so blocking on a task (sync over async) cannot deadlock.
''' </summary>
Public NotInheritable Class RequestSynchronizationContext
    Inherits SynchronizationContext

    Private ReadOnly m_Context As HttpContext

    Public Sub New(context As HttpContext)
        m_Context = context
    End Sub

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        ThreadPool.QueueUserWorkItem(Sub(s) Run(d, s), state)
    End Sub

    Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
        Run(d, state)
    End Sub

    Public Overrides Function CreateCopy() As SynchronizationContext
        Return New RequestSynchronizationContext(m_Context)
    End Function

    Private Sub Run(d As SendOrPostCallback, state As Object)
        Dim previousContext = HttpContext.Current
        Dim previousSynchronizationContext = SynchronizationContext.Current
        HttpContext.Current = m_Context
        SynchronizationContext.SetSynchronizationContext(Me)
        Try
            d(state)
        Finally
            SynchronizationContext.SetSynchronizationContext(previousSynchronizationContext)
            HttpContext.Current = previousContext
        End Try
    End Sub
End Class
