// Stand-in for PushSharp.Core: the broker base and the exceptions the project's handlers test for.
// The broker sends nothing over the network: each queued notification is reported sent.
using System;
using System.Collections.Generic;

namespace PushSharp.Core
{
    public delegate void NotificationSuccessDelegate<TNotification>(TNotification notification);
    public delegate void NotificationFailureDelegate<TNotification>(TNotification notification, AggregateException exception);

    /// <summary>Queues notifications between Start and Stop and reports each one sent.</summary>
    public abstract class ServiceBroker<TNotification>
    {
        private readonly Queue<TNotification> m_Queue = new Queue<TNotification>();
        private bool m_Running;

        public event NotificationSuccessDelegate<TNotification> OnNotificationSucceeded;
        public event NotificationFailureDelegate<TNotification> OnNotificationFailed;

        public void Start()
        {
            m_Running = true;
        }

        public void QueueNotification(TNotification notification)
        {
            if (!m_Running)
                throw new InvalidOperationException("The broker has not been started");
            lock (m_Queue)
                m_Queue.Enqueue(notification);
        }

        /// <summary>Drains the queue, raising the succeeded event for each notification.</summary>
        public void Stop()
        {
            while (true)
            {
                TNotification next;
                lock (m_Queue)
                {
                    if (m_Queue.Count == 0) break;
                    next = m_Queue.Dequeue();
                }
                try
                {
                    OnNotificationSucceeded?.Invoke(next);
                }
                catch (Exception ex)
                {
                    OnNotificationFailed?.Invoke(next, new AggregateException(ex));
                }
            }
            m_Running = false;
        }
    }

    public class DeviceSubscriptonExpiredException : Exception
    {
        public string OldSubscriptionId { get; set; }
        public string NewSubscriptionId { get; set; }
    }

    /// <summary>The project tests for this name and then casts to the older spelling above.</summary>
    public class DeviceSubscriptionExpiredException : DeviceSubscriptonExpiredException
    {
    }

    public class RetryAfterException : Exception
    {
        public DateTime RetryAfterUtc { get; set; }
    }
}
