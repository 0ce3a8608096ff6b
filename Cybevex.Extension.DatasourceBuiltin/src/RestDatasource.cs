/*
 * Connects to REST services and turns their JSON responses into DataTables. There are two modes,
 * chosen by the connection string. In the first, a "swagger" key or an inline properties.Schema
 * supplies a Swagger (OpenAPI 2.0 style) definition. Its path entry for the query gives the base
 * URL, the choice of GET or POST, the response columns and the POST body fields. In the second,
 * "baseurl" plus the query as a UriTemplate is used, and an optional "postschema" JSON Schema
 * switches the call to POST. The filter criteria tree is walked three ways: plain comparison names
 * fill URI template variables, bracketed names become request headers, and other names set values
 * in a POST body.
 */
using Cybevex.Extension.Datasource;
using Cybevex.JsonHandling;
using Cybevex.Model;
using Cybevex.QAWizard;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace Cybevex.Extension.DatasourceBuiltin
{
    public class RestDatasource : DatasourceConnector
    {
        /// <summary>
        /// The Id is a fixed Guid, so changing it gives this connector a different identity to the
        /// host.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("0B0C04F4-AB43-4D0F-A22E-66DFC8489EB1"),
            Name = "REST"
        };

        /// <summary>
        /// Static, so one JsonDatasource is shared by every instance and every concurrent call. It
        /// parses responses into tables and handles schema and connection tests in non-Swagger
        /// mode.
        /// </summary>
        static JsonDatasource m_JsonDb = new JsonDatasource();

        /// <summary>
        /// Resolves the endpoint and method, binds criteria into the URI, adds headers, credentials
        /// and an optional JSON body, and sends one request. The response text is then converted
        /// either into the Swagger-derived table or through JsonDatasource. Every failure is logged
        /// in full and rethrown wrapped in a DatasourceException. This includes
        /// DatasourceExceptions raised by helpers, which therefore end up wrapped twice.
        /// </summary>
        public async override Task<DataTable> GetDataAsync(string connectionString, Query query, Model.DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            var returnValue = new DataTable();

            try
            {
                List<string> parameters = new List<string>();

                // DbConnectionStringBuilder parses "key=value;..." pairs and looks keys up
                // case-insensitively, so "Swagger" and "swagger" both select Swagger mode.
                DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                builder.ConnectionString = connectionString;

                List<DataTable> responseSchema = null;

                Uri baseUri;
                UriTemplate header;
                List<JsonField> postSchema = null;
                // Lowercase "get" is used because Swagger path items key their operations in
                // lowercase; the same lowercase form is compared against when choosing POST below.
                string methodType = HttpMethod.Get.Method.ToLowerInvariant();

                // An inline properties.Schema wins over the "swagger" key. In that case swaggerUri
                // is null, so scheme and host must come from the definition itself, because there
                // is no URI to fall back on.
                if (builder.ContainsKey("swagger") || !string.IsNullOrEmpty(properties.Schema))
                {
                    string swaggerUri = string.IsNullOrEmpty(properties.Schema) ? builder["swagger"] as string : null;
                    JObject swaggerDefinition = await GetSwaggerDefinitionAsync(swaggerUri, auth, properties);
                    GetSwaggerServiceUrlTemplate(swaggerUri, swaggerDefinition, query.DataObjectQuery, auth, out baseUri, out header);
                    // nestRepeats is true here and false in GetSchemaAsync. It is passed straight
                    // through to JsonDatasource.ListToTable.
                    GetSwaggerSchema(
                                    swaggerDefinition,
                                    query.DataObjectQuery,
                                    true,
                                    out responseSchema,
                                    out postSchema,
                                    out methodType);
                }
                else
                {
                    // The DbConnectionStringBuilder indexer throws when the key is absent, so a
                    // connection string with neither "swagger" nor "baseurl" fails here and is
                    // reported through the catch below.
                    baseUri = new Uri(builder["baseurl"] as string);
                    // The query text is the relative path template. For example,
                    // "orders/{id}?status={status}" declares a path variable id and a query
                    // variable status.
                    header = new UriTemplate(query.DataObjectQuery);

                    // A "postschema" key alone forces POST in non-Swagger mode. Its JSON Schema
                    // lists the fields that criteria may set in the body.
                    if (builder.ContainsKey("postschema"))
                    {
                        string postSchemaUrl = builder["postschema"] as string;
                        methodType = HttpMethod.Post.Method.ToLowerInvariant();
                        postSchema = new List<JsonField>();
                        string jSchemaString;
                        using (var webClient = new WebClient())
                        {
                            // The schema is downloaded synchronously and without the credentials
                            // from auth; only the data request itself gets them.
                            jSchemaString = webClient.DownloadString(postSchemaUrl);
                        }

                        // Giving the resolver the schema's own URL as BaseUri lets relative $ref
                        // entries inside it resolve against that location.
                        var schemaResolver = new JSchemaUrlResolver();
                        var jSchema = JSchema.Parse(
                                        jSchemaString,
                                        new JSchemaReaderSettings { Resolver = schemaResolver, BaseUri = new Uri(postSchemaUrl) });

                        // Flattens the schema into JsonField entries rooted at "$". BuildPostBody
                        // later matches these entries to criteria by name.
                        SchemaParsing.ParseElement("", jSchema, postSchema, "$");
                    }
                }



                foreach (string t in header.PathSegmentVariableNames)
                    parameters.Add(t);

                foreach (string t in header.QueryValueVariableNames)
                    parameters.Add(t);

                // Binds the criteria values into the template. For example, the template
                // "orders/{id}" with the comparison id = 42 yields the base address followed by
                // "orders/42".
                Uri resolvedRestPath = ApplyParameters(baseUri, header, parameters, criteria);

                string jsonData = "";

                // Cookies are disabled and gzip/deflate responses are decompressed transparently.
                // A new handler and client are created for every call.
                var httpHandler = new HttpClientHandler()
                {
                    AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate,
                    UseCookies = false
                };
                var httpClient = new HttpClient(httpHandler);

                httpClient.DefaultRequestHeaders.Add(
                    "User-Agent",
                    "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0; Talrarix) like Gecko");
                // Turning off Expect: 100-continue makes a POST send its body immediately instead
                // of waiting for the server's interim response.
                httpClient.DefaultRequestHeaders.ExpectContinue = false;
                httpClient.DefaultRequestHeaders.Add(
                    "Accept",
                    "application/json");

                using (var request = new HttpRequestMessage())
                {
                    request.RequestUri = resolvedRestPath;
                    // Must run before SendAsync, because HttpClientHandler rejects property
                    // changes such as Credentials once it has sent a request.
                    ApplyCredentials(httpHandler, httpClient, request, auth);

                    // Static headers from bracketed connection-string keys are added first, then
                    // the headers from bracketed criteria.
                    SetHeaders(request, criteria, properties, auth, builder);

                    
                    // Requests that are not POST keep HttpRequestMessage's default method, GET.
                    if (methodType == HttpMethod.Post.Method.ToLowerInvariant())
                    {
                        // The body is null when there are no criteria, no post schema, or no
                        // comparison that produced a root token. In that case the POST is sent
                        // without content.
                        string body = BuildPostBody(postSchema, criteria);                        
                        request.Method = HttpMethod.Post;
                        if (body != null)
                        {
                            request.Content = new StringContent(body, Encoding.UTF8, "application/json");
                        }
                    }

                    using (HttpResponseMessage responseMessage = await httpClient.SendAsync(request))
                    using (Stream responseStream = await responseMessage.Content.ReadAsStreamAsync())
                    {
                        // jsonData stays empty when there is no stream. The Swagger branch below
                        // then skips filling and returns an empty table that still has its
                        // columns.
                        if (responseStream != null)
                        {
                            using (StreamReader reader = new StreamReader(responseStream))
                            {
                                jsonData = await reader.ReadToEndAsync();
                            }
                        }
                    }
                }
                

                if (builder.ContainsKey("swagger") || !string.IsNullOrEmpty(properties.Schema))
                {
                    if (!string.IsNullOrEmpty(jsonData))
                    {
                        // Fills the schema-derived tables in place; responseSchema[0] is the root
                        // table returned to the caller.
                        m_JsonDb.FillDataTable(JToken.Parse(jsonData), responseSchema);
                    }
                    returnValue = responseSchema[0];
                }
                else
                {
                    // The bound URI's Fragment (the text from '#' on, or an empty string) becomes
                    // the query JsonDatasource evaluates against the response. HTTP requests never
                    // carry the fragment, so it only affects this step.
                    returnValue = await m_JsonDb.QueryDataAsync(connectionString, jsonData, new Query { DataObjectQuery = resolvedRestPath.Fragment , ObjectType = new Guid("0C0D217C-BBCB-4166-B01C-46766C201753")}, null, properties);
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Error querying REST. See the EventLog table in the database for more information", ex);
            }

            return returnValue;
        }

        /// <summary>
        /// Chooses credentials by mode. UserNameAndPassword with a username sets handler
        /// credentials, and AccessToken adds a Bearer header. Every other case, including a
        /// UserNameAndPassword with an empty username, Windows and None, falls back to the
        /// process's default credentials.
        /// </summary>
        private void ApplyCredentials(HttpClientHandler handler, HttpClient client, HttpRequestMessage request, Authentication auth)
        {
            if (auth.Mode == AuthenticationMode.UserNameAndPassword && !string.IsNullOrEmpty(auth.Username))
            {
                handler.Credentials = new NetworkCredential(auth.Username, auth.Password);
            }
            else if (auth.Mode == AuthenticationMode.AccessToken)
            {
                // A missing token is an error rather than a silent anonymous call; it is logged
                // before throwing.
                if (string.IsNullOrEmpty(auth.Token))
                {
                    LogEvent("REST data source: Access token missing", EventLevel.Errored);
                    throw new DatasourceException("Error querying REST. See the EventLog table in the database for more information");
                }
                // The header is set on this request only, not on the client's default headers.
                request.Headers.Add("Authorization", "Bearer " + auth.Token);
            }
            else
            {
                handler.Credentials = CredentialCache.DefaultCredentials;
            }
        }

        private void GetSwaggerServiceUrlTemplate(string swaggerUri, JObject swaggerDefinition, string query, Authentication auth, out Uri baseUrl, out UriTemplate restTemplate)
        {
            string scheme = null;
            string host = null;
            
            // swaggerUri is null when the definition came from properties.Schema, which leaves no
            // fallback for scheme or host.
            Uri baseUri = !string.IsNullOrEmpty(swaggerUri) ? new Uri(swaggerUri) : null;

            JArray schemes = swaggerDefinition["schemes"] as JArray;
            JToken host_token = swaggerDefinition["host"];
            JToken basePath = swaggerDefinition["basePath"];
            if (schemes != null && schemes.Count > 0)
            {
                // Prefer HTTPS scheme, if that is available
                foreach (var s in schemes)
                {
                    if (s.ToString().Equals("https", StringComparison.OrdinalIgnoreCase))
                    {
                        scheme = "https";
                        break;
                    }
                }
                // Any non-empty schemes list without "https" resolves to "http", even when the
                // listed scheme is something else.
                if (string.IsNullOrEmpty(scheme))
                {
                    scheme = "http";
                }
            }
            else if (baseUri != null)
            {
                // Fallback to inherit from the swagger URI
                scheme = baseUri.Scheme;
            }
            if (string.IsNullOrEmpty(scheme))
            {
                throw new DatasourceException(@"Scheme not specified (http or https), check Swagger definition or see https://swagger.io/docs/specification/2-0/api-host-and-base-path/ for more information.");
            }


            if (host_token != null)
            {
                host = host_token.ToString();
            }
            else if (baseUri != null)
            {
                host = baseUri.Host;
                // Keeps a non-default port. For example, a definition served from port 8080 yields
                // host "name:8080", while port 443 on https adds nothing.
                if (!baseUri.IsDefaultPort)
                {
                    host = host + ":" + baseUri.Port;
                }
            }
            if (string.IsNullOrEmpty(host))
            {
                throw new DatasourceException(@"Host not specified, check Swagger definition or see https://swagger.io/docs/specification/2-0/api-host-and-base-path/ for more information.");
            }

            baseUrl = new Uri(scheme + "://" + host);
            if (basePath != null)
            {
                Uri relativePath = new Uri(basePath.ToString(), UriKind.Relative);
                // Resolves basePath against the scheme-and-host root using standard relative URI
                // rules.
                baseUrl = new Uri(baseUrl, relativePath);
            }

            // The query is the Swagger path key itself, such as "/pets/{petId}". Swagger's {name}
            // placeholders are also UriTemplate variables.
            restTemplate = new UriTemplate(query);
        }

        /// <summary>
        /// Loads the whole result into a DataTable first, then exposes it as a reader, so nothing
        /// is streamed.
        /// </summary>
        public async override Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, Model.DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            return (await GetDataAsync(connectionString, query, criteria, auth, properties)).CreateDataReader();
        }

        /// <summary>
        /// In Swagger mode, returns the root column table derived from the path's success response,
        /// with nestRepeats false. In non-Swagger mode, delegates to JsonDatasource only when a
        /// non-empty "schema" key exists. Otherwise it returns null.
        /// </summary>
        public async override Task<DataTable> GetSchemaAsync(string connectionString, Query query, Model.DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            try
            {
                DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                builder.ConnectionString = connectionString;
                if (builder.ContainsKey("swagger") || !string.IsNullOrEmpty(properties.Schema))
                {
                    // As in GetDataAsync, an inline schema means there is no URI and the
                    // definition text comes from properties.
                    string swaggerUri = string.IsNullOrEmpty(properties.Schema) ? builder["swagger"] as string : null;
                    JObject swaggerDefinition = await GetSwaggerDefinitionAsync(swaggerUri, auth, properties);
                    GetSwaggerSchema(
                                    swaggerDefinition,
                                    query.DataObjectQuery,
                                    false,
                                    out List<DataTable> responseSchema,
                                    out List<JsonField> _,
                                    out _);
                    return responseSchema[0];
                }
                else
                {
                    //Not swagger
                    if (builder.ContainsKey("schema") && !string.IsNullOrEmpty(builder["schema"] as string))
                        return await m_JsonDb.GetSchemaAsync(connectionString, query, criteria, auth, properties);
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve REST fields", ex);
            }

            return null;
        }

        /// <summary>
        /// Loads the definition text from one of three sources, in order: inline properties.Schema,
        /// a file URI (a local path such as C:\specs\api.json counts as a file), or an HTTP GET
        /// with the same credential rules as data requests. The text is parsed into a JObject. Any
        /// failure, including a null swaggerUri with no inline schema, is logged and wrapped.
        /// </summary>
        private async Task<JObject> GetSwaggerDefinitionAsync(string swaggerUri, Authentication auth, DatasourceProperties properties)
        {
            try
            {
                string swaggerDefinition = null;

                if (!string.IsNullOrEmpty(properties.Schema))
                {
                    swaggerDefinition = properties.Schema;
                }
                else
                {
                    var uri = new Uri(swaggerUri);
                    if (uri.IsFile)
                    {
                        // For file URIs, LocalPath gives the plain file system path with URI
                        // escaping removed.
                        swaggerDefinition = File.ReadAllText(uri.LocalPath);
                    }
                    else
                    {                        
                        var httpHandler = new HttpClientHandler()
                        {
                            AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate,
                        };
                        var httpClient = new HttpClient(httpHandler);
                        httpClient.DefaultRequestHeaders.Add(
                            "User-Agent",
                            "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0; Talrarix) like Gecko");
                        httpClient.DefaultRequestHeaders.Add(
                            "Accept", 
                            "application/json");
                        httpClient.DefaultRequestHeaders.ExpectContinue = false;


                        using (var request = new HttpRequestMessage())
                        {
                            request.RequestUri = new Uri(swaggerUri);
                            ApplyCredentials(httpHandler, httpClient, request, auth);

                            using (HttpResponseMessage responseMessage = await httpClient.SendAsync(request))
                            using (Stream responseStream = await responseMessage.Content.ReadAsStreamAsync())
                            {
                                if (responseStream != null)
                                {
                                    using (StreamReader reader = new StreamReader(responseStream))
                                    {
                                        swaggerDefinition = await reader.ReadToEndAsync();
                                    }
                                }
                            }
                        }
                        
                    }
                }
                // JObject.Parse requires the document root to be a JSON object; a root array or
                // invalid JSON throws and is wrapped below.
                return JObject.Parse(swaggerDefinition);

            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve REST definition", ex);
            }
        }

        /// <summary>
        /// Finds the path whose key equals query exactly (ordinal, case-sensitive). It prefers GET
        /// and falls back to POST. For POST it collects body fields into postSchema. It then turns
        /// the first success response's schema into JsonField columns. When no path matches, or the
        /// operation has no usable schema, the outputs keep their defaults: "get", a null
        /// postSchema, and a table built from an empty field list.
        /// </summary>
        private void GetSwaggerSchema(JObject definition, string query,
                                    bool nestRepeats,
                                    out List<DataTable> responseSchema,
                                    out List<JsonField> postSchema,
                                    out string methodType)
        {
            List<JsonField> availableFields = new List<JsonField>();
            methodType = HttpMethod.Get.Method.ToLowerInvariant();
            postSchema = null;

            try
            {
                if (definition["paths"] is JObject paths)
                {
                    // Read path details
                    foreach (var path in paths)
                    {
                        // JObject enumeration follows document order, and the loop stops at the
                        // first matching key.
                        if (path.Key == query)
                        {
                            var pathDetails = path.Value as JObject;

                            JObject method = pathDetails[methodType] as JObject;
                            if (method == null)
                            {
                                // If not a GET, then try a POST
                                methodType = HttpMethod.Post.Method.ToLowerInvariant();
                                method = pathDetails[methodType] as JObject;
                            }

                            
                            // A path with neither GET nor POST yields no fields.
                            if (method == null)
                            {
                                break;
                            }

                            


                            if (methodType == HttpMethod.Post.Method.ToLowerInvariant())
                            {
                                // Is there a post body?
                                if (method["parameters"] is JArray jArray)
                                {
                                    foreach (var unresolvedField in jArray)
                                    {
                                        var jParam = (JObject)unresolvedField;

                                        // A parameter $ref such as "#/parameters/body" is
                                        // converted to "$.parameters.body" so that SelectToken can
                                        // fetch the shared parameter object.
                                        if (jParam["$ref"] != null)
                                        {
                                            // Resolve definitions for parameters
                                            jParam = (JObject)definition.SelectToken(PointerToPath(jParam["$ref"].ToString()));
                                        }

                                        if (jParam["in"].ToString() == "body")
                                        {
                                            // A new list is created for each body parameter, so
                                            // when several body parameters are declared the last
                                            // one defines postSchema.
                                            postSchema = new List<JsonField>();
                                            GetPostBodySchema(jParam, definition, postSchema);
                                        }
                                    }
                                }
                            }

                            // Ignore error responses
                            foreach (var response in method["responses"] as JObject)
                            {
                                // Only status keys starting with "2", such as "200" or "201", are
                                // used. "default" and 4xx/5xx entries are skipped, and the first
                                // success response in document order decides the schema.
                                if (response.Key.StartsWith("2"))
                                {
                                    var default_definition = (((response.Value as JObject)["schema"]) as JObject);
                                    var ref_definition = default_definition["$ref"];

                                    var resolver = new JSchemaUrlResolver();
                                    // The whole definition is parsed as a schema so that internal
                                    // references such as "#/definitions/Pet" can be resolved
                                    // against it by GetSubschema.
                                    JSchema schema = JSchema.Parse(definition.ToString(), resolver);
                                    if (ref_definition == null)
                                    {
                                        var ref_type = default_definition["type"];
                                        if (ref_type == null)
                                        {
                                            // A response schema with neither $ref nor type
                                            // contributes no columns; break leaves the responses
                                            // loop.
                                            break;
                                        }

                                        if (ref_type.ToString() == "array")
                                        {
                                            // An array of referenced items is parsed with root
                                            // "$[]", which marks every field as belonging to an
                                            // element of a top-level array.
                                            ref_definition = default_definition["items"]["$ref"];
                                            if (ref_definition != null)
                                            {
                                                schema = resolver.GetSubschema(new SchemaReference { BaseUri = new Uri("#", UriKind.RelativeOrAbsolute), SubschemaId = new Uri(ref_definition.ToString(), UriKind.RelativeOrAbsolute) },
                                                schema);

                                                SchemaParsing.ParseElement(
                                                                    "",
                                                                    schema,
                                                                    availableFields,
                                                                    "$[]");
                                                break;
                                            }
                                        }

                                        
                                        // An inline schema is addressed by its own location. For
                                        // example, the token path
                                        // "paths['/pets'].get.responses.200.schema" becomes
                                        // "#/paths/~1pets/get/responses/200/schema" through
                                        // PathToPointer. An array whose items have no $ref also
                                        // lands here, parsed from the array schema itself with
                                        // root "$".
                                        schema = resolver.GetSubschema(new SchemaReference { BaseUri = new Uri("#", UriKind.RelativeOrAbsolute), SubschemaId = new Uri("#/" + PathToPointer(default_definition.Path), UriKind.RelativeOrAbsolute) },
                                                    schema);

                                        SchemaParsing.ParseElement(
                                                        "",
                                                        schema,
                                                        availableFields,
                                                        "$");
                                        break;

                                    }

                                    // A direct $ref such as "#/definitions/Pet" is resolved and
                                    // parsed with root "$".
                                    schema = resolver.GetSubschema(new SchemaReference { BaseUri = new Uri("#", UriKind.RelativeOrAbsolute), SubschemaId = new Uri(ref_definition.ToString(), UriKind.RelativeOrAbsolute) },
                                                    schema);

                                    SchemaParsing.ParseElement("",
                                                        schema,
                                                        availableFields,
                                                        "$");
                                    break;
                                }
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve JSON fields", ex);
            }

            // Runs even when nothing matched, so callers always receive a list whose first table
            // exists.
            responseSchema = JsonDatasource.ListToTable(availableFields, nestRepeats);
        }

        /// <summary>
        /// Builds an empty DataTable whose string columns name every filter field the caller may
        /// set. These are path and query variables, bracketed header names, and body fields. The
        /// names use the same conventions that ApplyParametersRecursive, ApplyHeadersRecursive and
        /// BuildPostBodyRecursive read back. DataColumnCollection rejects duplicate names, so a
        /// parameter declared both at path level and at operation level throws, and the error is
        /// wrapped below.
        /// </summary>
        public async override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            DataTable currentTable = new DataTable();

            try
            {
                DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                builder.ConnectionString = connectionString;

                if (builder.ContainsKey("swagger") || !string.IsNullOrEmpty(properties.Schema))
                {
                    string swaggerUri = string.IsNullOrEmpty(properties.Schema) ? builder["swagger"] as string : null;
                    JObject definition = await GetSwaggerDefinitionAsync(swaggerUri, auth, properties);

                    // Read path details
                    if (definition["paths"] is JObject paths)
                    {
                        foreach (var path in paths)
                        {
                            if (path.Key == query.DataObjectQuery)
                            {
                                var pathDetails = path.Value as JObject;

                                // The literal "get" and "post" are the same keys GetSwaggerSchema
                                // produces from HttpMethod.
                                JObject method = pathDetails["get"] as JObject;
                                if (method == null)
                                {
                                    // Try POST
                                    method = pathDetails["post"] as JObject;
                                }
                                if (method == null)
                                {
                                    break;
                                }

                                // Add parameters
                                if (pathDetails["parameters"] is JArray jArrayPathLevel)
                                {
                                    foreach (var unresolvedField in jArrayPathLevel)
                                    {
                                        var jParam = (JObject)unresolvedField;

                                        if (jParam["$ref"] != null)
                                        {
                                            // Resolve definitions for parameters
                                            jParam = (JObject)definition.SelectToken(PointerToPath(jParam["$ref"].ToString()));
                                        }

                                        if (jParam["in"].ToString() == "path" || jParam["in"].ToString() == "query")
                                        {
                                            currentTable.Columns.Add(new DataColumn(jParam["name"].ToString(), typeof(string)));
                                        }
                                        else if (jParam["in"].ToString() == "header")
                                        {
                                            // Brackets mark header parameters.
                                            // ApplyHeadersRecursive strips them and sends the
                                            // remainder as the header name.
                                            currentTable.Columns.Add(new DataColumn("[" + jParam["name"].ToString() + "]", typeof(string)));
                                        }
                                    }
                                }

                                // Add parameters
                                if (method["parameters"] is JArray jArray)
                                {
                                    foreach (var unresolvedField in jArray)
                                    {
                                        var jParam = (JObject)unresolvedField;

                                        if (jParam["$ref"] != null)
                                        {
                                            // Resolve definitions for parameters
                                            jParam = (JObject)definition.SelectToken(PointerToPath(jParam["$ref"].ToString()));
                                        }

                                        if (jParam["in"].ToString() == "path" || jParam["in"].ToString() == "query")
                                        {
                                            currentTable.Columns.Add(new DataColumn(jParam["name"].ToString(), typeof(string)));
                                        }
                                        else if (jParam["in"].ToString() == "header")
                                        {
                                            currentTable.Columns.Add(new DataColumn("[" + jParam["name"].ToString() + "]", typeof(string)));
                                        }
                                        else if (jParam["in"].ToString() == "body")
                                        {
                                            List<JsonField> availableFields = new List<JsonField>();
                                            // Body fields are listed by their flattened JsonField
                                            // names, which BuildPostBodyRecursive later matches
                                            // exactly.
                                            GetPostBodySchema(jParam, definition, availableFields);

                                            foreach (JsonField field in availableFields)
                                            {
                                                currentTable.Columns.Add(new DataColumn(field.Name, typeof(string)));
                                            }
                                        }
                                    }
                                }                                

                                break;
                            }
                        }
                    }

                    return currentTable;
                }
                else
                {
                    UriTemplate header;
                    header = new UriTemplate(query.DataObjectQuery);

                    // In non-Swagger mode, the template variables become filter fields: path
                    // variables first, then query variables.
                    foreach (var t in header.PathSegmentVariableNames)
                    {
                        currentTable.Columns.Add(new DataColumn(t, typeof(string)));
                    }

                    foreach (var t in header.QueryValueVariableNames)
                    {
                        currentTable.Columns.Add(new DataColumn(t, typeof(string)));
                    }

                    // The post schema is fetched and flattened the same way as in GetDataAsync, so
                    // the field names offered here match the ones the body builder looks up.
                    if (builder.ContainsKey("postschema"))
                    {
                        string postSchemaUrl = builder["postschema"] as string;
                        List<JsonField> postSchema = new List<JsonField>();

                        string jSchemaString;
                        using (var webClient = new WebClient())
                        {
                            jSchemaString = webClient.DownloadString(postSchemaUrl);
                        }

                        var schemaResolver = new JSchemaUrlResolver();
                        var jSchema = JSchema.Parse(
                                        jSchemaString,
                                        new JSchemaReaderSettings { Resolver = schemaResolver, BaseUri = new Uri(postSchemaUrl) });

                        SchemaParsing.ParseElement("", jSchema, postSchema, "$");

                        foreach (var field in postSchema)
                        {
                            currentTable.Columns.Add(new DataColumn(field.Name, typeof(string)));
                        }
                    }

                    return currentTable;
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve REST parameters", ex);
            }
        }

        /// <summary>
        /// Exposes a single object type; its Guid is the one TestConnectionAsync passes to
        /// ObjectListAsync.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            return new ObjectType[] { new ObjectType(new Guid("246313A9-D6F1-4D7A-8D80-932AE751FFAA"), "Method", false) };
        }


        /// <summary>
        /// In Swagger mode, the connection counts as working when the definition loads and lists at
        /// least one GET or POST path. Load errors are logged and rethrown rather than reported as
        /// false. Non-Swagger connections are tested by JsonDatasource.
        /// </summary>
        public async override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = connectionString;
            if (builder.ContainsKey("swagger") || !string.IsNullOrEmpty(properties.Schema))
            {
                bool success = false;
                try
                {
                    var objects = await ObjectListAsync(connectionString, string.Empty, new Guid("246313A9-D6F1-4D7A-8D80-932AE751FFAA"), auth, properties);
                    if (objects.Length > 0)
                    {
                        success = true;
                    }
                }
                catch (Exception ex)
                {
                    LogEvent(ex.ToString(), EventLevel.Errored);
                    throw ex;
                }

                return success;
            }
            else
            {
                return await m_JsonDb.TestConnectionAsync(connectionString, auth, properties);
            }
        }

        /// <summary>
        /// Lists the path keys that start with prefixText (ordinal, so case-sensitive; an empty
        /// prefix matches all) and define a GET or POST operation. Each such path is listed once,
        /// thanks to the break. Non-Swagger connections have no discoverable paths and return an
        /// empty array.
        /// </summary>
        public async override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = connectionString;
            if (builder.ContainsKey("swagger") || !string.IsNullOrEmpty(properties.Schema))
            {
                List<string> uris = new List<string>();
                string swaggerUri = string.IsNullOrEmpty(properties.Schema) ? builder["swagger"] as string : null;
                var definition = await GetSwaggerDefinitionAsync(swaggerUri, auth, properties);

                foreach (var path in definition["paths"] as JObject)
                {
                    if (path.Key.StartsWith(prefixText, StringComparison.Ordinal))
                    {
                        foreach (var method in path.Value as JObject)
                        {
                            // Path-item keys such as "parameters" or "put" are skipped; only
                            // lowercase "get" and "post" qualify.
                            if (method.Key == HttpMethod.Get.Method.ToLowerInvariant() || method.Key == HttpMethod.Post.Method.ToLowerInvariant())
                            {
                                uris.Add(path.Key);
                                break;
                            }
                        }
                    }
                }
                return uris.ToArray();
            }
            else
            {
                return new string[0];
            }
        }

        /// <summary>
        /// Only equality is offered, because every comparison ends up as a literal URI value,
        /// header value or body value.
        /// </summary>
        public override List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            return new List<ComparisonType>() { ComparisonType.Equals };
        }

        /// <summary>
        /// Collects the criteria values into a name/value collection and binds them into the
        /// template against the base address. Null criteria bind nothing. Errors are logged and
        /// rethrown unchanged.
        /// </summary>
        private Uri ApplyParameters(Uri baseAddress, UriTemplate restpath, List<string> parameters, Model.DataFilter criteria)
        {
            var parameterValues = new NameValueCollection();

             try
             {
                 if (criteria != null)
                 {
                     ApplyParametersRecursive(criteria, parameterValues);
                 }
                 
                return restpath.BindByName(baseAddress, parameterValues);
              }
              catch (Exception ex)
              {
                  LogEvent(ex.ToString(), EventLevel.Errored);
                  throw;
              }
        }

        /// <summary>
        /// Flattens the filter tree. AllOf and AnyOf are treated alike, so every comparison
        /// anywhere in the tree contributes. Names starting with "$.", "$[]" (body fields) or "["
        /// (headers) are left for the other builders, as are null values. Adding the same name
        /// twice keeps both values, which NameValueCollection returns comma-joined when read by
        /// key; for example, status=a and status=b read as "a,b".
        /// </summary>
        protected void ApplyParametersRecursive(Model.DataFilter criteria, NameValueCollection parameterValues)
        {
            if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
            {
                foreach (var subfilter in criteria.SubFilters)
                    ApplyParametersRecursive(subfilter, parameterValues);
            }
            else if (criteria.DataFilterType == ClauseType.Comparison)
            {
                if (criteria.FieldValue != null
                    && !criteria.FieldName.StartsWith("$.", StringComparison.Ordinal)
                    && !criteria.FieldName.StartsWith("$[]", StringComparison.Ordinal)
                    && !criteria.FieldName.StartsWith("[", StringComparison.Ordinal))
                {
                    parameterValues.Add(criteria.FieldName, criteria.FieldValue);
                }
            }
        }

        /// <summary>
        /// Null criteria add no headers. Errors are logged and rethrown unchanged.
        /// </summary>
        private void ApplyHeaders(HttpRequestMessage request, Model.DataFilter criteria)
        {
            try
            {
                if (criteria != null)
                {
                    ApplyHeadersRecursive(request, criteria);
                }

            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw;
            }
        }

        /// <summary>
        /// Walks the filter tree the same way as ApplyParametersRecursive. A comparison named
        /// "[X-Api-Key]" with value "abc" adds the request header X-Api-Key: abc. Content headers
        /// such as Content-Type cannot be added to request headers and make Headers.Add throw.
        /// </summary>
        protected void ApplyHeadersRecursive(HttpRequestMessage request, Model.DataFilter criteria)
        {
            if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
            {
                foreach (var subfilter in criteria.SubFilters)
                    ApplyHeadersRecursive(request, subfilter);
            }
            else if (criteria.DataFilterType == ClauseType.Comparison)
            {
                if (criteria.FieldValue != null
                    && criteria.FieldName.StartsWith("[", StringComparison.Ordinal)
                    && criteria.FieldName.EndsWith("]", StringComparison.Ordinal))
                {
                    request.Headers.Add(criteria.FieldName.Substring(1, criteria.FieldName.Length - 2), criteria.FieldValue);
                }
            }
        }

        /// <summary>
        /// Turns a local JSON pointer into a JSONPath for SelectToken. For example,
        /// "#/parameters/limit" becomes "$.parameters.limit".
        /// </summary>
        private string PointerToPath(string path)
        {
            return path.Replace("#/", "$.").Replace('/', '.');
        }

        /// <summary>
        /// Turns a Newtonsoft token path into a JSON pointer body. '/' is escaped as "~1", brackets
        /// and dots become separators, and quotes are dropped. For example, "paths['/a'].post"
        /// becomes "paths/~1a/post".
        /// </summary>
        private string PathToPointer(string path)
        {
            return path.Replace("/", "~1").Replace("[", "/").Replace("]", "").Replace(".", "/").Replace("'", "");
        }

        /// <summary>
        /// rootToken only becomes non-null through SchemaParsing.FindToken, which receives it by
        /// reference. If no comparison produces a root, this returns null and the request is sent
        /// without a body.
        /// </summary>
        private string BuildPostBody(List<JsonField> postSchema, Model.DataFilter criteria)
        {
            JToken rootToken = null;
            if (criteria != null && postSchema != null)
            {
                BuildPostBodyRecursive(ref rootToken, criteria, postSchema);
            }
            return rootToken == null ? null : rootToken.ToString();
        }

        /// <summary>
        /// Walks the filter tree like the other builders, skipping bracketed header names and null
        /// values. For each remaining comparison, it locates the token for the field name. The
        /// value is converted using the type of the post-schema field with the same name; when no
        /// such field exists, a null type is passed.
        /// </summary>
        private void BuildPostBodyRecursive(ref JToken root, Model.DataFilter criteria, List<JsonField> availableFields)
        {
            if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
            {
                foreach (var subfilter in criteria.SubFilters)
                {
                    BuildPostBodyRecursive(ref root, subfilter, availableFields);
                }
            }
            else if (criteria.DataFilterType == ClauseType.Comparison)
            {
                if (criteria.FieldValue != null && !criteria.FieldName.StartsWith("[", StringComparison.Ordinal))
                {
                    JToken token = SchemaParsing.FindToken(ref root, criteria.FieldName);
                    JsonField field = availableFields.FirstOrDefault(fld => fld.Name == criteria.FieldName);

                    JValue value = SchemaParsing.ObjectToSchemaValue(criteria.FieldValue, field?.GetFieldType());

                    if (token != null)
                    {
                        if (token.Type == JTokenType.Property)
                        {
                            var prop = (JProperty)token;
                            // For a property, the converted value replaces whatever the property
                            // held.
                            prop.Value = value;
                        }
                        else if (token.Type == JTokenType.Array)
                        {
                            //Currently only support appending at end of array
                            var toAppend = (JArray)token;
                            // For an array token, the last element is overwritten. Token types
                            // other than property or array are left untouched.
                            toAppend[toAppend.Count - 1] = value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resolves a body parameter's schema and flattens it into fields. The three forms mirror
        /// the response handling in GetSwaggerSchema: $ref, an array of referenced items with root
        /// "$[]", and an inline typed schema located by its own path. A schema with neither $ref
        /// nor type adds nothing.
        /// </summary>
        private void GetPostBodySchema(JObject jParam, JObject definition, List<JsonField> fields)
        {
            var schemaParam = jParam["schema"] as JObject;
            var ref_definition = schemaParam["$ref"];

            var resolver = new JSchemaUrlResolver();
            JSchema schema = JSchema.Parse(definition.ToString(), resolver);
            if (ref_definition == null)
            {
                var ref_type = schemaParam["type"];
                if (ref_type != null)
                {
                    if (ref_type.ToString() == "array")
                    {
                        ref_definition = schemaParam["items"]["$ref"];
                        if (ref_definition != null)
                        {
                            schema = resolver.GetSubschema(new SchemaReference { BaseUri = new Uri("#", UriKind.RelativeOrAbsolute), SubschemaId = new Uri(ref_definition.ToString(), UriKind.RelativeOrAbsolute) },
    schema);

                            SchemaParsing.ParseElement(
                                                "",
                                                schema,
                                                fields,
                                                "$[]");
                            return;
                        }
                    }

                    schema = resolver.GetSubschema(new SchemaReference { BaseUri = new Uri("#", UriKind.RelativeOrAbsolute), SubschemaId = new Uri("#/" + PathToPointer(schemaParam.Path), UriKind.RelativeOrAbsolute) },
                                        schema);

                    SchemaParsing.ParseElement(
                                    "",
                                    schema,
                                    fields,
                                    "$");
                    return;

                }
            }
            else
            {
                schema = resolver.GetSubschema(new SchemaReference { BaseUri = new Uri("#", UriKind.RelativeOrAbsolute), SubschemaId = new Uri(ref_definition.ToString(), UriKind.RelativeOrAbsolute) },
                                                schema);

                SchemaParsing.ParseElement(
                                "",
                                schema,
                                fields,
                                "$");
            }
        }

        /// <summary>
        /// Virtual, so subclasses can add or replace headers. Connection-string keys written as
        /// "[Name]=value" become static headers on every request, and bracketed criteria are added
        /// after them. When both supply the same header, the request carries both values.
        /// </summary>
        protected virtual void SetHeaders(
                                    HttpRequestMessage request,
                                    Model.DataFilter criteria, 
                                    DatasourceProperties properties, 
                                    Authentication auth, 
                                    DbConnectionStringBuilder builder)
        {

            foreach (string key in builder.Keys)
            {
                if (key.StartsWith("[", StringComparison.Ordinal)
                    && key.EndsWith("]", StringComparison.Ordinal))
                {
                    // The builder stores parsed connection-string values as strings, so the cast
                    // holds for keys that came from ConnectionString.
                    request.Headers.Add(key.Substring(1, key.Length - 2), (string)builder[key]);
                }
            }

            ApplyHeaders(request, criteria);
        }

        /// <summary>
        /// Windows and None are accepted, but ApplyCredentials handles both by sending the
        /// process's default credentials.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode> { AuthenticationMode.None, AuthenticationMode.UserNameAndPassword, AuthenticationMode.Windows, AuthenticationMode.AccessToken };
        }

        /// <summary>
        /// Each entry point treats a non-empty properties.Schema as the Swagger definition text.
        /// </summary>
        public override bool AllowSchema()
        {
            return true;
        }
    }
}
