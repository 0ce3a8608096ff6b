/*
 * Serves stored answer files as JSON under api/v1/client/answerfiles: Get returns one record, Post
 * creates one, and Delete removes one. Get and Delete load the record first and pass it to
 * CheckAccess. CheckAccess throws a 404 for a missing record and a 403 when the record's UserGuid
 * differs from UserSettings.UserGuid. Post checks its fields and the caller's access to the
 * project group before AnswerFileController.Update stores anything. It then answers 201 with a
 * Location that points at the GetAnswerFile route.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;

namespace Cybevex.ApiControllers
{
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/client/answerfiles")]
    public class ClientAnswerFilesController : ApiController
    {
        /// <summary>
        /// Post's CreatedAtRoute looks up this route by the name GetAnswerFile, so renaming it
        /// means changing both places.
        /// </summary>
        [Route("{id}", Name = "GetAnswerFile")]
        public JObject Get(Guid id)
        {
            AnswerFile file = AnswerFileController.GetAnswerFile(id, UserSettings.TenantKey);
            // CheckAccess throws rather than returning, so file is known to be non-null and owned
            // by the caller from here on.
            CheckAccess(Access.Read, file);
            JObject answerFile = new JObject();
            answerFile.Add("description", file.Description);
            answerFile.Add("runDate", file.RunDateUtc);
            answerFile.Add("publishId", file.ProjectGroupGuid);
            answerFile.Add("answerXml", file.AnswerString);

            return answerFile;
        }

        [Route("")]
        public IHttpActionResult Post([FromBody] JObject postInProgress)
        {
            AnswerFile file = new AnswerFile();
            // A new GUID is made on every call, so posting the same body twice creates two
            // records.
            file.AnswerFileGuid = Guid.NewGuid();
            file.UserGuid = UserSettings.UserGuid;
            file.Description = (string)postInProgress["description"];
            file.AnswerString = (string)postInProgress["answerXml"];
            file.RunDateUtc = DateTime.UtcNow;
            file.FirstLaunchTimeUtc = DateTime.UtcNow;

            // The checks run in a fixed order: blank description, description over 255 characters,
            // empty answerXml, then publishId. A body missing both description and publishId
            // reports only description.
            if (string.IsNullOrWhiteSpace(file.Description))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "description");
            }
            else if (file.Description.Length > 255)
            {
                return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "description");
            }
            // This uses IsNullOrEmpty, not IsNullOrWhiteSpace as for description, so an answerXml
            // of only spaces is accepted.
            if (string.IsNullOrEmpty(file.AnswerString))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "answerXml");
            }
            // A missing publishId casts to null and fails TryParse, so a missing value and a
            // malformed one such as "abc" both get the same "Null value" error.
            if (Guid.TryParse((string)postInProgress["publishId"], out Guid projectGroupGuid))
            {
                // The GUID is set before the access check, but on failure the method returns
                // before Update, so nothing is stored.
                file.ProjectGroupGuid = projectGroupGuid;
                if (!ProjectGroupController.HasAccess(projectGroupGuid, UserSettings.UserGuid))
                {
                    return ErrorHelper.CreateBadArgument(this, "User does not have access to project group", "publishId");
                }
            }
            else
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "publishId");
            }

            AnswerFileController.Update(file, UserSettings.TenantKey);

            return CreatedAtRoute("GetAnswerFile", new { id = file.AnswerFileGuid.ToString() }, null as string);
        }

        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            // Only ownership is checked before deleting, so the record is loaded without its XML.
            AnswerFile answerFile = AnswerFileController.GetAnswerFileNoXml(id);
            CheckAccess(Access.Delete, answerFile);
            AnswerFileController.Delete(id);

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Both failures throw HttpResponseException, which ends the request with that status and
        /// lets callers carry on without a branch.
        /// </summary>
        private static void CheckAccess(Access permission, AnswerFile answerFile)
        {
            if (answerFile == null)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            if (answerFile.UserGuid != UserSettings.UserGuid)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }
        }
    }
}
