// Stand-in for PushSharp.Google: the GCM/FCM configuration, notification and broker. Nothing is
// sent over the network.
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using PushSharp.Core;

namespace PushSharp.Google
{
    public class GcmConfiguration
    {
        public GcmConfiguration(string senderAuthToken)
        {
            // PushSharp also sets GcmUrl to Google's send endpoint here; this stub leaves it null
            // until a caller sets it.
            SenderAuthToken = senderAuthToken;
        }

        public string SenderAuthToken { get; private set; }
        public string GcmUrl { get; set; }
    }

    public class GcmNotification
    {
        public string MessageId { get; set; }
        public List<string> RegistrationIds { get; set; }
        public string To { get; set; }
        public JObject Data { get; set; }
    }

    public class GcmServiceBroker : ServiceBroker<GcmNotification>
    {
        public GcmServiceBroker(GcmConfiguration configuration)
        {
            Configuration = configuration;
        }

        public GcmConfiguration Configuration { get; private set; }
    }

    public class GcmNotificationException : Exception
    {
        public GcmNotification Notification { get; set; }
        public string Description { get; set; }
    }

    public class GcmMulticastResultException : Exception
    {
        public List<GcmNotification> Succeeded { get; } = new List<GcmNotification>();
        public Dictionary<GcmNotification, Exception> Failed { get; } = new Dictionary<GcmNotification, Exception>();
    }
}
