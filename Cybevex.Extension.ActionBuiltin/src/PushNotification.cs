/*
 * Sends a push message to every registered device of a list of users: Android tokens go through
 * Google's messaging service and iOS tokens through Apple's. Each method loops over the users,
 * loads that user's device tokens and reads the business unit's credentials from global options.
 * It then creates a separate broker for that one user, attaches its callbacks, starts it, queues
 * one notification per token and stops it. Most callbacks only write trace lines or action info
 * messages. The token-maintenance callbacks remove expired tokens, or register a replacement, for
 * the user being processed. The two methods share no state and can be called in either order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net.Security;
using Talrarix.Model.Apis;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PushSharp.Apple;
using PushSharp.Core;
using PushSharp.Google;
using System.Security.Cryptography.X509Certificates;

namespace Cybevex.Extension.ActionBuiltin
{
    /// <summary>
    /// Holds no fields; each call builds its own brokers, so an instance can be created per action
    /// run and discarded.
    /// </summary>
    public class PushNotification
    {
        /// <summary>
        /// Queues one data message per Android token of each user and returns nothing. Delivery
        /// results arrive only through the broker callbacks, which trace them. jobGuid is added to
        /// the payload unless it is Guid.Empty.
        /// </summary>
        public void SendAndroidNotifications(ActionProperties properties, List<Guid> userGuids, string message, string title, Guid jobGuid)
        {
            foreach (var userGuid in userGuids) // For each user (if role with more than one user)
            {
                // Users with an empty token list are traced and skipped, and the loop moves on to
                // the next user instead of failing the batch.
                var tokens = UserController.GetDeviceTokens(userGuid, DeviceType.Android);
                if (tokens.Count <= 0)
                {
                    Trace.WriteLine(userGuid + " does not have an Android token");
                    continue;
                }

                // The key is read again for every user that has tokens, because the lookup sits
                // inside the user loop.
                var apiKey = GlobalOptionsController.GetAndroidPushNotificationAPIKey(properties.Context.BusinessUnitGuid, false);

                // Use Pushsharp to send messages across to Googles API
                if (string.IsNullOrEmpty(apiKey))
                {
                    properties.AddInfoMessage("Android API key is empty. Android push notifications cannot be sent", "Push Notification Action Info");
                    // This returns from the whole method, not just this iteration, so the
                    // remaining users in the list get no Android message either; the caller only
                    // sees the info message.
                    return;
                }

                //Create a new broker and payload and send notifications
                var gcmBroker = new GcmServiceBroker(new GcmConfiguration(apiKey) { GcmUrl = "https://fcm.googleapis.com/fcm/send" });

                // Handle runs the lambda once for every inner exception. Because the lambda
                // returns true each time, nothing is rethrown, and failures reach only the trace
                // output.
                gcmBroker.OnNotificationFailed += (notification, aggregateEx) =>
                {
                    aggregateEx.Handle(ex =>
                    {
                        if (ex is GcmNotificationException)
                        {
                            // A Push Notification Failed
                            var notificationException = (GcmNotificationException)ex;
                            var gcmNotification = notificationException.Notification;
                            var description = notificationException.Description;

                            Trace.WriteLine("GCM Notification Failed: ID=" + gcmNotification.MessageId + ", Desc=" + description);
                        }
                        else if (ex is GcmMulticastResultException)
                        {
                            // A Failure or Partial Failure Building the Message or Receiving a Response
                            var multicastException = (GcmMulticastResultException)ex;

                            // A multicast result can mix outcomes, so both the succeeded and the
                            // failed notifications are traced one by one.
                            foreach (var succeededNotification in multicastException.Succeeded)
                            {
                                Trace.WriteLine("GCM Notification Succeeded: ID=" + succeededNotification.MessageId);
                            }

                            foreach (var failedKvp in multicastException.Failed)
                            {
                                var n = failedKvp.Key;
                                var e = failedKvp.Value;

                                Trace.WriteLine($"GCM Notification Failed: ID={n.MessageId}, Desc={e}");
                            }
                        }
                        else if (ex is DeviceSubscriptionExpiredException)
                        {
                            // One of the device registration Id's are no longer valid
                            var expiredException = (DeviceSubscriptonExpiredException)ex;
                            // The old id is removed in every case. A non-blank new id is first
                            // registered as a Production Android token for the same user, so the
                            // device stays reachable under its replacement id.
                            var oldId = expiredException.OldSubscriptionId;
                            var newId = expiredException.NewSubscriptionId;

                            Trace.WriteLine("Device RegistrationId Expired: " + oldId);

                            if (!string.IsNullOrWhiteSpace(newId))
                            {
                                // If this value isn't null, our subscription changed and we should update our database
                                Trace.WriteLine("Device RegistrationId Changed To: " + newId);
                                UserController.RegisterDeviceToken(userGuid, newId, DeviceType.Android,
                                    DeviceEnvironment.Production);
                            }

                            UserController.RemoveDeviceToken(userGuid, oldId);
                        }
                        else if (ex is RetryAfterException)
                        {
                            // We were told to back off for a while
                            var retryException = (RetryAfterException)ex;
                            // The retry time is only written to the trace; nothing in this method
                            // waits for it before queueing further messages.
                            Trace.WriteLine($"GCM Rate Limited, don't send more until after {retryException.RetryAfterUtc}");
                        }
                        else
                        {
                            Trace.WriteLine("GCM Notification Failed for some unknown reason. Is there a firewall blocking the call?");
                        }

                        // Mark it as handled
                        return true;
                    });
                };

                gcmBroker.OnNotificationSucceeded += notification =>
                {
                    // This will be the original registration token
                    string to = "";
                    // Notifications built by the loop below carry exactly one registration id, so
                    // the first entry is that token; To is read only when the list is null or
                    // empty.
                    if (notification.RegistrationIds != null && notification.RegistrationIds.Count > 0)
                    {
                        to = notification.RegistrationIds[0];
                    } else {
                        to = notification.To;
                    }
                    
                    // UtcNow.ToLocalTime gives the server's local time for the trace line.
                    Trace.WriteLine($"{DateTime.UtcNow.ToLocalTime()} GCM Notification Sent! To: {to}");
                };

                // The handlers are attached before Start, so results of every notification queued
                // below reach them.
                gcmBroker.Start();
                
                foreach (var token in tokens)
                {
                    Trace.WriteLine("Sending GC message to: " + userGuid + " With token: " + token.Token);
                    // The message text is written under both the message and alert keys, and title
                    // is set even when empty. For example, message Hi with an empty title gives
                    // {"message":"Hi","alert":"Hi","title":""}, plus jobGuid when present.
                    var payload = new JObject();
                    payload["message"] = message;
                    payload["alert"] = message;
                    payload["title"] = title;
                    // jobGuid enables the triggering of the job after receiving the push notification 
                    if (jobGuid != Guid.Empty)
                    {
                        payload["jobGuid"] = jobGuid;
                    }
                    
                    // One notification is queued per token, each with a single registration id, so
                    // a failure report names exactly one device.
                    var notification = new GcmNotification
                    {
                        RegistrationIds = new List<string>
                        {
                            token.Token
                        },
                        Data = payload
                    };
                    gcmBroker.QueueNotification(notification);
                }
                
                // Stop the broker, wait for it to finish   
                // This isn't done after every message, but after you're
                // done with the broker
                gcmBroker.Stop();
            }
        }

        /// <summary>
        /// Sends an APNs message to each Production-environment iOS token of every user, with an
        /// alert, an optional badge, a fixed sound and content-available set. An exception thrown
        /// anywhere in the user loop ends processing for all remaining users; this includes the
        /// exceptions raised for a missing certificate or password. Such an exception is reported
        /// once by the catch block at the end.
        /// </summary>
        public void SendAppleNotifications(ActionProperties properties, List<Guid> userGuids, string message, string title, Guid jobGuid, int badgeCount)
        {
            // JsonConvert.ToString returns a JSON string literal, so its surrounding quotes become
            // part of the text. For example, hi becomes "hi" with the quote characters kept, and
            // inner quotes or newlines are backslash-escaped.
            message = JsonConvert.ToString(message);

            try
            {
                foreach (var userGuid in userGuids) // For each user (if role with more than one user)
                {
                    // Users without iOS tokens cannot be sent notifications
                    var tokens = UserController.GetDeviceTokens(userGuid, DeviceType.iOS);
                    // A user without iOS tokens is skipped, and the loop continues with the next
                    // user.
                    if (tokens.Count <= 0)
                    {
                        Trace.WriteLine(userGuid + " does not have an iOS token");
                        continue;
                    }

                    // Get our p12 push notification cert

                    var pushCertificateByteArray = Convert.FromBase64String(
                        GlobalOptionsController.GetApplePushCertificate(properties.Context.BusinessUnitGuid, false));
                    // The certificate is Base64-decoded before the emptiness checks, so malformed
                    // Base64 throws a FormatException that ends up in the outer catch.
                    var password = GlobalOptionsController.GetApplePushCertificatePassword(
                        properties.Context.BusinessUnitGuid, false);

                    // An empty certificate or password adds an info message and then throws a bare
                    // exception. The catch below handles it and adds a second error message of its
                    // own.
                    if (pushCertificateByteArray == null || pushCertificateByteArray.Length == 0)
                    {
                        properties.AddInfoMessage("Apple certificate is empty", "Push Notification Action Error");
                        throw new Exception();
                    }
                    if (string.IsNullOrEmpty(password))
                    {
                        properties.AddInfoMessage("Apple certificate password is empty", "Push Notification Action Error");
                        throw new Exception();
                    }

                    // MachineKeySet places the imported private key in the machine key store
                    // rather than the current user's profile. The configuration is always
                    // Production, so only tokens marked Production pass the environment check
                    // below.
                    X509Certificate2 clientCertificate = new X509Certificate2(pushCertificateByteArray, password, X509KeyStorageFlags.MachineKeySet);
                    //Create our push services broker
                    var config = new ApnsConfiguration(ApnsConfiguration.ApnsServerEnvironment.Production,
                        clientCertificate);

                    //Create our feedback service
                    var feedback = new FeedbackService(config);

                    // Check runs the feedback query before the broker starts. Each token it
                    // reports is removed by calling RemoveDeviceToken with the user of the current
                    // loop iteration.
                    feedback.FeedbackReceived += (deviceToken, timestamp) =>
                    {
                        //Remove this device from our list as it has expired
                        Trace.WriteLine("Removing expired token for: " + userGuid + " token: " + deviceToken +
                                        " - Expired at: " + timestamp);
                        UserController.RemoveDeviceToken(userGuid, deviceToken);
                    };

                    feedback.Check();


                    var apnsBroker = new ApnsServiceBroker(config);

                    //Wire up events
                    apnsBroker.OnNotificationFailed +=
                        (notification, aggregateEx) =>	{
						// Each inner exception produces an info message on the action and a trace
						// line. Returning true stops Handle from rethrowing.
						aggregateEx.Handle (ex => {
							//See what kind of exception it was to further diagnose
							if (ex is ApnsNotificationException) {
								var notificationException = (ApnsNotificationException)ex;

								//Deal with the failed notification
								var apnsNotification = notificationException.Notification;

                                properties.AddInfoMessage($"Notification Failed: ID={apnsNotification.Identifier}, Code={notificationException.ErrorStatusCode}, Environment={config.ServerEnvironment}");
                                Trace.WriteLine($"Notification Failed: ID={apnsNotification.Identifier}, Code={notificationException.ErrorStatusCode}, Environment={config.ServerEnvironment}");

                                // The inner exception's full ToString text, including its stack
                                // trace, is added as a separate info message.
                                if (ex.InnerException != null)
                                {
                                    properties.AddInfoMessage(ex.InnerException.ToString());
                                }
                            } else if (ex is ApnsConnectionException) {
                                properties.AddInfoMessage("Notification Failed (Bad APNS Connection)!");
                                Trace.WriteLine("Notification Failed (Bad APNS Connection)!");
                            } else {
                                properties.AddInfoMessage("Notification Failed (Unknown Reason)!");
                                Trace.WriteLine("Notification Failed (Unknown Reason)!");
                            }

                            //Mark it as handled
                            return true;
						});	
					};

					apnsBroker.OnNotificationSucceeded += (notification) => {
						Trace.WriteLine($"{DateTime.UtcNow.ToLocalTime()} APNS Notification Sent! To: {notification.DeviceToken}");
					};

					// The handlers are wired before Start, so every queued notification reports to
					// them.
					apnsBroker.Start ();
				
					foreach (DeviceRegistrationToken token in tokens)
					{
                        //Make sure the certificate environment matches the environment of the token
                        if ((token.DeviceEnvironment == DeviceEnvironment.Production && config.ServerEnvironment == ApnsConfiguration.ApnsServerEnvironment.Production) || (token.DeviceEnvironment == DeviceEnvironment.Sandbox && config.ServerEnvironment == ApnsConfiguration.ApnsServerEnvironment.Sandbox)) {
                            // Spaces are stripped from the stored token before sending; for
                            // example, "ab cd" becomes "abcd".
                            var deviceToken = token.Token.Replace (" ", "");

                            Trace.WriteLine ("Sending APNS message to: " + userGuid + " With token: " + deviceToken);

                            // With a title, alert becomes an object holding title and body;
                            // without one, it is the plain message string. The badge is added only
                            // for a positive count. For example, title T and badge 3 give aps =
                            // {"alert":{"title":"T","body":message},"badge":3,"sound":"sms-received1.caf","content-available":1}.
                            var innerPayload = new JObject ();
                            if (!string.IsNullOrEmpty (title)) {
                                innerPayload ["alert"] = new JObject {
                                    ["title"] = title,
                                    ["body"] = message
                                };
                            } else {
                                innerPayload ["alert"] = message;
                            }
                            if (badgeCount > 0) {
                                innerPayload ["badge"] = badgeCount;
                            }
                            innerPayload ["sound"] = "sms-received1.caf";
                            innerPayload ["content-available"] = 1;

                            var payload = new JObject {
                                //Notification Message
                                ["aps"] = innerPayload
                            };

                            // jobGuid enables the triggering of the job after receiving the push notification 
                            if (jobGuid != Guid.Empty) {
                                // jobGuid sits at the top level of the payload beside aps, not
                                // inside it.
                                payload ["jobGuid"] = jobGuid;
                            }


                            //Queue the notification
                            apnsBroker.QueueNotification (new ApnsNotification {
                                DeviceToken = deviceToken,
                                //Notification Payload
                                Payload = payload
                            });
                        }
                        else if (properties.Action != null)
                        {
                            // Tokens whose environment does not match the configuration are
                            // reported to the action when one is attached, and are not sent.
                            properties.AddInfoMessage("Environment mismatch for token " + token.Token, "Push Notification Action Information");
                            Trace.WriteLine("Environment mismatch for token " + token.Token, "Push Notification Action Information");
                        } else { //A process is being run outside of a job, so cannot use the jobs error log
                            EventLogController.Log("Unable to send push notification escalation to " + token.Token + " this could be a certificate environment mismatch", EventLevel.Errored);
                        }
                    }

					//Stop the loop and wait for the queue to finish
					//This isn't done after every message, but after you're
					//done with the broker
					apnsBroker.Stop();
				} // End of foreach (users)
            }
            catch (Exception ex)
            {
                // In troubleshooting mode the action gets the exception text and the inner
                // exception text. Otherwise it gets only a generic message, and the details stay
                // in the trace.
                Trace.WriteLine("Error sending Apple push notification: " + ex.Message);
                if (properties.Context.Wizard != null && properties.Context.Wizard.Troubleshooting.HasTroubleshooting)
                {
                    properties.AddInfoMessage("Error sending Apple push notification: " + ex.Message + " " + (ex.InnerException != null ? "Inner exception: " + ex.InnerException.Message : ""), "Push Notification Action Error");
                }
                else
                {
                    properties.AddInfoMessage("Error sending Apple push notification", "Push Notification Action Error");
                }
            }
        }
    }
}
