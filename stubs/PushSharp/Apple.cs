// Stand-in for PushSharp.Apple: the APNS configuration, notification, broker and feedback service.
// Nothing is sent over the network, and the feedback service reports no expired tokens.
using System;
using System.Security.Cryptography.X509Certificates;
using Newtonsoft.Json.Linq;
using PushSharp.Core;

namespace PushSharp.Apple
{
    public class ApnsConfiguration
    {
        public enum ApnsServerEnvironment
        {
            Sandbox,
            Production
        }

        /// <summary>
        /// PushSharp checks by default that the certificate is an APNS certificate and throws if it
        /// is not; this stub only stores it.
        /// </summary>
        public ApnsConfiguration(ApnsServerEnvironment serverEnvironment, X509Certificate2 certificate)
        {
            ServerEnvironment = serverEnvironment;
            Certificate = certificate;
        }

        public ApnsServerEnvironment ServerEnvironment { get; private set; }
        public X509Certificate2 Certificate { get; private set; }
    }

    public class ApnsNotification
    {
        private static int s_NextIdentifier;

        public ApnsNotification()
        {
            Identifier = System.Threading.Interlocked.Increment(ref s_NextIdentifier);
        }

        public int Identifier { get; private set; }
        public string DeviceToken { get; set; }
        public JObject Payload { get; set; }
    }

    public class ApnsServiceBroker : ServiceBroker<ApnsNotification>
    {
        public ApnsServiceBroker(ApnsConfiguration configuration)
        {
            Configuration = configuration;
        }

        public ApnsConfiguration Configuration { get; private set; }
    }

    public delegate void FeedbackReceivedDelegate(string deviceToken, DateTime timestamp);

    public class FeedbackService
    {
        public FeedbackService(ApnsConfiguration configuration)
        {
            Configuration = configuration;
        }

        public ApnsConfiguration Configuration { get; private set; }

        public event FeedbackReceivedDelegate FeedbackReceived;

        /// <summary>No feedback server is reached, so no token is reported expired.</summary>
        public void Check()
        {
        }
    }

    /// <summary>
    /// PushSharp declares more status codes, such as InvalidToken; only three are defined in this
    /// stub.
    /// </summary>
    public enum ApnsNotificationErrorStatusCode
    {
        NoErrors = 0,
        ProcessingError = 1,
        Unknown = 255
    }

    public class ApnsNotificationException : Exception
    {
        public ApnsNotification Notification { get; set; }
        public ApnsNotificationErrorStatusCode ErrorStatusCode { get; set; }
    }

    public class ApnsConnectionException : Exception
    {
    }
}
