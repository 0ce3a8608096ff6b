Imports System.Threading

Public Class AsyncHelper
    Private Shared ReadOnly m_TaskFactory As TaskFactory = New TaskFactory(CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default)

    Public Shared Function RunSync(Of TResult)(ByVal func As Func(Of Task(Of TResult))) As TResult
        ' Running on the default scheduler avoids capturing the ASP.NET synchronization context,
        ' so blocking cannot deadlock. GetResult rethrows the original exception, not
        ' AggregateException.
        ' The request is handed on to the worker thread (Mono does not flow HttpContext.Current to it).
        Dim context = System.Web.HttpContext.Current
        Return AsyncHelper.m_TaskFactory.StartNew(Function()
                                                       System.Web.HttpContext.Current = context
                                                       Return func()
                                                   End Function).Unwrap().GetAwaiter().GetResult()
    End Function

    Public Shared Sub RunSync(ByVal func As Func(Of Task))
        Dim context = System.Web.HttpContext.Current
        AsyncHelper.m_TaskFactory.StartNew(Function()
                                               System.Web.HttpContext.Current = context
                                               Return func()
                                           End Function).Unwrap().GetAwaiter().GetResult()
    End Sub
End Class
