using System;
using System.Threading;
using System.Threading.Tasks;

namespace Cybevex.Common
{
    /// <summary>
    /// Attempt to prevent ASP.NET Web API 2 async/await deadlock issue
    /// </summary>
    /// <facts>
    /// await Unwraps Tasks, not synchronizes them
    /// async void methods expose its state changes(wait for completion) via the implicit SynchronizationContext
    /// When a Task doesn't complete straight away, the awaiting code passes it something it can call when the act of waiting is over.
    /// </facts>
    /// <conditions>
    /// Task returned and not completed
    /// Awaiter passed a ‘continuation’ to call upon completion
    /// Current ‘SynchronizationContext’ is not null
    /// Synchronous code waiting on the returned Task
    /// </conditions>
    public class AsyncHelper
    {
        /// <summary>
        /// The default scheduler runs the delegate on a pool thread with no SynchronizationContext,
        /// so awaits inside it never post back to the blocked caller's context.
        /// </summary>
        private static readonly TaskFactory m_TaskFactory = new TaskFactory(CancellationToken.None,
            TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default);

        /// <summary>
        /// Executes an async Task&lt;TResult&gt; method synchronously and returns its result
        /// <code >UpdateUsers(() => GetAsyncInt());</code>
        /// </summary>
        /// <param name="func">Task&lt;TResult&gt; returning function</param>
        public static TResult RunSync<TResult>(Func<Task<TResult>> func)
        {
            // Run on the default scheduler so the caller's SynchronizationContext is not captured;
            // the request is handed on to the pool thread (Mono does not flow HttpContext.Current to it).
            var context = System.Web.HttpContext.Current;
            return m_TaskFactory.StartNew(() => { System.Web.HttpContext.Current = context; return func(); })
                                .Unwrap()
                                .GetAwaiter()
                                .GetResult();
        }

        /// <summary>
        /// Executes an async Task method which has a void return value synchronously
        /// <code >UpdateUsers(() => UpdateApiAsync());</code>
        /// </summary>
        /// <param name="func">Task returning function</param>
        public static void RunSync(Func<Task> func)
        {
            // StartNew returns Task<Task>, and Unwrap waits for the inner task.
            // GetAwaiter().GetResult() rethrows the original exception instead of an
            // AggregateException. The calling thread blocks until the inner task completes.
            var context = System.Web.HttpContext.Current;
            m_TaskFactory.StartNew(() => { System.Web.HttpContext.Current = context; return func(); }).Unwrap().GetAwaiter().GetResult();
        }

    }

}
