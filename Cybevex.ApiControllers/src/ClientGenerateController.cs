/*
 * Accepts a generation request for a project group and builds the wizard answer XML from a
 * supplied or blank answer file. It then merges the request's provided data, label values and
 * workflow routing into that XML. With a schedule start time, the XML is stored in a project log
 * and a queued job is created. Otherwise a WizardSession is built from the XML and handed to a
 * Processing worker. Both paths answer 202 with a Location header for the GetOperation route and
 * the new job guid, which clients poll through ClientOperationsController.
 */
namespace Cybevex.ApiControllers
{
    using Cybevex.ApiControllers.Common;
    using Cybevex.ApiControllers.Models;
    using Cybevex.Controller;
    using Cybevex.Model;
    using Cybevex.QAWizard;
    using Cybevex.Worker;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Threading.Tasks;
    using System.Web.Http;
    using System.Web.Http.Results;
    using System.Xml.Linq;

    /// <summary>
    /// Client API Generate project.
    /// </summary>
    /// <example>POST /api/v1/client/generate/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/client/generate")]
    public class ClientGenerateController : ApiController
    {
        /// <summary>
        /// Generate a client document from the supplied interview.
        /// </summary>
        /// <remarks>
        /// <para>
        /// This method takes a Wizard Interview as a Xml and outputs a client document.
        /// </para>
        /// </remarks>
        /// <param name="id">Project services guid</param>
        /// <param name="postGenerate">Generation configuration.</param>
        /// <example>POST /api/v1/client/generate/15cc21dc-4923-4a63-9273-673ac8c4611d</example>
        /// <response code="202">Accepted</response>
        /// <response code="400">Bad Request</response>
        /// <response code="404">Requested project services does not exist</response>
        /// <response code="500">Error creating wizard</response>
        [Route("{id:guid}")]
        public async Task<IHttpActionResult> Post(Guid id, [FromBody] PostGenerate postGenerate)
        {
            // Runs before any other work, so a caller without access to the project group gets 404
            // and nothing is parsed, logged or queued.
            CheckAccess(Access.Read, id);
            
            Guid projectGroupGuid = id;
            byte[] tenantKey = UserSettings.TenantKey;
            Guid userGuid = UserSettings.UserGuid;
            Guid businessUnit = UserSettings.BusinessUnit;
            Processing worker = new Processing();
            // jobGuid is the operation id returned in the Location header, and logGuid links the
            // project log row to the worker; both paths reuse these same values.
            Guid jobGuid = Guid.NewGuid();
            Guid logGuid = Guid.NewGuid();

            // A missing body counts as empty options: a blank answer file, no extra data,
            // immediate generation and logging on.
            if (postGenerate == null)
            {
                postGenerate = new PostGenerate();
            }

            XDocument wizardInterview;
            // Any parse failure of a supplied answer file ends the request with 400 naming the
            // answerFile field.
            if (!string.IsNullOrEmpty(postGenerate.AnswerFile))
            {
                try
                {
                    wizardInterview = XDocument.Parse(postGenerate.AnswerFile);
                }
                catch { return ErrorHelper.CreateBadArgument(this, "Invalid xml document", "answerFile"); }
            }
            else
            {
                // No answers provided, start a blank wizard
                string blankAnswerFile = AnswerFileController.GetBlankAnswerFile(userGuid, projectGroupGuid);
                wizardInterview = XDocument.Parse(blankAnswerFile);
            }

            // A new ProvidedData element is appended even if the answer file already has one, with
            // one Data child per input in request order.
            if (postGenerate.Data != null && postGenerate.Data.Length > 0)
            {
                // Data
                // <ProvidedData><Data Id="1"><![CDATA[Me]]></Data></ProvidedData>
                XElement dataElement = new XElement("ProvidedData");
                wizardInterview.Root.Add(dataElement);

                foreach (var input in postGenerate.Data)
                {
                    XElement provider = new XElement("Data");
                    // An input without a data service guid gets Id set to Guid.Empty.
                    provider.Add(new XAttribute("Id", input.DataServiceGuid ?? Guid.Empty));

                    provider.Add(new XCData(input.Value));
                    dataElement.Add(provider);
                }
            }

            // Values are upserted into AnswerLabels, which is created when absent.
            if (postGenerate.Values != null && postGenerate.Values.Count > 0)
            {
                // Values
                XElement labelsNode = wizardInterview.Root.Element("AnswerLabels");
                if (labelsNode == null)
                {
                    labelsNode = new XElement("AnswerLabels");
                    wizardInterview.Root.Add(labelsNode);
                }

                foreach (KeyValuePair<string, string> labelKeyValue in postGenerate.Values)
                {
                    // Matches any child of AnswerLabels by a case-sensitive compare of its name
                    // attribute and takes only the first match; for example, key "Client" does not
                    // match name "client", so a second Label is added.
                    var labelNode = labelsNode.Elements().Where(node => (string)node.Attribute("name") == labelKeyValue.Key).FirstOrDefault();
                    if (labelNode == null)
                    {
                        XElement newLabelNode = new XElement("Label");
                        newLabelNode.Add(new XAttribute("name", labelKeyValue.Key));
                        newLabelNode.Add(new XCData(labelKeyValue.Value));
                        labelsNode.Add(newLabelNode);
                    }
                    else
                    {
                        // Keeps the element and its attributes and swaps only its content for the
                        // new CDATA value.
                        labelNode.ReplaceNodes(new XCData(labelKeyValue.Value));
                    }
                }
            }

            // postGenerate is non-null by this point, so the null-conditional only guards the
            // Workflow property.
            if (postGenerate?.Workflow != null)
            {
                // Workflow
                // <Workflow Comment="" NextSelectedGroup="31865f12-cadb-491d-9fab-ff1b2e85a3d8" NextSelectedStateName="Ready to Submit" NextSelectedUser="7cfbda80-d6d1-4da1-a801-5ed189515746" />
                XElement workflowNode = wizardInterview.Root.Element("Workflow");
                if (workflowNode == null)
                {
                    workflowNode = new XElement("Workflow");
                    wizardInterview.Root.Add(workflowNode);
                }

                if (!string.IsNullOrEmpty(postGenerate.Workflow.Comment))
                {
                    // Supplied workflow values replace any already set on a Workflow node from the
                    // answer file.
                    workflowNode.SetAttributeValue("Comment", postGenerate.Workflow.Comment);
                }

                // Empty Comment or NextState strings leave any value already in the answer file
                // untouched.
                if (!string.IsNullOrEmpty(postGenerate.Workflow.NextState))
                {
                    workflowNode.SetAttributeValue("NextSelectedStateName", postGenerate.Workflow.NextState);
                }

                // Only one recipient is applied, in this order: user guid, group guid, user name,
                // group name. For example, a request with both SendToGroupGuid and SendToUserName
                // sets only NextSelectedGroup. The guid forms are written as given, without a
                // lookup.
                if (postGenerate.Workflow.SendToUserGuid.HasValue)
                {
                    workflowNode.SetAttributeValue("NextSelectedUser", postGenerate.Workflow.SendToUserGuid.Value);
                }
                else if (postGenerate.Workflow.SendToGroupGuid.HasValue)
                {
                    workflowNode.SetAttributeValue("NextSelectedGroup", postGenerate.Workflow.SendToGroupGuid.Value);
                }
                else if (!string.IsNullOrEmpty(postGenerate.Workflow.SendToUserName))
                {
                    // The name lookup is scoped to the caller's business unit, and a miss ends the
                    // request with 400.
                    User user = UserController.FindUserByUsername(UserSettings.BusinessUnit, postGenerate.Workflow.SendToUserName);
                    if (user == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "User not found", "workflow.sendToUserName");
                    }

                    workflowNode.SetAttributeValue("NextSelectedUser", user.UserGuid);
                }
                else if (!string.IsNullOrEmpty(postGenerate.Workflow.SendToGroupName))
                {
                    // Group names compare case-insensitively and the first match wins; a match
                    // from another business unit is treated as not found.
                    Group group = GroupController.GetGroups(UserSettings.BusinessUnit).FirstOrDefault(g => g.Name.Equals(postGenerate.Workflow.SendToGroupName, StringComparison.OrdinalIgnoreCase));
                    if (group == null || group.BusinessUnitGuid != UserSettings.BusinessUnit)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "workflow.sendToGroupName");
                    }

                    workflowNode.SetAttributeValue("NextSelectedGroup", group.GroupGuid);
                }
            }

            // Scheduled path: no wizard is built now. The full merged XML is kept on the project
            // log so the queued job can use it later, and this log is written whatever Options.Log
            // says.
            if (postGenerate.Schedule?.StartDateTime != null)
            {
                // Use queue
                ProjectLog log = new ProjectLog();
                log.LogGuid = logGuid;
                log.StartTimeUtc = DateTime.UtcNow;
                log.ProjectGroupGuid = projectGroupGuid;
                log.UserGuid = userGuid;
                log.AnswerFile = wizardInterview.ToString();
                await ProjectLogController.InsertAsync(log, false);

                JobController.Queue(jobGuid,
                    userGuid,
                    projectGroupGuid,
                    log.LogGuid,
                    JobStatus.Queued,
                    postGenerate.Schedule.StartDateTime.Value);
                // Returns before the immediate-generation code below runs.
                return new ResponseMessageResult(new HttpResponseMessage(HttpStatusCode.Accepted)
                {
                    Headers = { Location = new Uri(Url.Link("GetOperation", new { id = jobGuid.ToString() })) }
                });
            }

            // Logging is on unless Options.Log is explicitly false; a null Options or a null Log
            // both count as true.
            bool logGeneration = postGenerate.Options?.Log != false;
            if (logGeneration)
            {
                // Unlike the scheduled path, this log row carries no answer file.
                await ProjectLogController.InsertAsync(new ProjectLog()
                {
                    LogGuid = logGuid,
                    StartTimeUtc = DateTime.UtcNow,
                    ProjectGroupGuid = projectGroupGuid,
                    UserGuid = userGuid
                }, 
                false);
            }

            // DateTime.MaxValue stays the PublishedBy value unless a version or a generation time
            // is supplied.
            DateTime publishedBy = DateTime.MaxValue;
            // The project group is read once here and used for both the version lookup and the
            // troubleshooting mode.
            ProjectGroup projectGroupInfo = ProjectGroupController.GetProjectGroup(projectGroupGuid, false, null);
            if (postGenerate.Options != null)
            {
                // Use version stamp
                if (!string.IsNullOrEmpty(postGenerate.Options.Version))
                {
                    // A version string takes precedence over GenerationDateTime, which is then
                    // ignored.
                    publishedBy = ProjectController.GetVersionModifiedDate(projectGroupInfo.ContentGuid, postGenerate.Options.Version);
                }
                else if (postGenerate.Options.GenerationDateTime != null 
                    && postGenerate.Options.GenerationDateTime > DateTime.MinValue)
                {
                    publishedBy = postGenerate.Options.GenerationDateTime.Value;
                }
            }

            WizardSession wizard;
            try
            {
                wizard = new WizardSession(new WizardLoadProperties()
                {
                    UserGuid = userGuid,
                    UserId = UserController.GuidToId(userGuid),
                    AnswerXml = wizardInterview,
                    BusinessUnitGuid = businessUnit,
                    ProjectGroupGuid = projectGroupGuid,
                    TenantKey = tenantKey,
                    PublishedBy = publishedBy,
                    Troubleshooting = ProjectGroupController.TroubleshootingMode(projectGroupInfo, businessUnit)
                });
            }
            catch(Exception ex)
            {
                // Construction failures are logged and answered with a 500 JSON body carrying the
                // WizardError code instead of the exception text.
                EventLogController.LogException("Generate API Error Creating Wizard", ex);
                var message = ErrorHelper.Create("WizardError", "Error creating wizard", null);
                return new ResponseMessageResult(new HttpResponseMessage(HttpStatusCode.InternalServerError) { Content = new StringContent(message.ToString(), System.Text.Encoding.UTF8, "application/json") });
            }

            // The next workflow state is picked before validation, so validation sees the selected
            // state.
            wizard.Workflow.AutoSelectNextState(wizard);

            if (wizard.WizardModel.EnforceValidation)
            {
                // Runs only when the wizard model enforces validation; its outcome is not checked
                // here before the worker is started.
                wizard.Validate();
            }

            // The worker reuses the same log and job guids, so its results match the log row and
            // the operation id sent to the client.
            worker.LogGuid = logGuid;
            worker.JobGuid = jobGuid;
            worker.Wizard = wizard;
            worker.RunProviders = true;
            worker.LogGeneration = logGeneration;

            worker.RunTaskParallel((null, null));

            // The status endpoint behind this Location reports progress; this response carries no
            // body.
            var response = new HttpResponseMessage(HttpStatusCode.Accepted);
            var resourceLocation = Url.Link("GetOperation", new { id = jobGuid.ToString() });
            response.Headers.Location = new Uri(resourceLocation);

            return new ResponseMessageResult(response);
        }

        /// <summary>
        /// The permission argument is not part of the check; only project group access for the
        /// current user decides, and a failure is reported as 404 instead of 403.
        /// </summary>
        private static void CheckAccess(Access permission, Guid projectGroupId)
        {
            if (!ProjectGroupController.HasAccess(projectGroupId, Common.UserSettings.UserGuid))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }
    }
}
