/*
 * Serves in-progress answer files under api/v1/client/inprogressanswerfiles: Get reads one, Post
 * creates one with InProgress set, Patch changes some fields, and Delete removes one. Get, Patch
 * and Delete load the record and pass it to CheckAccess. CheckAccess throws 404 for a missing
 * record and 403 for a record owned by a different UserGuid. Post and Patch share ValidateFields,
 * which returns either null or the first 400 result. Each handler returns that result before
 * AnswerFileController.Update is called, so a record that fails validation is never written.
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
    [RoutePrefix("api/v1/client/inprogressanswerfiles")]
    public class ClientInProgressAnswerFilesController : ApiController
    {
        /// <summary>
        /// Post builds its Location header from this route name, so the name must stay in step with
        /// the CreatedAtRoute call.
        /// </summary>
        [Route("{id}", Name = "GetInProgressAnswerFile")]
        public JObject Get(Guid id)
        {
            AnswerFile file = AnswerFileController.GetAnswerFile(id, UserSettings.TenantKey);
            // When the record is missing or owned by someone else, CheckAccess throws a 404 or 403
            // before any field is read.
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
            // Only this Post sets InProgress. Patch writes back the loaded record and leaves the
            // flag as stored.
            file.InProgress = true;
            file.AnswerFileGuid = Guid.NewGuid();
            file.UserGuid = UserSettings.UserGuid;
            file.Description = (string)postInProgress["description"];
            file.AnswerString = (string)postInProgress["answerXml"];
            file.RunDateUtc = DateTime.UtcNow;
            file.FirstLaunchTimeUtc = DateTime.UtcNow;
            // publishId is parsed before ValidateFields runs. A body with both a malformed
            // publishId and a blank description therefore reports publishId, not description.
            if (Guid.TryParse((string)postInProgress["publishId"], out Guid projectGroupGuid))
            {
                file.ProjectGroupGuid = projectGroupGuid;
            }
            else
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "publishId");
            }
            
            // A null result means every check passed. Anything else is already a 400 response,
            // ready to return.
            var response = ValidateFields(file);
            if (response != null)
            {
                return response;
            }

            AnswerFileController.Update(file, UserSettings.TenantKey);
            return CreatedAtRoute("GetInProgressAnswerFile", new { id = file.AnswerFileGuid.ToString() }, null as string);
        }

        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody] JObject postInProgress)
        {
            // The full record, XML included, is loaded because Update writes the whole object
            // back.
            AnswerFile answerFile = AnswerFileController.GetAnswerFile(id, UserSettings.TenantKey);
            CheckAccess(Access.Update, answerFile);

            // Only non-empty values overwrite stored ones. An omitted or "" field keeps its old
            // value, so Patch cannot clear a field. publishId is never read here, so the project
            // group cannot change.
            if (!string.IsNullOrEmpty((string)postInProgress["description"]))
                answerFile.Description = (string)postInProgress["description"];
            if (!string.IsNullOrEmpty((string)postInProgress["answerXml"]))
                answerFile.AnswerString = (string)postInProgress["answerXml"];

            // This re-checks the merged record, including project-group access for the stored
            // ProjectGroupGuid. A user who has lost access to that group can no longer patch the
            // file.
            var response = ValidateFields(answerFile);
            if (response != null)
            {
                return response;
            }

            AnswerFileController.Update(answerFile, UserSettings.TenantKey);

            return StatusCode(HttpStatusCode.NoContent);
        }

        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            // Deletion needs only ownership, so the lighter load without XML is enough.
            AnswerFile answerFile = AnswerFileController.GetAnswerFileNoXml(id);
            CheckAccess(Access.Delete, answerFile);
            AnswerFileController.Delete(id);

            return StatusCode(HttpStatusCode.NoContent);
        }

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

        /// <summary>
        /// Returns the first failing check as a 400 result, or null when all pass. Example: a
        /// 256-character description skips the blank check and fails the length check with "Value
        /// exceeds limits". HasAccess is called last, only after the cheaper field checks pass.
        /// </summary>
        private IHttpActionResult ValidateFields(AnswerFile answerFile)
        {
            if (string.IsNullOrWhiteSpace(answerFile.Description))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "description");
            }
            else if (answerFile.Description.Length > 255)
            {
                return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "description");
            }

            // Whitespace-only XML passes, because this check is IsNullOrEmpty.
            if (string.IsNullOrEmpty(answerFile.AnswerString))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "answerXml");
            }

            if (!ProjectGroupController.HasAccess(answerFile.ProjectGroupGuid, UserSettings.UserGuid))
            {
                return ErrorHelper.CreateBadArgument(this, "User does not have access to project group", "publishId");
            }

            return null;
        }
    }
}
