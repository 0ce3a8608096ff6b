using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Cybevex.Dal;

namespace Cybevex.SqlServerDal
{
    /// <summary>
    /// Sql Server data provider
    /// </summary>
    public partial class SqlDataProvider : DataProvider
    {
        /// <summary>
        /// Update the project definition for specified templateGuid in the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">Template guid</param>
        /// <param name="xtf">Project XML</param>
        /// <param name="encryptedXtf">Encrypted project XML</param>
        public override void UpdateProjectDefinition(string connectionString, Guid templateGuid, string xtf, byte[] encryptedXtf)
        {
            // A null encrypted definition is sent as DBNull so the procedure receives SQL NULL
            // rather than an empty binary value. The type is set explicitly because SqlClient
            // cannot infer a type from DBNull alone.
            var encryptedXtfParameter = new SqlParameter("@EncryptedXtf", encryptedXtf ?? (object)DBNull.Value);
            encryptedXtfParameter.SqlDbType = SqlDbType.Binary;

            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateDefinition",
                new SqlParameter("@XTF", xtf),
                new SqlParameter("@TemplateGuid", templateGuid),
                encryptedXtfParameter);
        }

        /// <summary>
        /// Update the project definition for specified templateGuid and version in the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">Template guid</param>
        /// <param name="version">Project version</param>
        /// <param name="xtf">Project XML</param>
        /// <param name="encryptedXtf">Encrypted project XML</param>
        public override void UpdateProjectVersionDefinition(string connectionString, Guid templateGuid, string version, string xtf, byte[] encryptedXtf)
        {
            // Same null handling as UpdateProjectDefinition: a missing encrypted definition
            // becomes SQL NULL, with the binary type set explicitly.
            var encryptedXtfParameter = new SqlParameter("@EncryptedXtf", encryptedXtf ?? (object)DBNull.Value);
            encryptedXtfParameter.SqlDbType = SqlDbType.Binary;

            // Unlike UpdateProjectDefinition, the plain XML may also be null here and is then sent
            // as SQL NULL. This lets a version store only the encrypted form.
            var XtfParameter = new SqlParameter("@XTF", xtf ?? (object)DBNull.Value);

            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateVersionDefinition",
                XtfParameter,
                new SqlParameter("@TemplateGuid", templateGuid),
                encryptedXtfParameter,
                new SqlParameter("@Version", version));
        }

        /// <summary>
        /// Returns the project definition associated with the specified template
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">Template guid to get</param>
        /// <returns>Data reader containing xtf</returns>
        public override DbDataReader GetProjectDefinition(string connectionString, Guid templateGuid, string version)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProject_Definition",
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@VersionNumber", version)
            );
        }

        /// <summary>
        /// Returns the file sequentially (chunk by chunk). This is usually used for large files so not all file is loaded at once
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">Project the file belongs to</param>
        /// <param name="fileGuid">Id of the file to return</param>
        /// <param name="version">Project version</param>
        /// <returns>Data reader containing file contents</returns>
        public override Task<DbDataReader> GetBinarySequentialAsync(string connectionString, Guid templateGuid, Guid fileGuid, string version)
        {
            // Sequential access lets large files be read in chunks instead of buffering whole
            // rows. Columns must therefore be read in order, and each column only once. A null
            // version is sent as "0", the same default used by GetBinaries.
            return SqlHelper.ExecuteSequentialReaderAsync(connectionString, "spProject_Binary", 
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@FileGuid", fileGuid),
                new SqlParameter("@VersionNumber", version ?? "0")
            );
        }

        /// <summary>
        /// Return all binaries (images) for this project
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">project Id to get binaries for</param>
        /// <returns>Data reader containing project_file records and the version of specified project</returns>
        public override DbDataReader GetBinaries(string connectionString, Guid templateGuid)
        {
            // This overload always asks for version "0"; the versioned overload applies the same
            // default when it is passed null.
            return GetBinaries(connectionString, templateGuid, "0");
        }

        /// <summary>
        /// Return all binaries (images) for this project
        /// </summary>
        /// <param name="templateGuid">project Id to get binaries for</param>
        /// <returns>Data reader containing project_file records</returns>
        public override DbDataReader GetBinaries(string connectionString, Guid templateGuid, string version)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProject_GetBinaries",
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@VersionNumber", version ?? "0")
            );
        }

        /// <summary>
        /// Return all binaries (images) for given project
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">project Id to get binaries for</param>
        /// <param name="version">Project version to get binaries for</param>
        /// <returns>Data reader containing the sequential read of files in the project definition of specified project version</returns>
        public override DbDataReader GetBinariesSequential(string connectionString, Guid templateGuid, string version)
        {
            // Same procedure and null-version default as GetBinaries, but read with sequential
            // access. Callers must read the columns in order.
            return SqlHelper.ExecuteSequentialReader(connectionString, "spProject_GetBinaries",
                new SqlParameter("@TemplateGuid", templateGuid),
                new SqlParameter("@VersionNumber", version ?? "0")
            );
        }

        /// <summary>
        /// Remove the version of all binaries associated with the project id 
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGuid">Template Guid of the xtf for the template details to save over</param>
        public override void RemoveBinaries(string connectionString, Guid templateGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_RemoveBinaries",
                new SqlParameter("@ProjectGuid", templateGuid)
            );
        }

        /// <summary>
        /// Removes binaries (i.e. images) in the database if they are not referenced in the project.
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">Project Guid to remove unknown templates from</param>
        /// <param name="knownTemplates">Array of known templates</param>
        public override async Task RemoveOrphanedBinaries(string connectionString, Guid projectGuid, Guid[] knownTemplates)
        {
            // This method runs a text command instead of a stored procedure, because the number of
            // placeholders in the NOT IN list depends on how many guids are passed.
            StringBuilder sql = new StringBuilder("DELETE FROM Template_File WHERE Template_Guid = @ProjectGuid");
            List<SqlParameter> parameters = new List<SqlParameter>() { new SqlParameter("@ProjectGuid", projectGuid) };
            // With an empty array, no NOT IN clause is added and the statement deletes every
            // Template_File row for the project. An empty list therefore means "nothing is
            // referenced" rather than "nothing to do". The caller must pass every file guid still
            // in use.
            if (knownTemplates.Length > 0)
            {
                sql.Append(" AND File_Guid NOT IN (");
                // Each guid becomes a numbered placeholder (@p0, @p1, ...) with a matching
                // SqlParameter, so the guid values never enter the SQL text itself. Only the
                // generated parameter names are concatenated. Placeholder names and parameter
                // names must stay built from the same prefix and index, or the statement will
                // reference parameters that were never supplied.
                for (int i = 0; i < knownTemplates.Length; ++i)
                {
                    sql.Append("@p");
                    sql.Append(i);
                    sql.Append(", ");

                    parameters.Add(new SqlParameter("@p" + i, knownTemplates[i]));
                }

                // Drops the trailing ", " that the loop writes after the last placeholder. This is
                // safe only because the branch runs when there is at least one guid, so at least
                // one ", " is always there to trim. For three known guids the text becomes "...
                // AND File_Guid NOT IN (@p0, @p1, @p2)" before the closing parenthesis is added.
                sql.Length -= 2;
                sql.Append(')');
            }

            // The finished text and the parameter list are sent together; @ProjectGuid is always
            // the first parameter, followed by @p0 onwards in array order.
            await SqlHelper.ExecuteNonQueryTextAsync(connectionString,
                sql.ToString(),
                parameters.ToArray());
        }

        /// <summary>
        /// Return the definitions of all the projects in the specified project group
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="templateGroupGuid">Project group to load projects for</param>
        /// <returns>Data reader containing the XTF for all projects in the group</returns>
        public override DbDataReader GetProjectDefinitionsByGroup(string connectionString, Guid templateGroupGuid, DateTime publishedBy)
        {
            // Read sequentially because a group can return the definitions of many projects. Only
            // definitions published by the given date are requested.
            return SqlHelper.ExecuteSequentialReader(connectionString, "spProject_DefinitionsByGroup",
                new SqlParameter("@TemplateGroupGuid", templateGroupGuid),
                new SqlParameter("@PublishedBy", publishedBy)
            );
        }

        /// <summary>
        /// Return the definition of a specific project in the specified project group at the publish date provided
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGroupGuid">Project group to load projects for</param>
        /// <param name="projectGuid">Project id to load (when project group was modified)</param>
        /// <returns>Data reader containing the XTF for all projects in the group</returns>
        public override DbDataReader GetProjectDefinitionByDate(string connectionString, Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy)
        {
            // Read sequentially, like the group query, because a definition can be large.
            return SqlHelper.ExecuteSequentialReader(connectionString, "spProject_DefinitionByDate",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid),
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@PublishedBy", publishedBy)
            );
        }

        /// <summary>
        /// Update the project details
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="businessUnitGuid">Business unit of the project</param>
        /// <param name="name">New project name</param>
        /// <param name="projectGuid">Project guid to update</param>
        /// <param name="projectTypeId">Project type</param>
        /// <param name="folderGuid">Project folder</param>
        /// <param name="supplierGuid">Project supplier</param>
        public override void UpdateProject(string connectionString, Guid businessUnitGuid, string name, Guid projectGuid, int projectTypeId, Guid? folderGuid, Guid? supplierGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateProject",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@Name", name),
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@ProjectTypeId", projectTypeId),
                new SqlParameter("@FolderGuid", !folderGuid.HasValue ? DBNull.Value : (object)folderGuid),
                new SqlParameter("@SupplierGuid", DBUtils.FromGuid(supplierGuid ?? Guid.Empty)));
        }

        /// <summary>
        /// This overload also records version information (next version, user, comment). A null
        /// import date is sent as SQL NULL.
        /// </summary>
        public override void UpdateProject(
                    string connectionString, 
                    Guid businessUnitGuid, 
                    string name, 
                    Guid projectGuid, 
                    int projectTypeId, 
                    Guid? folderGuid, 
                    Guid? supplierGuid, 
                    string nextVersion, 
                    Guid userGuid, 
                    string comment, 
                    DateTime? importModifiedDateUtc)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateProject",
                new SqlParameter("@BusinessUnitGuid", businessUnitGuid),
                new SqlParameter("@Name", name),
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@ProjectTypeId", projectTypeId),
                new SqlParameter("@SupplierGuid", DBUtils.FromGuid(supplierGuid ?? Guid.Empty)),
                new SqlParameter("@NextVersion", nextVersion),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@Comment", comment),
                new SqlParameter("@FolderGuid", !folderGuid.HasValue ? DBNull.Value : (object)folderGuid),
                new SqlParameter("@ImportModifiedDateUtc", !importModifiedDateUtc.HasValue ? DBNull.Value : (object)importModifiedDateUtc));
        }

        /// <summary>
        /// Update the project translation 
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">Project guid</param>
        /// <param name="nextVersion">Project version</param>
        /// <param name="language">Project translation language</param>
        /// <param name="name">Translated name</param>
        public override void UpdateProjectTranslation(string connectionString, Guid projectGuid, string nextVersion, string language, string name)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProject_UpdateTranslation",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@NextVersion", nextVersion),
                new SqlParameter("@Language", language),
                new SqlParameter("@Name", name));
        }

        /// <summary>
        /// Get the project translation
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">The guid of the project</param>
        /// <param name="version">Project version</param>
        /// <param name="language">Project translation language</param>
        /// <returns>Data reader containg the translation details</returns>
        public override DbDataReader GetProjectTranslation(string connectionString, Guid projectGuid, string version, string language)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProject_Translations",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@Version", version),
                new SqlParameter("@Language", language)
            );
        }

        /// <summary>
        /// Attempts to lock a project for editing
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">Id of the project</param>
        /// <param name="userGuid">User Id making the attempt</param>
        /// <returns>string.empty if successful, the name of the current user otherwise</returns>
        public override string TryLockProject(string connectionString, Guid projectGuid, Guid userGuid)
        {
            // The procedure returns an empty string when the lock is taken, and the name of the
            // user already holding the lock otherwise. The caller must compare the result with
            // string.Empty to know whether locking succeeded.
            return SqlHelper.ExecuteScalar(connectionString, "spProject_TryLockProject",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@UserGuid", userGuid)).ToString();
        }

        /// <summary>
        /// Unlocks a locked project
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">Id of the project</param>
        /// <param name="projectVersionComment">Comment (for version history)</param>
        /// <param name="userGuid">User Id making the attempt</param>
        /// <param name="forceUnlock">The force unlock.</param>
        public override void UnlockProject(string connectionString, Guid projectGuid, string projectVersionComment, Guid userGuid, bool forceUnlock)
        {
            // Any value the procedure returns is ignored. forceUnlock is passed through so the
            // procedure decides whether a lock held by another user may be released.
            SqlHelper.ExecuteScalar(connectionString, "spProject_UnlockProject",
                new SqlParameter("@ProjectGuid", projectGuid),
                new SqlParameter("@VersionComment", projectVersionComment),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@ForceUnlock", forceUnlock));
        }

        /// <summary>
        /// Get the specified project details
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">The project guid</param>
        public override DbDataReader GetProject(string connectionString, Guid projectGuid)
        {
            // @ErrorCode is passed as the constant 0 on every call.
            return SqlHelper.ExecuteReader(connectionString, "spTemplate_TemplateList",
                new SqlParameter("@TemplateGuid", projectGuid),
                new SqlParameter("@ErrorCode", 0));
        }

        /// <summary>
        /// Returns a list of project groups that are configured to display on the home page
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="userGuid">User guid to get overrides for</param>
        /// <param name="folderSearch">Search Text on Folder names</param>
        /// <param name="projectSearch">Search Text on Project Group, Project names, versions and supplier fields</param>
        /// <returns>Data reader containing list of project groups</returns>
        public override DbDataReader GetProjectGroupsFolderList(string connectionString, Guid userGuid, string folderSearch, string projectSearch)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGroup_FolderListAll",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@FolderSearch", folderSearch),
                new SqlParameter("@ProjectSearch", projectSearch));
        }

        /// <summary>
        /// Returns a list of project groups that are configured to display on the home page
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="userGuid">User guid to get overrides for</param>
        /// <param name="searchTerm">Search Text on Project Group, Project names, versions and supplier fields</param>
        /// <param name="homePageOnly">Show home page projects only</param>
        /// <returns>Data reader containing list of project groups</returns>
        public override DbDataReader GetProjectGroupsFolderList(string connectionString, Guid userGuid, string searchTerm, bool homePageOnly)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGroup_FolderListSearch",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@SearchTerm", searchTerm),
                new SqlParameter("@HomePageOnly", homePageOnly));
        }

        /// <summary>
        /// Finds user by username
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="username">Username for the user</param>
        /// <returns>Data reader containing the matching user</returns>
        public override DbDataReader FindUserByUsername(string connectionString, string username)
        {
            return SqlHelper.ExecuteReader(connectionString, "spUsers_UserByUsername",
                new SqlParameter("@UserName", username));
        }

        public override DbDataReader GetRecentProjectGroupsFolderList(string connectionString, Guid userGuid, string projectSearch)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGroup_Recent",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@ProjectSearch", projectSearch));
        }

        /// <summary>
        /// Cleanup the old crud from the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="hasAnyTransactionalLicense">Whether there is any transactional license</param>
        public override void CleanUp(string connectionString, bool hasAnyTransactionalLicense)
        {
            // The licence flag is passed through so the procedure decides which records to clean
            // up.
            SqlHelper.ExecuteNonQuery(connectionString, "spCleanup",
                new SqlParameter("@HasAnyTransactionalLicense", hasAnyTransactionalLicense));
        }

        /// <summary>
        /// Gets the list of cleanup jobs that need to be deleted
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <returns>Data reader containing a list of jobs to be deleted</returns>
        public override DbDataReader GetCleanupJobs(string connectionString)
        {
            return SqlHelper.ExecuteReader(connectionString, "spDocument_GetCleanupJobs");
        }

        /// <summary>
        /// Gets the binary of a document sequentially
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="userGuid">Guid of the user accessing the document</param>
        /// <param name="documentId">Id of the document to retrieve</param>
        /// <param name="extension">File extension of the document to retrieve</param>
        /// <returns>Data reader containing file contents</returns>
        public override DbDataReader GetDocumentStream(string connectionString, Guid userGuid, Guid documentId, string extension)
        {
            // Sequential reader: the caller must read the binary column in order and keep the
            // reader open while streaming the document.
            return SqlHelper.ExecuteSequentialReader(connectionString, "spDocument_DocumentBinary",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@DocumentId", documentId),
                new SqlParameter("@Extension", extension)
            );
        }

        /// <summary>
        /// Gets the binary of a document sequentially
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="userGuid">Guid of the user accessing the document</param>
        /// <param name="documentId">Id of the document to retrieve</param>
        /// <param name="extension">File extension of the document to retrieve</param>
        /// <returns>Data reader containing file contents</returns>
        public override Task<DbDataReader> GetDocumentStreamAsync(string connectionString, Guid userGuid, Guid documentId, string extension)
        {
            // Async form of GetDocumentStream, with the same sequential reading rules.
            return SqlHelper.ExecuteSequentialReaderAsync(connectionString, "spDocument_DocumentBinary",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@DocumentId", documentId),
                new SqlParameter("@Extension", extension)
            );
        }

        /// <summary>
        /// Inserts a new document into the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="documentId">Id of the document to insert</param>
        /// <param name="extension">File extension of the document to insert</param>
        /// <param name="jobId">Id of the job relating to the document to insert</param>
        /// <param name="userGuid">Guid of the user running the job that generated the document</param>
        /// <param name="displayName">Name of the document to insert</param>
        /// <param name="dateCreated">Time of creation of the document to insert</param>
        /// <param name="documentBinary">Binary content of the document to insert. Pass null to insert an empty document to be updated later.</param>
        /// <param name="documentLength">Size of the docuement</param>
        /// <param name="docGuid">Guid of document</param>
        /// <param name="actionOnly">True if document is for action only, false otherwise</param>
        /// <param name="repeatIndices">Repeat indices.</param>
        /// <param name="attachment">True if document is an attachment, false otherwise</param>
        /// <param name="downloadable">True if document is downloadable, false otherwise</param>
        public override Task InsertDocumentAsync(string connectionString,
            Guid documentId, string extension, Guid jobId, Guid userGuid,
            string displayName, DateTime dateCreated, Stream documentBinary,
            int documentLength, Guid docGuid, bool actionOnly, string repeatIndices, bool attachment, bool downloadable)
        {

            // Size -1 declares the parameter as varbinary(max). The value is a Stream, which
            // SqlClient reads while sending instead of needing the whole document as a byte array
            // first. A null stream becomes the empty placeholder document that is updated later,
            // as the summary describes.
            SqlParameter binaryParam = new SqlParameter("@DocumentBinary", SqlDbType.VarBinary, -1);
            binaryParam.Value = documentBinary ?? (object)DBNull.Value;

            return SqlHelper.ExecuteNonQueryAsync(connectionString, "spDocument_InsertDocument",
                new SqlParameter("@DocumentId", documentId),
                new SqlParameter("@Extension", extension),
                new SqlParameter("@JobId", jobId),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@DisplayName", displayName),
                new SqlParameter("@DateCreated", dateCreated),
                binaryParam,
                new SqlParameter("@DocumentLength", documentLength),
                new SqlParameter("@ProjectDocumentGuid", docGuid),
                new SqlParameter("@ActionOnly", actionOnly),
                new SqlParameter("@RepeatIndices", repeatIndices),
                new SqlParameter("@Attachment", attachment),
                new SqlParameter("@Downloadable", downloadable)
            );
        }

        /// <summary>
        /// Updates an existing document
        /// </summary>
        /// <param name="documentId">Id of the document to update</param>
        /// <param name="extension">File extension of the document to update</param>
        /// <param name="userGuid">Guid of the user making the update</param>
        /// <param name="documentBinary">Binary contents of the document to update</param>
        /// <param name="documentLength">Length of document</param>
        public override void UpdateDocument(string connectionString,
            Guid documentId, string extension, Guid userGuid, byte[] documentBinary, int documentLength)
        {
            // This overload takes the whole document as a byte array; the async overload below
            // streams it instead.
            SqlHelper.ExecuteNonQuery(connectionString, "spDocument_UpdateDocument",
                new SqlParameter("@DocumentId", documentId),
                new SqlParameter("@Extension", extension),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@DocumentBinary", documentBinary),
                new SqlParameter("@DocumentLength", documentLength)
            );
        }

        /// <summary>
        /// Updates an existing document
        /// </summary>
        /// <param name="documentId">Id of the document to update</param>
        /// <param name="extension">File extension of the document to update</param>
        /// <param name="userGuid">Guid of the user making the update</param>
        /// <param name="documentBinary">Binary contents of the document to update</param>
        /// <param name="documentLength">Length of document</param>
        public override Task UpdateDocumentAsync(string connectionString,
            Guid documentId, string extension, Guid userGuid, Stream documentBinary, int documentLength)
        {
            // Same varbinary(max) streaming parameter as the insert. The Stream is read while the
            // command executes, so the caller must keep it open and positioned at the start until
            // the returned task completes.
            SqlParameter binaryParam = new SqlParameter("@DocumentBinary", SqlDbType.VarBinary, -1);
            binaryParam.Value = documentBinary;

            return SqlHelper.ExecuteNonQueryAsync(connectionString, "spDocument_UpdateDocument",
                new SqlParameter("@DocumentId", documentId),
                new SqlParameter("@Extension", extension),
                new SqlParameter("@UserGuid", userGuid),
                binaryParam,
                new SqlParameter("@DocumentLength", documentLength)
            );
        }


        /// <summary>
        /// Deletes a document from the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="userGuid">Guid of the user making the request to delete</param>
        /// <param name="documentId">Id of the document to delete</param>
        public override void DeleteDocument(string connectionString, Guid userGuid, Guid documentId)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spDocument_DeleteDocument",
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@DocumentId", documentId)
            );
        }

        /// <summary>
        /// Gets the status of a project job
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="jobId">Id of the job to retrieve</param>
        /// <returns>Status of job, 0 if unknown</returns>
        public override int GetJobStatus(string connectionString, Guid jobId)
        {
            // A null or DBNull result is mapped to status 0, which callers treat as "unknown job".
            // Any other result is cast directly to int, so the procedure must return an int
            // column.
            object result = SqlHelper.ExecuteScalar(connectionString, "spJob_GetStatus",
                new SqlParameter("@JobId", jobId)
            );

            if ((result == null) || (result is DBNull))
            {
                return 0;
            }
            else
            {
                return (int)result;
            }
        }

        /// <summary>
        /// Updates the status of a job
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="jobId">Job guid to update</param>
        /// <param name="currentStatus">New status</param>
        public override void UpdateJobStatus(string connectionString, Guid jobId, int currentStatus)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spJob_UpdateStatus",
                new SqlParameter("@JobId", jobId),
                new SqlParameter("@currentStatus", currentStatus)
            );
        }

        /// <summary>
        /// Queues a new job
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="jobId">Job guid to add</param>
        /// <param name="userGuid">User guid adding</param>
        /// <param name="dateStarted">Data and time started</param>
        /// <param name="projectGroupGuid">Project group guid (if a document request)</param>
        /// <param name="logGuid">Project log guid (if a transaction)</param>
        /// <param name="jobDefinitionGuid">Job definition guid (if a template/report)</param>
        /// <param name="initialStatus">The initial status of the job</param>
        /// <param name="queueUntil">Queue until this date</param>
        public override void QueueJob(string connectionString, Guid jobId, Guid userGuid, DateTime dateStarted, Guid projectGroupGuid, Guid logGuid,
            Guid jobDefinitionGuid, int initialStatus, DateTime? queueUntil)
        {
            // Guid.Empty is the "not supplied" marker for the three optional ids: it is stored as
            // SQL NULL, never as an all-zero guid. Normally only the id that matches the job's
            // kind is set. A null queueUntil also becomes SQL NULL.
            SqlHelper.ExecuteNonQuery(connectionString, "spJob_LodgeJob",
                new SqlParameter("@JobId", jobId),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@DateStarted", dateStarted),
                new SqlParameter("@projectGroupGuid", projectGroupGuid == Guid.Empty ? DBNull.Value : (object)projectGroupGuid),
                new SqlParameter("@LogGuid", logGuid == Guid.Empty ? DBNull.Value : (object)logGuid),
                new SqlParameter("@JobDefinitionGuid", jobDefinitionGuid == Guid.Empty ? DBNull.Value : (object)jobDefinitionGuid),
                new SqlParameter("@InitialStatus", initialStatus),
                new SqlParameter("@QueueUntil", !queueUntil.HasValue ? DBNull.Value : (object)queueUntil.Value)
            );
        }

        /// <summary>
        /// Gets a list of documents for the specified job and user
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="jobId">Id of the job to retrieve documents for. Pass Guid.Empty to retrieve all.</param>
        /// <param name="userGuid">Id of the user to retrieve documents for.</param>
        /// <param name="includeAllGeneratedDocs">True for all documents, false for those which have not been actioned</param>
        /// <returns>Data reader containing document information</returns>
        public override DbDataReader GetDocuments(string connectionString, Guid jobId, Guid userGuid, bool includeAllGeneratedDocs)
        {
            // Guid.Empty selects documents from all jobs by sending SQL NULL for @JobId.
            return SqlHelper.ExecuteReader(connectionString, "spDocument_DocumentList",
                jobId == Guid.Empty ? new SqlParameter("@JobId", DBNull.Value) : new SqlParameter("@JobId", jobId),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@IncludeAllGeneratedDocs", includeAllGeneratedDocs)
            );
        }

        /// <summary>
        /// Gets a project group from the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGroupGuid">Guid of the project group to retrieve</param>
        /// <returns>Data reader containing project group information</returns>
        public override DbDataReader GetProjectGroup(string connectionString, Guid projectGroupGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGrp_ProjectGroupList",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid)
            );
        }

        /// <summary>
        /// Gets the skin for a specific project group
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGroupGuid">Guid of the project group to retrieve</param>
        /// <returns>Data reader containing skin xml</returns>
        public override DbDataReader GetProjectGroupSkin(string connectionString, Guid projectGroupGuid)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGrp_GetProjectGroupSkin",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid)
            );
        }

        /// <summary>
        /// Updates the skin for a specific project group
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGroupGuid">Guid of the project group to update</param>
        /// <param name="skinXml">Skin xml</param>
        public override void UpdateProjectGroupSkin(string connectionString, Guid projectGroupGuid, string skinXml)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_UpdateProjectGroupSkin",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid),
                new SqlParameter("@SkinXml", skinXml)
            );
        }

        /// <summary>
        /// Deletes thePGX for a project group
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGroupGuid">Guid of the project group</param>
        public override void DeleteProjectGroup(string connectionString, Guid projectGroupGuid)
        {
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_RemoveProjectGroup",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid)
            );
        }

        /// <summary>
        /// Updates a project group to the database. If the guid is equal to Guid.Empty then a new project group will be added to the database.
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGroupGuid">Project group guid. </param>
        /// <param name="helpText">Project group help text</param>
        /// <param name="allowPreview">Whether preview is allowed or not</param>
        /// <param name="allowRestart">Whether restarts are allowed or not</param>
        /// <param name="finishText">Text to display on the finish page</param>
        /// <param name="updateDocumentFields">Whether to update only document fields upon completion</param>
        /// <param name="enforceValidation">Whether to validate answers</param>
        /// <param name="hideNavigationPane">Whether to hide the navigation pane</param>
        /// <param name="enforceAvailabilityPeriod">Whether to enforce the availability period</param>
        /// <param name="publishStartDate">Earliest publish date</param>
        /// <param name="publishFinishDate">Latest publish date</param>
        /// <param name="contentGuid">Content guid to use</param>
        /// <param name="layoutGuid">Layout guid to use</param>
        /// <param name="contentVersion">Content version to use</param>
        /// <param name="layoutVersion">Layout version to use</param>
        /// <param name="folderGuid">Project group folder</param>
        /// <param name="showFormActivity">Show form activity</param>
        /// <param name="matchProjectVersion">Match content version and layout version or use latest layout version</param>
        /// <param name="offlineDataSources">Use offline data sources in preference to live</param>
        /// <param name="logPageTransitions">Log page transitions against transactions</param>
        /// <param name="skinDocument">Skin document</param>
        /// <param name="allowSave">Allow the user to save form data</param>
        /// <param name="isHomePage">Show project group in responsive portal</param>
        /// <param name="postGenerateText">Post generate text</param>
        /// <param name="troubleshootingMode">Troubleshooting mode</param>
        public override void UpdateProjectGroup(string connectionString, ref Guid projectGroupGuid, string helpText,
            bool allowPreview, bool allowRestart, string finishText, string postGenerateText, bool updateDocumentFields,
            bool enforceValidation, bool hideNavigationPane,
            bool enforceAvailabilityPeriod, DateTime? publishStartDate, DateTime? publishFinishDate, Guid contentGuid, Guid? layoutGuid,
            string contentVersion, string layoutVersion, Guid folderGuid, bool showFormActivity, bool matchProjectVersion,
            bool offlineDataSources, bool logPageTransitions, string skinDocument, bool allowSave, bool isHomePage, bool troubleshootingMode)
        {
            // projectGroupGuid is passed by ref so the group can be added when it is Guid.Empty,
            // as the summary describes. This call reads the value but never assigns it, so the ref
            // value is unchanged when the method returns.
            SqlHelper.ExecuteNonQuery(connectionString, "spProjectGrp_UpdateProjectGroup",
                new SqlParameter("@ProjectGroupGuid", projectGroupGuid),
                new SqlParameter("@HelpText", helpText),
                new SqlParameter("@AllowPreview", allowPreview),
                new SqlParameter("@AllowRestart", allowRestart),
                new SqlParameter("@WizardFinishText", finishText),
                new SqlParameter("@PostGenerateText", postGenerateText),
                new SqlParameter("@UpdateDocumentFields", updateDocumentFields),
                new SqlParameter("@EnforceValidation", enforceValidation),
                new SqlParameter("@HideNavigationPane", hideNavigationPane),
                new SqlParameter("@EnforcePublishPeriod", enforceAvailabilityPeriod),
                new SqlParameter("@PublishStartDate", !publishStartDate.HasValue ? DBNull.Value : (object)publishStartDate),
                new SqlParameter("@PublishFinishDate", !publishFinishDate.HasValue ? DBNull.Value : (object)publishFinishDate),
                new SqlParameter("@ProjectGuid", contentGuid),
                new SqlParameter("@LayoutGuid", !layoutGuid.HasValue ? DBNull.Value : (object)layoutGuid),
                new SqlParameter("@ProjectVersion", !string.IsNullOrEmpty(contentVersion) ? contentVersion : (object)DBNull.Value),
                new SqlParameter("@LayoutVersion", !string.IsNullOrEmpty(layoutVersion) ? layoutVersion : (object)DBNull.Value),
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@ShowFormActivity", showFormActivity),
                new SqlParameter("@MatchProjectVersion", matchProjectVersion),
                new SqlParameter("@OfflineDataSources", offlineDataSources),
                new SqlParameter("@LogPageTransition", logPageTransitions),
                new SqlParameter("@AllowSave", allowSave),
                new SqlParameter("@IsHomePage", isHomePage),
                new SqlParameter("@TroubleshootingMode", troubleshootingMode) ,
                new SqlParameter("@SkinXml", skinDocument)
                );
        }

        /// <summary>
        /// Maps project group identifier to Guid
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="id">The project group identifier.</param>
        /// <returns>System.Guid.</returns>
        public override Guid ProjectGroupIdToGuid(string connectionString, int id)
        {
            // A DBNull result or a missing row maps to Guid.Empty, meaning no project group has this
            // id. Any other value must be a uniqueidentifier for the cast to succeed.
            var result = SqlHelper.ExecuteScalar(connectionString, "spProjectGrp_IdToGuid", new SqlParameter("@Id", id));
            if (result == null || result == DBNull.Value) return Guid.Empty;
            return (Guid)result;
        }

        /// <summary>
        /// Gets a project group from the database
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="folderGuid">Guid of the project group folder to retrieve</param>
        /// <param name="includeRestricted">Whether restricted project groups are to be included in the response or not</param>
        /// <returns>Data reader containing project group information</returns>
        public override DbDataReader GetProjectGroupsByFolder(string connectionString, Guid folderGuid, bool includeRestricted)
        {
            return SqlHelper.ExecuteReader(connectionString, "spProjectGrp_ProjectGroupListByFolder",
                new SqlParameter("@FolderGuid", folderGuid),
                new SqlParameter("@IncludeRestricted", includeRestricted)
            );
        }

        /// <summary>
        /// Deletes the specified template
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="projectGuid">Guid of the project to delete</param>
        /// <param name="onlyChildInfo">True to remove child tables only (savepoints, logs etc) False to delete everything</param>
        public override void DeleteProject(string connectionString, Guid projectGuid, bool onlyChildInfo)
        {
            // onlyChildInfo true clears dependent rows but keeps the project itself. False deletes
            // everything.
            SqlHelper.ExecuteNonQuery(connectionString, "spTemplate_RemoveTemplate",
                new SqlParameter("@TemplateGuid", projectGuid),
                new SqlParameter("@OnlyChildInfo", onlyChildInfo)
                );
        }

        /// <summary>
        /// Determines if the database is full text enabled correctly
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <returns>True if full text, false otherwise</returns>
        public override bool IsFullTextEnabled(string connectionString)
        {
            // Convert.ToBoolean accepts a bit or an int scalar. A null result converts to false.
            return Convert.ToBoolean(SqlHelper.ExecuteScalar(connectionString, "spContent_IsFullTextEnabled"));
        }

        /// <summary>
        /// Returns the specified project log
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="logGuid">Log guid to get</param>
        /// <returns>Data reader containing the project log</returns>
        public override DbDataReader GetProjectLog(string connectionString, Guid logGuid)
        {
            // @ErrorCode is always sent as 0, matching the other list procedures.
            return SqlHelper.ExecuteReader(connectionString, "spLog_TemplateLogList",
                new SqlParameter("@LogGuid", logGuid),
                new SqlParameter("@ErrorCode", 0));
        }

        /// <summary>
		/// Returns the project logs that had the same run ID that was used to generate the output(s)
		/// </summary>
		/// <param name="runId">RunId to get</param>
		/// <returns>Data reader containing list of project logs</returns>
		public override DbDataReader GetProjectLogs(string connectionString, Guid runId)
        {
            return SqlHelper.ExecuteReader(connectionString, "spLog_TemplateLogListByRunId",
                new SqlParameter("@RunId", runId),
                new SqlParameter("@ErrorCode", 0));
        }

        /// <summary>
        /// Inserts a new project log into the log table
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        /// <param name="logGuid">Id of the project log</param>
        /// <param name="projectGroupGuid">The Id of the project group the log is associated with</param>
        /// <param name="startTime">The time the project log was initiated</param>
        /// <param name="userGuid">The Id of the user the project was run for</param>
        /// <param name="answerFile">The XML of the answer file associated with the transaction</param>
        /// <param name="actionListStateId">Timer Guid</param>
        /// <param name="runID">run identifier used to find report</param>
        /// <param name="updateRecent">True if this transaction represents the most recent for a user, false otherwise</param>
        /// <param name="loginTimeUtc">Login time of user</param>
        /// <param name="completionState">1 = Complete</param>
        public override Task InsertProjectLogAsync(string connectionString, Guid logGuid, Guid projectGroupGuid, DateTime startTime, Guid userGuid, string answerFile, bool updateRecent, Guid actionListStateId, Guid runID, DateTime? loginTimeUtc, decimal? latitude, decimal? longitude, int completionState)
        {
            // A null answer file and missing coordinates are sent as SQL NULL. The nullable login
            // time is passed as it is, without a DBNull conversion.
            return SqlHelper.ExecuteNonQueryAsync(connectionString, "spLog_InsertTemplateLog",
                new SqlParameter("@LogGuid", logGuid),
                new SqlParameter("@UserGuid", userGuid),
                new SqlParameter("@TemplateGroupGuid", projectGroupGuid),
                new SqlParameter("@StartTime", startTime),
                new SqlParameter("@AnswerFile", answerFile ?? (object)DBNull.Value),
                new SqlParameter("@UpdateRecent", updateRecent),
                new SqlParameter("@ActionListStateId", actionListStateId),
                new SqlParameter("@RunID", runID),
                new SqlParameter("@LoginTimeUtc", loginTimeUtc),
                new SqlParameter("@Latitude", latitude ?? (object)DBNull.Value),
                new SqlParameter("@Longitude", longitude ?? (object)DBNull.Value),
                new SqlParameter("@CompletionState", completionState));
        }
    }
}
