/*
 * Stores, reads, lists and deletes job documents. Each body is kept either gzip-compressed in the
 * database or uncompressed as a file under a temp document folder, chosen per call by whether
 * GlobalOptionsController.GetTempDocFolder returns an empty string. Files live at
 * folder/jobGuid/documentId+extension, so the write, read and save paths must all build that same
 * path. SaveDocumentsAsync places generated files and then calls InsertAsync for each one.
 * GetStream and GetStreamAsync hand back a readable stream from whichever store is active, and the
 * caller owns and must dispose that stream.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.IO.Compression;
using System.Threading.Tasks;
using Cybevex.Common;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using Newtonsoft.Json;

namespace Cybevex.Controller
{
    public class DocumentController
    {
        /// <summary>
        /// Inserts the document row. With a null stream the row gets an empty body and a length of
        /// zero, which is how SaveDocumentsAsync records documents kept in the temp folder.
        /// </summary>
        public static async Task InsertAsync(Guid documentId, string extension, Guid jobId, Guid userGuid, string displayName, DateTime dateCreated, Stream documentStream, Guid docGuid, bool actionOnly, string repeatIndices, bool attachment, bool downloadable)
        {
            var ms = new SlicedMemoryStream();
            int documentLength = 0;
            if (documentStream != null)
            {
                // leaveOpen is true so ms survives disposing the gzip stream, and that dispose is
                // what flushes the final compressed block into ms.
                using (var compressedzipStream = new GZipStream(ms, CompressionMode.Compress, true))
                {
                    await documentStream.CopyToAsync(compressedzipStream);
                    // The stored length is the uncompressed size of the source read through
                    // Length, so the source stream must be seekable or Length throws.
                    documentLength = (int)documentStream.Length;
                }
                // Rewind so the data service reads the compressed bytes from the start rather than
                // from the end of what was written.
                ms.Position = 0;
            }

            await DataService.Instance().InsertDocumentAsync(DbUtils.Conn(), documentId, extension, jobId, userGuid, displayName, dateCreated, ms, documentLength, docGuid, actionOnly, repeatIndices, attachment, downloadable);
        }

        /// <summary>
        /// Replaces a document's content. With no temp folder it is gzip-compressed into the
        /// database; otherwise raw bytes overwrite folder/jobGuid/documentId+extension, whose
        /// directory must already exist or WriteAllBytes throws.
        /// </summary>
        public static void Update(Guid documentId, string extension, Guid userGuid, byte[] documentBinary, Guid jobGuid)
        {
            var docFolder = GlobalOptionsController.GetTempDocFolder(false);
            if (docFolder == "")
            {
                byte[] binData;
                var ms = new SlicedMemoryStream();
                using (var compressedzipStream = new GZipStream(ms,
                  CompressionMode.Compress, true))
                {
                    compressedzipStream.Write(documentBinary, 0, documentBinary.Length);
                    // Closing here writes the gzip footer before ToArray copies the buffer;
                    // without it the stored data would be truncated.
                    compressedzipStream.Close();
                }
                binData = ms.ToArray();

                // The uncompressed size is passed alongside the compressed bytes, matching what
                // InsertAsync stores.
                DataService.Instance().UpdateDocument(DbUtils.Conn(), documentId, extension, userGuid, binData, documentBinary.Length);
            }
            else
            {
                File.WriteAllBytes(docFolder + "/" + jobGuid.ToString() + "/" + documentId + extension, documentBinary);
            }
        }

        /// <summary>
        /// Stream form of Update. The source is read to its end and its Length gives the
        /// uncompressed size, so it must be seekable.
        /// </summary>
        public static async Task UpdateAsync(Guid documentId, string extension, Guid userGuid, Stream documentBinary, Guid jobGuid)
        {
            string tempDocFolder = GlobalOptionsController.GetTempDocFolder(false);

            if (tempDocFolder == "")
            {
                var ms = new SlicedMemoryStream();
                using (var compressedzipStream = new GZipStream(ms, CompressionMode.Compress, true))
                {
                    await documentBinary.CopyToAsync(compressedzipStream);
                    compressedzipStream.Close();
                }

                ms.Position = 0;
                await DataService.Instance().UpdateDocumentAsync(DbUtils.Conn(), documentId, extension, userGuid, ms, (int)documentBinary.Length);
            }
            else
            {
                var outPath = tempDocFolder + "/" + jobGuid.ToString() + "/" + documentId + extension;
                // FileMode.Create truncates an existing file, so shorter new content leaves no
                // trailing bytes from the old version.
                using (var fs = new FileStream(outPath, FileMode.Create, FileAccess.Write, FileShare.Read, 4096, true))
                {
                    await documentBinary.CopyToAsync(fs);
                }
            }
        }

        /// <summary>
        /// documentLength receives the uncompressed size: the stored length column in database
        /// mode, or the file length in folder mode. When no database row is found it keeps the
        /// caller's value.
        /// </summary>
        public static Stream GetStream(Guid userGuid, Guid documentId, string extension, Guid jobId, ref int documentLength)
        {
            string docFolder = GlobalOptionsController.GetTempDocFolder(false);
            if (docFolder == "")
            {
                return GetBinaryStream(userGuid, documentId, extension, ref documentLength);
            }
            else
            {
                // A missing file makes File.OpenRead throw FileNotFoundException, whereas database
                // mode returns null for a missing document.
                var fs = File.OpenRead(docFolder + "/" + jobId.ToString() + "/" + documentId + extension);
                documentLength = (int)fs.Length;
                return fs;
            }
        }

        /// <summary>
        /// Unlike GetStream this reports no length, and its database branch decides only on whether
        /// a row was found.
        /// </summary>
        public static async Task<Stream> GetStreamAsync(Guid userGuid, Guid documentId, string extension, Guid jobId)
        {
            string tempDocFolder = GlobalOptionsController.GetTempDocFolder(false);
            if (tempDocFolder == "")
            {
                return await GetBinaryStreamAsync(userGuid, documentId, extension);
            }
            else
            {
                var fs = File.OpenRead(tempDocFolder + "/" + jobId.ToString() + "/" + documentId + extension);
                return fs;
            }
        }

        /// <summary>
        /// Returns a decompressing stream over column 0 of the first row, or null when there is no
        /// row or the stored length in column 1 is zero.
        /// </summary>
        private static Stream GetBinaryStream(Guid userGuid, Guid documentId, string extension, ref int documentLength)
        {
            Stream compressedDocStream = null;
            using (var dr = DataService.Instance().GetDocumentStream(DbUtils.Conn(), userGuid, documentId, extension))
            {
                if (dr.Read())
                {
                    compressedDocStream = DbUtils.ReadStream(dr, 0);
                    documentLength = dr.GetInt32(1);
                }
            }
            if (documentLength > 0 && compressedDocStream != null)
            {
                // leaveOpen is false, so disposing the returned stream also disposes the
                // compressed source stream.
                return new GZipStream(compressedDocStream, CompressionMode.Decompress, false);
            }
            return null;
        }

        private static async Task<Stream> GetBinaryStreamAsync(Guid userGuid, Guid documentId, string extension)
        {
            Stream compressedDocStream = null;
            using (var dr = await DataService.Instance().GetDocumentStreamAsync(DbUtils.Conn(), userGuid, documentId, extension))
            {
                if (await dr.ReadAsync())
                {
                    compressedDocStream = DbUtils.ReadStream(dr, 0);
                }
            }
            // A row whose stored length is zero still yields a stream here, since the length
            // column is not read on this path.
            if (compressedDocStream != null)
            {
                return new GZipStream(compressedDocStream, CompressionMode.Decompress, false);
            }
            return null;
        }

        public static DocumentCollection GetDocumentsByJobId(Guid jobId, Guid userGuid)
        {
            return GetDocumentsByJobId(jobId, userGuid, false);
        }

        /// <summary>
        /// Builds one Document per row returned for the job. includeAllGeneratedDocs is passed
        /// straight to the data service, and the two-argument overload passes false.
        /// </summary>
        public static DocumentCollection GetDocumentsByJobId(Guid jobId, Guid userGuid, bool includeAllGeneratedDocs)
        {

            var theseDocs = new DocumentCollection();
            using (DbDataReader dr = DataService.Instance().GetDocuments(DbUtils.Conn(), jobId, userGuid, includeAllGeneratedDocs))
            {
                while (dr.Read())
                {
                    Document thisDocInfo = new Document();
                    thisDocInfo.DocumentId = DbUtils.ToGuid(dr["DocumentId"]);
                    thisDocInfo.Extension = dr["Extension"].ToString();
                    thisDocInfo.DisplayName = dr["DisplayName"].ToString();
                    thisDocInfo.ProjectDocumentGuid = DbUtils.ToGuid(dr["ProjectDocumentGuid"]);
                    thisDocInfo.DateCreatedUtc = DbUtils.ToUtcDate(dr["DateCreated"]);
                    thisDocInfo.JobId = DbUtils.ToGuid(dr["JobId"]);
                    thisDocInfo.ProjectName = dr["ProjectName"].ToString();
                    thisDocInfo.ActionOnly = DbUtils.ToBool(dr["ActionOnly"]);
                    thisDocInfo.Downloadable = DbUtils.ToBool(dr["Downloadable"]);

                    // RepeatIndices holds a JSON object mapping Guid keys to ints. A database null
                    // leaves the property at its default.
                    if (dr["RepeatIndices"] != DBNull.Value)
                    {
                        thisDocInfo.RepeatIndices = JsonConvert.DeserializeObject<Dictionary<Guid, int>>(dr["RepeatIndices"].ToString());
                    }

                    theseDocs.Add(thisDocInfo);
                }
            }
            return theseDocs;
        }

        /// <summary>
        /// Collects the JobId of every row the data service returns, parsed from its text form, so
        /// a value that is not a Guid throws FormatException.
        /// </summary>
        public static List<Guid> GetCleanupJobs()
        {
            var jobSet = new List<Guid>();
            using (DbDataReader dr = DataService.Instance().GetCleanupJobs(DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    jobSet.Add(new Guid(dr["JobId"].ToString()));
                }
            }
            return jobSet;
        }

        public static void Delete(Guid userGuid, Guid documentId)
        {
            DataService.Instance().DeleteDocument(DbUtils.Conn(), userGuid, documentId);
        }

        /// <summary>
        /// Places each generated file and inserts a row for it, passing the dictionary key on as
        /// docGuid. The document id is parsed from the file name, so names must be a Guid followed
        /// by an extension or new Guid throws.
        /// </summary>
        public static async Task SaveDocumentsAsync(Dictionary<Guid, List<GeneratedFile>> documentSet, Guid jobGuid, Guid userGuid, bool deleteOriginalFiles = false)
        {
            string tempDocFolder = GlobalOptionsController.GetTempDocFolder(false);
            string docDirectory = "";
            if (!string.IsNullOrEmpty(tempDocFolder))
            {
                // CreateDirectory also succeeds when the directory exists, and creating it here
                // lets later Update calls write into the same job folder.
                docDirectory = Directory.CreateDirectory(tempDocFolder + "/" + jobGuid.ToString()).FullName;
            }

            foreach (var docKvp in documentSet)
            {
                foreach (var createdDoc in docKvp.Value)
                {
                    Stream docStream = null;
                    if (string.IsNullOrEmpty(tempDocFolder))
                    {
                        // In database mode the original file is streamed straight into
                        // InsertAsync, opened for async reads and left readable by others.
                        docStream = new FileStream(createdDoc.FileName, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, true);
                    }
                    else
                    {
                        // The original file name is kept, so two inputs with the same name land on
                        // the same path and the later one replaces the earlier.
                        var newDocLocation = docDirectory + "/" + Path.GetFileName(createdDoc.FileName);
                        using (var source = File.Open(createdDoc.FileName, FileMode.Open))
                        {
                            using (var destination = File.Create(newDocLocation))
                            {
                                await source.CopyToAsync(destination);
                            }
                        }
                        if (deleteOriginalFiles)
                        {
                            System.IO.File.Delete(createdDoc.FileName);
                        }
                        // FileName is repointed at the copy, so the id and extension below, and
                        // the caller's object, refer to the new location.
                        createdDoc.FileName = newDocLocation;
                    }

                    // docStream is still null in folder mode, so that row is inserted with no body
                    // and length zero.
                    await InsertAsync(new Guid(Path.GetFileNameWithoutExtension(createdDoc.FileName)), Functions.SafeGetExtension(createdDoc.FileName), jobGuid, userGuid, createdDoc.DisplayName, DateTime.UtcNow, docStream, docKvp.Key, createdDoc.ActionOnly, JsonConvert.SerializeObject(createdDoc.RepeatIndices), createdDoc.Attachment, createdDoc.Downloadable);

                    // Disposal and optional deletion of the original run only in database mode,
                    // after the insert has read the stream. Errors here are swallowed so the
                    // remaining files are still saved.
                    try
                    {
                        if (string.IsNullOrEmpty(tempDocFolder))
                        {
                            docStream.Dispose();

                            if (deleteOriginalFiles)
                            {
                                File.Delete(createdDoc.FileName);
                            }
                        }
                    }
                    catch
                    {
                    }
                    docStream = null;
                }
            }
        }
    }
}
