/*
 * Reports and cancels queued generation jobs for the calling user. Get maps the job status to a
 * JSON object holding a status word, a creation time and either a result link, failure messages or
 * a Retry-After header. Delete cancels a job only while it is queued or paused and writes an audit
 * event. Both first load the job and pass it through CheckAccess, which turns a missing job, a job
 * owned by another user, or one with status None into 404.
 */
namespace Cybevex.ApiControllers
{
    using Cybevex.ApiControllers.Common;
    using Cybevex.Controller;
    using Cybevex.Model;
    using Newtonsoft.Json.Linq;
    using System;
    using System.Net;
    using System.Net.Http;
    using System.Web.Http;
    using System.Web.Http.Results;
    using System.Xml.Linq;

    /// <summary>
    /// Client Operations
    /// </summary>
    /// <example>GET /api/v1/client/operations/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/client/operations")]
    public class ClientOperationsController : ApiController
    {
        /// <summary>
        /// Gets status of queued job.
        /// </summary>
        /// <param name="id">Operation Id</param>
        /// <example>GET /api/v1/client/operations/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
        /// <response code="200">Success</response>
        /// <response code="400">Bad Request</response>
        /// <response code="404">Requested Operation does not exist</response>
        [Route("{id}", Name = "GetOperation")]
        public IHttpActionResult Get(Guid id)
        {
            var jobInfo = JobController.GetQueuedJob(id);
            string status = "";
            var response = new HttpResponseMessage(HttpStatusCode.OK);

            JObject responseObj = new JObject();
            // Checked before any use of jobInfo, so a null job never reaches the status tests
            // below.
            CheckAccess(Common.Access.Read, jobInfo);

            // Any of these three statuses counts as success, and the client is given a link to the
            // GetGeneratedOutput route for the same id.
            if (jobInfo.Status == JobStatus.Completed ||
                jobInfo.Status == JobStatus.OutcomeSucceeded ||
                jobInfo.Status == JobStatus.UploadSucceeded)
            {
                // Success explicitly reported (or nothing else to do)
                status = "succeeded";

                var resource = Url.Link("GetGeneratedOutput", new { id = id.ToString() });

                responseObj["resourceLocation"] = new Uri(resource).AbsoluteUri;
            }
            else if (jobInfo.Status == JobStatus.Cancelled)
            {
                status = "cancelled";
            }
            else if (jobInfo.Status == JobStatus.Failed)
            {
                status = "failed";

                // Messages are XML whose root children carry Description and Level attributes, and
                // each becomes one description/severity pair with the level lower-cased.
                if (jobInfo.Messages != null && !string.IsNullOrEmpty(jobInfo.Messages))
                {
                    try
                    {
                        JArray messagesArray = new JArray();
                        XDocument xDoc = XDocument.Parse(jobInfo.Messages);
                        foreach (var node in xDoc.Root.Elements())
                        {
                            messagesArray.Add(new JObject()
                            {
                                { "description", node.Attribute("Description").Value },
                                { "severity", node.Attribute("Level").Value.ToLowerInvariant() }
                            });
                        }

                        responseObj["messages"] = messagesArray;
                    }
                    catch { }
                }
            }
            else if (jobInfo.Status == JobStatus.Started)
            {
                status = "running";
                // Running jobs ask the client to poll again after one second.
                response.Headers.RetryAfter = new System.Net.Http.Headers.RetryConditionHeaderValue(new TimeSpan(0, 0, 1));
            }
            else if (jobInfo.Status == JobStatus.Queued)
            {
                status = "notStarted";
                // A future queue time sets Retry-After to the remaining time; for example, a job
                // due in 90 seconds gives a 90-second delay. A past or missing time falls back to
                // one second.
                if (jobInfo.QueueUntilUtc.HasValue)
                {
                    TimeSpan timeUntil = jobInfo.QueueUntilUtc.Value - DateTime.UtcNow;
                    if (timeUntil.TotalSeconds <= 0)
                    {
                        response.Headers.RetryAfter = new System.Net.Http.Headers.RetryConditionHeaderValue(new TimeSpan(0, 0, 1));
                    }
                    else
                    {
                        response.Headers.RetryAfter = new System.Net.Http.Headers.RetryConditionHeaderValue(timeUntil);
                    }
                }
                else
                {
                    response.Headers.RetryAfter = new System.Net.Http.Headers.RetryConditionHeaderValue(new TimeSpan(0, 0, 1));
                }
            }

            // Statuses not handled above, such as Paused, still return 200 with an empty status
            // string.
            responseObj["createdDateTime"] = jobInfo.DateStartedUtc;
            responseObj["status"] = status;
            response.Content = new StringContent(responseObj.ToString(), System.Text.Encoding.UTF8, "application/json");

            return new ResponseMessageResult(response);
        }

        /// <summary>
        /// Cancel the queued job.
        /// </summary>
        /// <param name="id">Operation Id</param>
        /// <example>DELETE /api/v1/client/operations/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
        /// <response code="204">Success</response>
        /// <response code="400">Bad Request</response>
        /// <response code="404">Requested Operation does not exist</response>
        /// <response code="405">Method Not Allowed</response>
        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            var jobInfo = JobController.GetQueuedJob(id);
            CheckAccess(Common.Access.Delete, jobInfo);

            // Only jobs that have not started can be cancelled; any other status returns 405 and
            // the job is left unchanged.
            if (jobInfo.Status == JobStatus.Queued ||
                jobInfo.Status == JobStatus.Paused)
            {
                JobController.SetQueueStatus(JobStatus.Cancelled, id);
                string ipAddress = Common.HttpRequestMessageExtensions.GetClientIpAddress(Request);
                // The audit entry records the caller, the job guid and the client IP address.
                AuditController.LogEvent(UserSettings.UserGuid, "Cancel Project", "Job Guid(s): " + id.ToString(), ipAddress);

                return StatusCode(HttpStatusCode.NoContent);
            }

            return StatusCode(HttpStatusCode.MethodNotAllowed);
        }

        /// <summary>
        /// Checks access to requested resource.
        /// </summary>
        /// <param name="permission">Access type to request from the user</param>
        /// <param name="jobInfo">Job information to check access</param>
        private static void CheckAccess(Access permission, QueuedJob jobInfo)
        {
            // Ownership is an exact user guid match, so one user cannot see or cancel another
            // user's job, even in the same business unit.
            if (jobInfo == null || jobInfo.UserGuid != UserSettings.UserGuid || jobInfo.Status == JobStatus.None)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }
    }
}
