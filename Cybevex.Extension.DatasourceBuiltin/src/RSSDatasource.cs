/*
 * Fetches an RSS feed over HTTP, parses it as XML and flattens each item element into a row of a
 * seven-column string DataTable. GetDataAsync calls GetXml, which sets credentials by
 * authentication mode, buffers the response body and decodes it with the encoding GetFeedEncoding
 * picks. The text is then parsed and queried item by item into the table that BuildSchema also
 * returns for schema requests. Connection testing reuses GetXml, and all work runs synchronously,
 * so every returned Task is already completed.
 */
using Cybevex.Controller;
using Cybevex.Extension.Datasource;
using System.Data;
using System.IO;
using System.Net;
using System.Xml;
using System.Threading.Tasks;
using System.Collections.Generic;
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Provides a standard RSS feed datasource for use in Cybevex Talrarix.
    /// </summary>
    public class RSSDatasource : DatasourceConnector
    {
        /// <summary>
        /// Returns a DataTable from the RSS feed specified in <paramref name="connectionString"/>.
        /// </summary>
        /// <param name="connectionString">The url of the feed to retrieve.</param>
        /// <param name="query">The method name.</param>
        /// <param name="criteria">Not used.</param>
        /// <param name="auth">Authentication used for fetching the feed.</param>
        public override Task<DataTable> GetDataAsync(string connectionString, Query query, Model.DataFilter criteria, Authentication auth, QAWizard.DatasourceProperties properties)
        {
            XmlDocument outputXmlDoc = new XmlDocument();
            DataTable outputDt = null;
            XmlNode oneNode = null;

            // The whole feed is fetched into a string before parsing. Malformed XML makes Load
            // throw, and that exception leaves this method uncaught.
            using (var reader = XmlReader.Create(new StringReader(GetXml(connectionString, auth)), XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
            {
                outputXmlDoc.Load(reader);
            }

            XmlNamespaceManager namespaceMgr = new XmlNamespaceManager(outputXmlDoc.NameTable);
            // The dc prefix must be registered before the dc:creator lookup below. Without it,
            // SelectSingleNode throws an XPathException for an undefined prefix.
            namespaceMgr.AddNamespace("dc", "http://purl.org/dc/elements/1.1/");

            outputDt = BuildSchema();

            // BeginLoadData suspends notifications, index maintenance and constraint checks while
            // rows are added, and EndLoadData turns them back on.
            outputDt.BeginLoadData();
            // The //item path matches item elements at any depth but only in no namespace. Items
            // under a default namespace are not matched, so such a feed yields an empty table.
            foreach (XmlNode item in outputXmlDoc.SelectNodes("//item"))
            {
                // A blank row is added first and then read back by index to be filled. A column
                // whose element is missing stays DBNull.
                outputDt.Rows.Add(outputDt.NewRow());
                DataRow row = outputDt.Rows[outputDt.Rows.Count - 1];
                // Lookups are relative to the item and return only the first match. For example,
                // an item with two category elements gives only the first one's text.
                oneNode = item.SelectSingleNode("title");
                if (oneNode != null)
                {
                    // InnerText joins all descendant text, so a CDATA description yields its raw
                    // HTML markup as a string.
                    row["title"] = oneNode.InnerText;
                }
                oneNode = item.SelectSingleNode("pubDate");
                if (oneNode != null)
                {
                    row["pubDate"] = oneNode.InnerText;
                }
                oneNode = item.SelectSingleNode("guid");
                if (oneNode != null)
                {
                    row["guid"] = oneNode.InnerText;
                }
                // The plain author element wins, and dc:creator is tried only when it is absent.
                oneNode = item.SelectSingleNode("author");
                if (oneNode != null)
                {
                    row["author"] = oneNode.InnerText;
                }
                else
                {
                    oneNode = item.SelectSingleNode("dc:creator", namespaceMgr);
                    if (oneNode != null)
                    {
                        row["author"] = oneNode.InnerText;
                    }
                }
                oneNode = item.SelectSingleNode("category");
                if (oneNode != null)
                {
                    row["category"] = oneNode.InnerText;
                }
                oneNode = item.SelectSingleNode("link");
                if (oneNode != null)
                {
                    row["link"] = oneNode.InnerText;
                }
                oneNode = item.SelectSingleNode("description");
                if (oneNode != null)
                {
                    row["description"] = oneNode.InnerText;
                }
            }
            outputDt.EndLoadData();

            return Task.FromResult(outputDt);
        }

        public async override Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, Model.DataFilter criteria, Authentication auth, QAWizard.DatasourceProperties properties)
        {
            // The whole table is built first and then exposed as a DataTableReader, so nothing is
            // streamed.
            return (await GetDataAsync(connectionString, query, criteria, auth, properties)).CreateDataReader();
        }

        public override Task<DataTable> GetSchemaAsync(string connectionString, Query query, Model.DataFilter criteria, Authentication auth, QAWizard.DatasourceProperties properties)
        {
            // The schema needs no network access and has the same columns as the data table, with
            // no rows.
            return Task.FromResult(BuildSchema());
        }


        /// <summary>
        /// Builds the schema for the RSS connector
        /// </summary>
        private DataTable BuildSchema()
        {
            return new DataTable()
            {
                Columns = {
                    { "title", typeof (String) },
                    { "pubDate", typeof (String) },
                    { "guid", typeof (String) },
                    { "author", typeof (String) },
                    { "category", typeof (String) },
                    { "link", typeof (String) },
                    { "description", typeof (String) }
                }
            };
        }

        public override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, QAWizard.DatasourceProperties properties)
        {
            // No filter fields are offered, which matches GetDataAsync ignoring criteria.
            return Task.FromResult(new DataTable());
        }

        /// <summary>
        /// Returns the raw xml string from the feed
        /// </summary>
        /// <param name="url">The url of the feed</param>
        /// <param name="auth">Authentication used for fetching the data</param>
        private string GetXml(string url, Authentication auth)
        {
            HttpWebRequest requestObj = null;
            String result = null;           

            try
            {
                // A malformed or unsupported url makes Create throw, and a non-HTTP scheme such as
                // file makes the cast throw. Both are wrapped in a DatasourceException.
                requestObj = (HttpWebRequest)WebRequest.Create(url);
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Invalid url", ex);
            }

            requestObj.Method = "GET";

            // auth must not be null. Any non-Windows mode with a username gets Basic credentials,
            // Windows mode gets the process's default credentials, and everything else sends none.
            if (auth.Mode != AuthenticationMode.Windows && !string.IsNullOrEmpty(auth.Username))
            {
                // The cache entry is keyed on this url and the Basic scheme, so the credential is
                // offered only to a Basic challenge for that URI prefix.
                CredentialCache cache = new CredentialCache
                        {
                            { new Uri(url), "Basic", new NetworkCredential(auth.Username, auth.Password) }
                        };
                requestObj.Credentials = cache;
            }
            else if (auth.Mode == AuthenticationMode.Windows)
            {
                requestObj.Credentials = CredentialCache.DefaultCredentials;
            }
            else
            {
                requestObj.UseDefaultCredentials = false;
                requestObj.Credentials = null;
            }
            
            try
            {
                // GetResponse throws a WebException for a non-success status, and it propagates to
                // the caller.
                using (var responseObj = (HttpWebResponse)requestObj.GetResponse())
                {
                    using (var responseStream = responseObj.GetResponseStream())
                    {
                        // The response body is decoded by the charset the server declares, else by
                        // the XML encoding declaration; a byte-order mark takes precedence.
                        using (var buffer = new MemoryStream())
                        {
                            // The body is buffered so its leading bytes can be inspected for an
                            // encoding declaration before it is decoded.
                            responseStream.CopyTo(buffer);
                            byte[] body = buffer.ToArray();
                            using (var reader = new StreamReader(new MemoryStream(body), GetFeedEncoding(responseObj.ContentType, body), true))
                            {
                                result = reader.ReadToEnd();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return result;
        }

        private static Encoding GetFeedEncoding(string contentType, byte[] body)
        {
            // The header's charset takes priority. For "text/xml; charset=\"ISO-8859-1\"", group 1
            // is ISO-8859-1, since the optional quote is skipped and the capture stops at a quote,
            // semicolon or space.
            Match match = Regex.Match(contentType ?? "", @"charset\s*=\s*""?([^"";\s]+)", RegexOptions.IgnoreCase);
            if (!match.Success)
            {
                // Only the first 256 bytes are read as ASCII to find the prolog. For <?xml
                // version="1.0" encoding="windows-1252"?>, the value captured is windows-1252.
                string prolog = Encoding.ASCII.GetString(body, 0, Math.Min(body.Length, 256));
                match = Regex.Match(prolog, @"<\?xml[^>]*?encoding\s*=\s*[""']([^""']+)[""']");
            }
            if (match.Success)
            {
                try
                {
                    // An unrecognised name throws an ArgumentException, which is swallowed so the
                    // UTF-8 fallback applies.
                    return Encoding.GetEncoding(match.Groups[1].Value);
                }
                catch (ArgumentException)
                {
                }
            }
            // The false only controls writing a byte-order mark, so it has no effect on reading.
            return new UTF8Encoding(false);
        }

        public override ObjectType[] ObjectTypes()
        {
            return new ObjectType[] { new ObjectType(new Guid("F7394584-7DDE-4A7F-9DD0-E7CC3E8B2CD3"), "Method", false) };
        }

        public override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, QAWizard.DatasourceProperties properties)
        {
            bool isValid = false;

            isValid = false;
            try
            {
                // The feed is downloaded but not parsed, so a reachable non-XML response still
                // counts as valid. A failure surfaces as an exception rather than a false result.
                GetXml(connectionString, auth);
                isValid = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return Task.FromResult(isValid);
        }

        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, QAWizard.DatasourceProperties properties)
        {
            // prefixText and objectType are ignored, and the single fixed name is always returned.
            return Task.FromResult(new string[] { "RSS" });
        }

        /// <summary>
        /// Gets the extension information.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("95901647-E8EF-431E-A4EB-A90927FDDFD6"),
            Name = "RSS Feed"
        };

        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            // These modes map onto the branches in GetXml. UserNameAndPassword with an empty
            // username sends no credentials, just like None.
            return new List<AuthenticationMode>()
            {
                AuthenticationMode.None,
                AuthenticationMode.UserNameAndPassword,
                AuthenticationMode.Windows
            };

        }

    }
}
