/*
 * Runs SOAP operations described by a WSDL and returns their results as DataTables. The WSDL comes
 * from stored schema text or is discovered at the connection URL, and its schemas are compiled
 * into an XmlSchemaSet. That schema set lets the code list an operation's input or output fields
 * and map namespace URIs to prefixes. To fetch data, the query is split into operation and XPath,
 * a SOAP envelope is built from the filter values, and the request is posted. The response is
 * checked for a fault and then loaded into the row layout from ListToTable, with nested child
 * tables for hierarchical results. Descriptions must be loaded before the schema set, and the
 * schema set before the namespace maps, because each step reads the one before.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Services.Description;
using System.Xml;
using System.Xml.Linq;
using System.IO;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.Controller;
using System.Web.Services.Discovery;
using Talrarix.XmlHandling;
using System.Threading.Tasks;
using System.Data;
using System.Xml.Serialization;
using System.Xml.Schema;
using Message = System.Web.Services.Description.Message;
namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Datasource that calls SOAP services. Inherited helpers such as ParseElement, ListToTable,
    /// PrepareData, ApplyCriteria, SetColumnValue and LogEvent turn schema elements into fields and
    /// fill rows.
    /// </summary>
    public class WebserviceDatasource : XmlSchemaBase
    {
        /// <summary>
        /// Identity reported to the host, with a fixed Guid and the display name "Web Service".
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity() { Id = new Guid("B994FF80-3384-4EF4-9E65-843C18E657FA"), Name = "Web Service" };
        /// <summary>
        /// Used as a field and column name for an element's own text, for example when the query
        /// XPath points at the element itself or a child table holds plain values.
        /// </summary>
        private const string TEXTNODE = "text()";
        /// <summary>
        /// Default identifiers for the two object types. The virtual properties below parse these
        /// on every read.
        /// </summary>
        private const string HIERARCHICAL_METHOD_GUID = "59BE7ADE-889E-4FC6-BF1B-C3EB49A690C1";
        private const string METHOD_GUID = "EB9A43D2-C6E5-4C39-A24F-9BC420072739";
        /// <summary>
        /// Hierarchical Method's GUID that's retrieved from DB or default is used
        /// </summary>
        protected virtual Guid HierarchicalMethodGuid
        {
            // Compared with query.ObjectType throughout to decide whether repeated elements become
            // nested child tables. A subclass can override it to return a different identifier.
            get
            {
                return new Guid(HIERARCHICAL_METHOD_GUID);
            }
        }
            
            /// <summary>
        /// Method's GUID that's retrieved from DB or default is used
        /// </summary>
        protected virtual Guid MethodGuid
        {
            // Passed as the object type whenever the request body is built, so input fields are
            // always read with the non-hierarchical rules.
            get
            {
                return new Guid(METHOD_GUID);
            }
        }

        /// <summary>
        /// Runs synchronously and wraps the table with Task.FromResult, so errors reach the caller
        /// as thrown exceptions, not as a faulted task. Every failure after the URL step is logged
        /// and rewrapped as a DatasourceException.
        /// </summary>
        public override Task<System.Data.DataTable> GetDataAsync(string connectionString, Cybevex.Extension.Datasource.Query query, Cybevex.Model.DataFilter criteria, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {
            string strRequest = null;
            List<ServiceDescription> sds = null;
            HttpWebRequest srq = null;
            HttpWebResponse response = null;
            string responseData = null;
            XmlDocument dataDoc = new XmlDocument();
            List<DataTable> dataTables = null;
            string operation = null;
            string xpath = null;
            string messageNamespace = "";
            string url = "";
            // Example: "GetOrders\Order\Line" gives operation "GetOrders" and xpath "Order\Line".
            // A null query leaves both null.
            SplitQuery(query.DataObjectQuery, ref operation, ref xpath);

            // Returns null when no service description was found. The URL lookup below then fails
            // inside the try block and is reported as "Invalid url".
            sds = CreateDescriptions(connectionString, auth, properties);

            try
            {
                // Uses the soap:address location of the first service port when the WSDL has one,
                // and otherwise posts to the connection string itself.
                url = GetAddressLocation(sds, connectionString);
                srq = (HttpWebRequest)HttpWebRequest.Create(url);
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Invalid url", ex);
            }

            // SOAP 1.1 style request: an XML content type plus a quoted SOAPAction header taken
            // from the operation's binding, which is an empty pair of quotes when the operation
            // has no action.
            srq.ContentType = "text/xml; charset=utf-8";
            srq.Headers.Add("SOAPAction", "\"" + GetSoapAction(sds, operation) + "\"");
            srq.Method = "POST";
            // Same credential rules as WSDL discovery: a username gives explicit credentials, and
            // otherwise the process's default credentials are used.
            srq.Credentials = GetRequestCredentials(url, auth);
            srq.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
            srq.UserAgent = "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0; Talrarix) like Gecko"; 
            // Sends the body together with the headers instead of waiting for an interim 100
            // Continue reply from the server.
            srq.ServicePoint.Expect100Continue = false;

            try
            {
                // Compiled here because the global element lookups in GetWebServiceSchema and the
                // namespace maps below both need the full set.
                XmlSchemaSet schemaSet = GetSchemaInfo(properties, auth, connectionString, sds);

                // Two maps are built because prefix collisions are resolved differently for input
                // (request building) and output (column naming).
                Dictionary<string, string> inputNamespaces = GetNamespaces(schemaSet, sds, true);
                Dictionary<string, string> outputNamespaces = GetNamespaces(schemaSet, sds, false);

                strRequest = BuildSoapEnvelope(sds, connectionString, operation, criteria, auth, inputNamespaces, schemaSet);
                byte[] bytes = Encoding.UTF8.GetBytes(strRequest);
                // ContentLength must be set before the request stream is opened. It uses the UTF-8
                // byte count, which is larger than the string length for non-ASCII text.
                srq.ContentLength = bytes.Length;

                //Send the Request
                Stream requestStream = srq.GetRequestStream();
                requestStream.Write(bytes, 0, bytes.Length);
                requestStream.Close();

                //Get the response
                try
                {
                    // A ProtocolError (an HTTP error status such as 500) still carries a body,
                    // often a SOAP fault. It is kept so that CheckForSoapFault can turn it into a
                    // SoapException. Other failures, such as DNS or timeout errors, are rethrown.
                    response = (HttpWebResponse)srq.GetResponse();
                }
                catch (WebException ex)
                {
                    if (ex.Status == WebExceptionStatus.ProtocolError)
                    {
                        response = (HttpWebResponse)ex.Response;
                    }
                    else
                    {
                        throw;
                    }
                }

                Stream receivedStream = response.GetResponseStream();
                StreamReader srd = new StreamReader(receivedStream);
                List<XmlField> schemaNames = new List<XmlField>();
                // The whole body is read into memory before parsing, because PrepareData works on
                // the complete text.
                responseData = srd.ReadToEnd();
                receivedStream.Close();

                // The response text goes through PrepareData before it is parsed, and the reader
                // uses the helper's restricted settings that still allow character entities.
                using (var reader = XmlReader.Create(new System.IO.StringReader(PrepareData(connectionString, responseData)), XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                {
                    dataDoc.Load(reader);
                }

                //Get the schema
                GetWebServiceSchema(query.ObjectType,   sds, operation, xpath, false, ref messageNamespace, schemaNames, new List<string>(), outputNamespaces, schemaSet, new List<string>());

                // For hierarchical queries both flags are set, so repeated elements get their own
                // tables. The first table in the result is the main one, and the others serve as
                // templates for nested cells.
                dataTables = ListToTable(schemaNames, query.ObjectType == HierarchicalMethodGuid, query.ObjectType == HierarchicalMethodGuid);


                // FillDataTable raises a SoapException when the envelope contains a Fault. The
                // first catch below handles it so that the fault detail XML gets into the log.
                FillDataTable(dataDoc.DocumentElement, dataTables, outputNamespaces, xpath, criteria);
            }
            catch (System.Web.Services.Protocols.SoapException ex)
            {
                string moreInfo = "";

                if (ex.Detail != null)
                {
                    moreInfo = ex.Detail.OuterXml;
                }

                // The log entry holds the fault detail XML (when present) followed by the full
                // exception text.
                moreInfo += "\r\n\r\n" + ex.ToString();
                LogEvent(moreInfo, EventLevel.Errored);

                throw new DatasourceException("Error querying web service", ex);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);

                throw new DatasourceException("Error querying web service", ex);
            }

            // Only the main table is returned. Child tables reach the caller as cell values inside
            // it.
            return Task.FromResult(dataTables[0]);
        }

        public override async Task<System.Data.IDataReader> GetDataReaderAsync(string connectionString, Query query, Cybevex.Model.DataFilter criteria, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {
            // Runs the full web service call and exposes the returned table through a forward-only
            // reader.
            return (await GetDataAsync(connectionString, query, criteria, auth, properties)).CreateDataReader();
        }

        /// <summary>
        /// Describes the result columns without calling the service: only the WSDL and schemas are
        /// read. Child tables are not expanded (first flag false), but the hierarchical flag still
        /// shapes the layout.
        /// </summary>
        public override Task<System.Data.DataTable> GetSchemaAsync(string connectionString, Query query, Cybevex.Model.DataFilter criteria, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {
            List<ServiceDescription> sds = null;
            List<XmlField> schemaNames = new List<XmlField>();

            string operation = null;
            string xpath = null;
            string messageNamespace = "";

            //Split operation and xpath
            SplitQuery(query.DataObjectQuery, ref operation, ref xpath);
            sds = CreateDescriptions(connectionString, auth, properties);

            try
            {
                XmlSchemaSet schemaInfo = GetSchemaInfo(properties, auth, connectionString, sds);

                Dictionary<string, string> outputNamespaces = GetNamespaces(schemaInfo, sds, false);

                // Field names are trimmed to the query XPath exactly as in GetDataAsync, so the
                // columns match what a data call would return.
                GetWebServiceSchema(query.ObjectType, sds, operation, xpath, false, ref messageNamespace, schemaNames, new List<string>(), outputNamespaces, schemaInfo, new List<string>());
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve web service fields", ex);
            }

            return Task.FromResult(ListToTable(schemaNames, false, query.ObjectType == HierarchicalMethodGuid)[0]);
        }

        /// <summary>
        /// Lists the operation's input parameters as filterable fields. Values set on these fields
        /// are written into the request body by CreateParamNodesRecursive.
        /// </summary>
        public override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {         
            List<ServiceDescription> sds = null;
            List<XmlField> schemaNames = new List<XmlField>();

            string operation = null;
            string xpath = null;
            string messageNamespace = "";

            //Split operation and xpath
            SplitQuery(query.DataObjectQuery, ref operation, ref xpath);
            sds = CreateDescriptions(connectionString, auth, properties);
            // The XPath only applies to the response, so it is cleared and the whole input message
            // is listed.
            xpath = "";

            try
            {
                XmlSchemaSet schemaInfo = GetSchemaInfo(properties, auth, connectionString, sds);

                Dictionary<string, string> inputNamespaces = GetNamespaces(schemaInfo, sds, true);

                GetWebServiceSchema(query.ObjectType, sds, operation, xpath, true, ref messageNamespace, schemaNames, new List<string>(), inputNamespaces, schemaInfo, new List<string>());

                // Extra key fields are listed for filtering but skipped when the request body is
                // built.
                schemaNames.AddRange(AdditionalKeyFields(connectionString, query.ObjectType));
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);

                throw new DatasourceException("Unable to retrieve web service parameters", ex);
            }

            return Task.FromResult(ListToTable(schemaNames, false, query.ObjectType == HierarchicalMethodGuid)[0]);
        }
        /// <summary>
        /// Override to specify additional fields to include when filtering.
        /// </summary>
        /// <param name="objectType">Method or Hierarchical Method guid.</param>
        /// <returns>List of Available fields.</returns>
        public virtual List<XmlField> AdditionalKeyFields(string connectionString, Guid objectType)
        {
            return new List<XmlField>();
        }
        /// <summary>
        /// Stored WSDL text in properties.Schema takes precedence over contacting the URL. Returns
        /// the list of descriptions, or null when none were found.
        /// </summary>
        private List<ServiceDescription> CreateDescriptions(string url, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {
            List<ServiceDescription> sds = new List<ServiceDescription>();

            try
            {
                if (!string.IsNullOrEmpty(properties.Schema))
                {
                    using (System.IO.StringReader sr = new System.IO.StringReader(properties.Schema))
                    {
                        ServiceDescription sd = new ServiceDescription();
                        // The newly created instance is discarded; the description parsed from the
                        // stored text replaces it.
                        sd = ServiceDescription.Read(sr);
                        sds.Add(sd);
                    }
                }
                else
                {
                    DiscoveryClientProtocol dcp = new DiscoveryClientProtocol()
                    {
                        Credentials = GetRequestCredentials(url, auth),
                        EnableDecompression = true,
                        UserAgent = "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0; Talrarix) like Gecko"
                    };
                    // ResolveAll follows the references found by DiscoverAny, so imported WSDL
                    // documents are loaded too. Only entries that are ServiceDescriptions are
                    // kept, and standalone schema documents are ignored here.
                    dcp.DiscoverAny(url);

                    dcp.ResolveAll();

                    foreach (DictionaryEntry d in dcp.Documents)
                    {
                        if (d.Value is ServiceDescription)
                        {
                            sds.Add((ServiceDescription)d.Value);
                        }
                    }
                }

                if (sds.Count > 0)
                {
                    return sds;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

        }
        /// <summary>
        /// Walks the named operation's input or output message and fills availableFields. It
        /// returns the root element name of the request and reports the message namespace through
        /// the ref parameter. A part without an element (type-based) becomes one field named after
        /// the part, and the root becomes the operation name. An element part is expanded by
        /// ParseElement from the compiled schema set.
        /// </summary>
        private string GetWebServiceSchema(Guid objectType, List<ServiceDescription> srvDescriptions, string operationName, string xpath, bool input, ref string messageNamespace, List<XmlField> availableFields, List<string> multiValueFields, Dictionary<string, string> namespaces, XmlSchemaSet schemaSet, List<string> optionalFields)
        {
            Binding soapBinding = GetSoapBinding(srvDescriptions);
            string rootNodeName = "";
            bool isHierarchicalData = objectType == HierarchicalMethodGuid;

            if (soapBinding != null)
            {
                foreach (OperationBinding ob in soapBinding.Operations)
                {
                    // Operation names are compared case-sensitively, and only the first matching
                    // binding operation is processed because of the break.
                    if (operationName == ob.Name)
                    {
                        Operation portOperation = GetPortOperation(srvDescriptions, ob.Name);

                        Message m = null;

                        //For each type of message
                        if (input)
                        {
                            m = GetMessage(srvDescriptions, portOperation.Messages.Input.Message.Name);
                        }
                        else
                        {
                            m = GetMessage(srvDescriptions, portOperation.Messages.Output.Message.Name);
                        }

                        //Get output variables
                        foreach (MessagePart mp in m.Parts)
                        {
                            //create db parameter
                            XmlSchemaElement schemaElement = null;

                            if (mp.Element.IsEmpty == true)
                            {
                                messageNamespace = m.ServiceDescription.TargetNamespace;
                                rootNodeName = operationName;
                                availableFields.Add(new XmlField(mp.Name, "", true, false));
                            }
                            else
                            {
                                messageNamespace = mp.Element.Namespace;
                                rootNodeName = mp.Element.Name;

                                // The lookup uses the part's qualified element name. It relies on
                                // the schema set having been compiled by GetSchemaInfo, so that
                                // GlobalElements is populated.
                                schemaElement = ((XmlSchemaElement)(schemaSet.GlobalElements[mp.Element]));

                                ParseElement(schemaSet, schemaElement, mp.Element.Namespace, availableFields, multiValueFields, "", namespaces, optionalFields, false, false);
                            }
                        }

                        break;
                    }
                }
            }

            // For Hierarchical data display only the main record
            // (other records would be included in the tables created from the first record) 
            string fieldName;
            // Removes container entries whose next field lies beneath them. Example: ["Order",
            // "Order\Id"] drops "Order". The loop runs backward so that removals never shift
            // entries not yet visited. For hierarchical queries, repeated containers are kept
            // because they become child tables.
            for (int i = availableFields.Count - 2; i >= 0; i--)
            {
                // skip only if availableFields[i] is not a list or it's not for method
                if (!(isHierarchicalData && availableFields[i].IsRepeated))
                {
                    fieldName = availableFields[i] == null ? "" : availableFields[i].Name;
                    if (availableFields[i + 1].Name.StartsWith(fieldName + "\\"))
                    {
                        availableFields.RemoveAt(i);
                    }
                }
            }

            //Cut down to main data bit
            if (!string.IsNullOrEmpty(xpath))
            {
                fieldName = "";
                for (int i = availableFields.Count - 1; i >= 0; i--)
                {
                    fieldName = availableFields[i] == null ? "" : availableFields[i].Name;

                    if (fieldName == xpath)
                    {
                        availableFields[i].Name = TEXTNODE;
                    }
                    else if (fieldName.StartsWith(xpath + "\\") || fieldName.StartsWith(xpath + "."))
                    {
                        // The VisualBasic Replace call with start 1 and count 1 replaces only the
                        // first occurrence, and CompareMethod.Text matches the prefix
                        // case-insensitively.
                        availableFields[i].Name = Microsoft.VisualBasic.Strings.Replace(availableFields[i].Name, xpath + "\\", "", 1, 1, Microsoft.VisualBasic.CompareMethod.Text);
                        availableFields[i].Name = Microsoft.VisualBasic.Strings.Replace(availableFields[i].Name, xpath + ".", ".", 1, 1, Microsoft.VisualBasic.CompareMethod.Text);
                    }
                    else
                    {
                        availableFields.RemoveAt(i);
                    }
                }
            }

            return rootNodeName;
        }
        /// <summary>
        /// Returns the first binding in any description that carries a SoapBinding extension. The
        /// exact type comparison means a subclass such as Soap12Binding does not match.
        /// </summary>
        private Binding GetSoapBinding(List<ServiceDescription> serviceDescriptions)
        {
            //Enumerate through all service descriptions
            foreach (ServiceDescription sd in serviceDescriptions)
            {
                //Fetch binding information
                foreach (Binding binding in sd.Bindings)
                {
                    //Enumerate through extensions, looking for <soap:binding
                    foreach (object sdfe in binding.Extensions)
                    {
                        //Did we find the binding?
                        if (sdfe.GetType() == typeof(System.Web.Services.Description.SoapBinding))
                        {
                            return binding;
                        }
                    }
                }
            }

            return null;
        }
        /// <summary>
        /// Only the first portType of each description is searched, so an operation defined in a
        /// later portType is not found and null is returned.
        /// </summary>
        private Operation GetPortOperation(List<ServiceDescription> sds, string name)
        {
            // Search through the portTypes for a matching operation
            foreach (ServiceDescription sd in sds)
            {
                if (sd.PortTypes.Count > 0)
                {
                    foreach (Operation op in sd.PortTypes[0].Operations)
                    {
                        if (op.Name == name)
                        {
                            return op;
                        }
                    }
                }
            }

            return null;
        }
        /// <summary>
        /// Matches on the message name alone, ignoring its namespace, and takes the first
        /// description that defines it.
        /// </summary>
        private Message GetMessage(List<ServiceDescription> srvDescriptions, string inputMessageName)
        {
            foreach (ServiceDescription sd in srvDescriptions)
            {
                if (sd.Messages[inputMessageName] != null)
                {
                    return sd.Messages[inputMessageName];
                }
            }

            throw new System.ApplicationException("No message definitions found in WSDL");
        }
        /// <summary>
        /// Builds the full request text. With a filter, the parameter tree comes from
        /// CreateParamNodes. Without one, only the root name and namespace are looked up and an
        /// empty root element is sent. The envelope binds the paramns prefix to the message
        /// namespace.
        /// </summary>
        private string BuildSoapEnvelope(List<ServiceDescription> srvDescriptions, string connectionString, string query, Cybevex.Model.DataFilter criteria, Authentication auth, Dictionary<string, string> namespaces, XmlSchemaSet schemaSet)
        {
            //Build Data to send
            string footer = null;
            string srvRequest = "";

            XmlDocument paramNodes = new XmlDocument();
            string paramNamespace = null;
            string rootName = query;

            if(criteria != null)
            {                
                paramNodes = CreateParamNodes(MethodGuid, srvDescriptions, query, ref paramNamespace, ref rootName, criteria, connectionString, namespaces, schemaSet);
            }
            else
            {
                // Called only for its return value and the namespace ref; the field list it fills
                // is discarded.
                rootName = GetWebServiceSchema(MethodGuid, srvDescriptions, query, "", true, ref paramNamespace, new List<XmlField>(), new List<string>(), namespaces, schemaSet, new List<string>());
            }

            //Build Request
            string strRequest = "<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
                               "<soap:Envelope xmlns:" + "xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:" + "xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:" +
                               "soap=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:" +
                               "paramns=\"" + paramNamespace + "\">" + BuildSoapHeader(connectionString, query, criteria, auth) + "<soap:Body>";
            footer = "</soap:Body></soap:Envelope>";

            //<snippet id="SoapBody">
            if ((paramNodes.DocumentElement != null))
            {
                XmlElement xmlBody = paramNodes.DocumentElement; //Use to inspect Talrarix NET XML
                if (!string.IsNullOrEmpty(paramNamespace))
                {
                    // Puts every unqualified, unmarked element into the message namespace, so the
                    // parameters match document/literal schemas.
                    xmlBody = PrefixNodesRecursive(xmlBody, paramNamespace);
                }
                // InnerXml drops the placeholder params wrapper. Example: params holding Id=5
                // under root GetOrders gives
                // "<paramns:GetOrders><paramns:Id>5</paramns:Id></paramns:GetOrders>".
                srvRequest = string.Format("<paramns:{0}>{1}</paramns:{0}>", rootName, xmlBody.InnerXml);
            }
            else
            {
                srvRequest = string.Format("<paramns:{0}></paramns:{0}>", rootName);
            }
            //</snippet>

            srvRequest = srvRequest.Replace(" blankns=\"blankns\"", "");

            return strRequest + srvRequest + footer;
        }
        /// <summary>
        /// Only AccessToken mode adds a header: the token text is placed as-is inside a WS-Security
        /// element, so it must already be valid XML. Other modes return an empty string. A missing
        /// token is logged and the request is aborted.
        /// </summary>
        protected virtual string BuildSoapHeader(string connectionString, string query, Cybevex.Model.DataFilter criteria, Authentication auth)
        {
            var retVal = "";

            if (auth.Mode == AuthenticationMode.AccessToken)
            {
                if (string.IsNullOrEmpty(auth.Token))
                {
                    LogEvent("Webservice data source: Access token missing", EventLevel.Errored);
                    throw new DatasourceException("Error querying Webservice. See the EventLog table in the database for more information");
                }

                retVal = @"<soap:Header><wsse:Security xmlns:wsse=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">" + auth.Token + @"</wsse:Security></soap:Header>";
            }

            return retVal;
        }
        /// <summary>
        /// Builds the request parameters in three steps: an empty skeleton from the input fields,
        /// then filter values written into it, then removal of optional nodes that stayed empty.
        /// Values must be written before the cleanup, or every optional node would be seen as
        /// empty.
        /// </summary>
        private XmlDocument CreateParamNodes(Guid objectType, List<ServiceDescription> srvDescriptions, string operation, ref string paramsNamespace, ref string rootName, DataFilter criteria, string connectionString, Dictionary<string, string> namespaces, XmlSchemaSet schemaInfo)
        {
            XmlDocument paramNodes = new XmlDocument();
            List<XmlField> paramNames = new List<XmlField>();
            List<string> multiValueFields = new List<string>();
            XmlNamespaceManager ns = null;
            List<string> optionalFields = new List<string>();

            // The placeholder root, which every field path is created under and every filter XPath
            // is selected from.
            using (var reader = XmlReader.Create(new System.IO.StringReader("<params></params>"), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
            {
                paramNodes.Load(reader);
            }

            //Get Schema
            rootName = GetWebServiceSchema(objectType, srvDescriptions, operation, "", true, ref paramsNamespace, paramNames, multiValueFields, namespaces, schemaInfo, optionalFields);

            //Create param nodes
            ns = GetNamespace(paramNodes.NameTable, namespaces);

            foreach (XmlField path in paramNames)
            {
                if (!string.IsNullOrEmpty(path.Name) && !path.Name.StartsWith("["))
                {
                    // The attribute suffix is looked for only after the last prefix colon, so a
                    // dot earlier in the path is not taken as the attribute separator. Example:
                    // "ns1:Order\ns1:Id.type" is cut to "ns1:Order\ns1:Id".
                    int startAttr = path.Name.LastIndexOf(':');
                    if( startAttr == -1) {
                        startAttr = 0;
                    }
                    int dotPos = path.Name.IndexOf('.', startAttr);
                    if (dotPos > -1)
                    {
                        // remove attribute name from the path
                        path.Name = path.Name.Substring(0, dotPos);   
                    }
                    // Both this loop and CreateParamNode change the XmlField names in place, so
                    // paramNames no longer holds the full paths afterwards.
                    CreateParamNode(paramNodes.DocumentElement, path, ns);
                }
            }

            //Remove empty optional nodes
            List<string> extraKeyFieldNames = new List<string>();
            foreach (XmlField xf in this.AdditionalKeyFields(connectionString, objectType))
            {
                extraKeyFieldNames.Add(xf.Name);
            }

            // Extra key fields are excluded so that values used only for filtering are not written
            // into the SOAP body.
            CreateParamNodesRecursive(criteria, paramNodes, multiValueFields, ns, extraKeyFieldNames);
            CleanseOptionalNodeRecursive(paramNodes, optionalFields, "");

            return paramNodes;
        }
        /// <summary>
        /// AllOf and AnyOf are handled the same way: every sub-filter's value is written. For a
        /// comparison, only the field and value are used, and the comparison operator is not read
        /// here.
        /// </summary>
        private void CreateParamNodesRecursive(DataFilter criteria, XmlDocument @params, List<string> multiValuefields, XmlNamespaceManager ns, List<string> extraKeyFields)
        {
            if (criteria.DataFilterType == ClauseType.AllOf ||
                criteria.DataFilterType == ClauseType.AnyOf)
            {
                foreach (DataFilter subFilter in criteria.SubFilters)
                {
                    CreateParamNodesRecursive(subFilter, @params, multiValuefields, ns, extraKeyFields);
                }
            }
            else if (criteria.DataFilterType == ClauseType.Comparison)
            {
                string fieldName = criteria.FieldName;

                if (!string.IsNullOrEmpty(fieldName) && !fieldName.StartsWith("[") && !extraKeyFields.Contains(fieldName))
                {
                    //Create param nodes & set value
                    string attribute = null;
                    XmlElement xmlPath = null;
                    
                    attribute = GetAttribute(fieldName, out fieldName);
                    // The field path becomes a relative XPath under params by turning backslashes
                    // into slashes. Prefixes must be registered in ns.
                    xmlPath = (XmlElement)@params.DocumentElement.SelectSingleNode(fieldName.Replace(@"\", "/"), ns);

                    // Filters with an empty value leave the element empty, so
                    // CleanseOptionalNodeRecursive can later remove it if it is optional.
                    if (!string.IsNullOrEmpty(criteria.FieldValue))
                    {
                        if (string.IsNullOrEmpty(attribute))
                        {
                            //Repeating bit of XML, so make an extra element of the same type for this bit of data
                            if (multiValuefields.Contains(fieldName) && !string.IsNullOrEmpty(xmlPath.InnerText))
                            {
                                XmlElement newXml = null;
                                newXml = (XmlElement)xmlPath.CloneNode(true);
                                xmlPath.ParentNode.AppendChild(newXml);
                                xmlPath = newXml;
                            }

                            xmlPath.InnerText = criteria.FieldValue;
                        }
                        else
                        {
                            xmlPath.SetAttribute(attribute, criteria.FieldValue);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Splits a field name at its first dot into element path and attribute. Example:
        /// "Order\Item.code" returns "code" with keyField "Order\Item". When the remainder still
        /// holds ":" or "\" it recurses and re-joins the earlier part: "a.b\c.d" returns "d" with
        /// keyField "a.b\c", and "a.ns:b" returns "" with keyField "a.ns:b".
        /// </summary>
        private static string GetAttribute(string xpath, out string keyField)
        {
            keyField = xpath;
            string attribute;
            if (keyField.IndexOf('.') > -1)
            {
                attribute = keyField.Substring(keyField.IndexOf('.') + 1);
                keyField = keyField.Substring(0, keyField.IndexOf('.'));
                xpath = keyField;
                if (attribute.Contains(":") || attribute.Contains("\\"))
                {
                    attribute = GetAttribute(attribute, out keyField);
                }
                if (xpath != keyField)
                {
                    keyField = xpath + "." + keyField;
                }
            }
            else
            {
                attribute = "";
            }

            return attribute;
        }
        /// <summary>
        /// Creates one path segment per call and recurses on the rest. Example: "ns1:Order\ns1:Id"
        /// makes &lt;ns1:Order&gt;&lt;ns1:Id/&gt;&lt;/ns1:Order&gt;. An existing segment is reused,
        /// so sibling fields share their parent element.
        /// </summary>
        private void CreateParamNode(XmlElement parentNode, XmlField path, XmlNamespaceManager ns)
        {
            string currentNode = null;
            XmlElement childNode = null;
            string prefix = null;

            if (path.Name.IndexOf('\\') > -1)
            {
                currentNode = path.Name.Substring(0, path.Name.IndexOf('\\'));
            }
            else
            {
                currentNode = path.Name;
            }

            //If element exists do not attempt to recreate it. 
            //E.g. when two fields from Talrarix are sent to the same complex object (person.address.number and person.address.street)
            if (parentNode.SelectSingleNode(currentNode, ns) == null)
            {
                if (currentNode.Contains(":"))
                {
                    prefix = currentNode.Substring(0, currentNode.IndexOf(':')); //Get prefix
                    // Prefixed names are created in the namespace that ns maps the prefix to,
                    // which comes from the input namespace map.
                    childNode = parentNode.OwnerDocument.CreateElement(currentNode, ns.LookupNamespace(prefix));
                }
                else if (path.NoNamespace)
                {
                    childNode = parentNode.OwnerDocument.CreateElement(currentNode);
                    // Marks elements that must stay unqualified. PrefixNodesRecursive skips marked
                    // nodes, and the marker text is stripped from the final request.
                    childNode.SetAttribute("blankns", "blankns");
                }
                else
                {
                    childNode = parentNode.OwnerDocument.CreateElement(currentNode);
                }

                parentNode.AppendChild(childNode);
            }
            else
            {
                childNode = (XmlElement)parentNode.SelectSingleNode(currentNode, ns);
            }

            //If further down the chain, create the subnode
            if (path.Name.IndexOf('\\') > -1)
            {
                // Trims the consumed segment from the shared XmlField before recursing. This is
                // what advances the walk down the path.
                path.Name = path.Name.Substring(path.Name.IndexOf('\\') + 1);
                CreateParamNode(childNode, path, ns);
            }
        }
        /// <summary>
        /// Removes empty optional elements bottom-up and returns true when paramNode must be kept.
        /// Paths are built like field names, without the params wrapper: a child of params gets
        /// "Order", and a deeper node gets "Order\Id". A node is removed only if its path is in
        /// optionalFields and nothing beneath it is kept.
        /// </summary>
        private bool CleanseOptionalNodeRecursive(XmlNode paramNode, List<string> optionalFields, string currentPath)
        {
            // True here means that no kept child has been found yet. It turns false as soon as one
            // child reports that it must stay.
            bool foundNodeToKeep = true;

            // Runs backward so that RemoveChild does not shift the indexes of children not yet
            // visited.
            for (int i = paramNode.ChildNodes.Count - 1; i >= 0; i += -1)
            {
                var nodeToTest = paramNode.ChildNodes[i];
                string xpath = null;

                //Establish Xpath
                if (currentPath.Length == 0)
                {
                    if (nodeToTest.ParentNode is XmlDocument)
                    {
                        xpath = "";
                    }
                    else
                    {
                        xpath = nodeToTest.Name;
                    }
                }
                else
                {
                    xpath = currentPath + @"\" + (string)nodeToTest.Name;
                }

                // A text child has a non-empty Value, so it reports itself as kept. An element
                // that holds a filter value is therefore never removed.
                if (CleanseOptionalNodeRecursive(nodeToTest, optionalFields, xpath))
                {
                    foundNodeToKeep = false;
                }
                else
                {
                    if (optionalFields.Contains(xpath))
                    {
                        paramNode.RemoveChild(nodeToTest);
                    }
                }
            }

            bool isNoNamespaceNode = false;
            if (paramNode.Attributes != null && paramNode.Attributes.Count > 0
                && paramNode is XmlElement)
            {
                // no namespace nodes contain "blankns" attribute
                isNoNamespaceNode = ((XmlElement)paramNode).HasAttribute("blankns");
            }

            // (If parentNode still has children then do nothing)
            if (foundNodeToKeep && string.IsNullOrEmpty(paramNode.Value))
            {
                // Node is empty, so check that it only has "blankns" attribute 
                // or no attributes at all
                if ((isNoNamespaceNode && paramNode.Attributes.Count <= 1)
                    || (!isNoNamespaceNode && paramNode.Attributes.Count <= 0))
                {
                    return false;
                }
            }

            //Don't drop this node
            return true;
        }
        /// <summary>
        /// Reads the SOAPAction from the first extension of the matching operation binding and
        /// returns an empty string when the operation is not found.
        /// </summary>
        private string GetSoapAction(List<ServiceDescription> srvDescriptions, string operation)
        {
            Binding soapBinding = GetSoapBinding(srvDescriptions);

            foreach (OperationBinding ob in soapBinding.Operations)
            {
                if (ob.Name == operation
                    && ob.Extensions.Count > 0)
                {
                    return ((SoapOperationBinding)ob.Extensions[0]).SoapAction;
                }
            }

            return "";
        }
        /// <summary>
        /// Looks only at the first service and its first port in each description. When the port
        /// has a SoapAddressBinding, it returns the Location of the port's first extension;
        /// otherwise it returns the given URL.
        /// </summary>
        private string GetAddressLocation(List<ServiceDescription> srvDescriptions, string url)
        {
            Binding soapBinding = GetSoapBinding(srvDescriptions);

            foreach (ServiceDescription sdTemp in srvDescriptions)
            {
                if (sdTemp.Services.Count > 0 && sdTemp.Services[0].Ports.Count > 0)
                {
                    foreach (ServiceDescriptionFormatExtension ff in sdTemp.Services[0].Ports[0].Extensions)
                    {
                        if (ff is SoapAddressBinding)
                        {
                            return ((SoapAddressBinding)sdTemp.Services[0].Ports[0].Extensions[0]).Location;
                        }
                    }
                }
            }

            return url;
        }
        /// <summary>
        /// Fills the main table in one of three ways. Hierarchical (no XPath, several tables): one
        /// row per child of the response element. Single table with no XPath: one row, or one row
        /// per repeating element with shared values copied in. With an XPath: one row per node the
        /// XPath selects under the response element.
        /// </summary>
        private void FillDataTable(XmlElement xmlData, List<DataTable> data, Dictionary<string, string> namespaces, string xpath, DataFilter criteria)
        {
            DataRow templateRow = null;
            XmlNodeList allDataNodesToBeAdded = null;
            string repeatingNodePath = "";
            bool extraRowForChild = false;

            XmlNamespaceManager ns = GetNamespace(xmlData.OwnerDocument.NameTable, namespaces);
            // env is bound to the SOAP 1.1 envelope namespace used by all the Body and Fault
            // XPaths in this class.
            ns.AddNamespace("env", "http://schemas.xmlsoap.org/soap/envelope/");
            
            CheckForSoapFault(xmlData, ns);

            if (string.IsNullOrEmpty(xpath))
            {
                // check if we have more than one table generated (which gives us hierarchical data)
                if (data.Count > 1)
                {
                    // fill the inner tables first
                    DataTable mainDataTable = data[0];
                    // BeginLoadData suspends notifications, index maintenance and constraints
                    // until EndLoadData, while many rows and nested tables are added.
                    mainDataTable.BeginLoadData();
                    bool hierarchicalData = true;
                    // if hierarchical data structure use data from second level as main data otherwise use SOAP Body

                    XmlElement mainRowElement = (XmlElement)xmlData.SelectSingleNode(@"//env:Body/*[1]", ns);
                    
                    // check flat structure - non hierarchical structure 
                    // if there are more than one child nodes in the main row element, we need to check their name 
                    // if every node has the same name, we consider it is non data structure. 
                    if (mainRowElement.ChildNodes.Count > 1 && mainRowElement.ChildNodes[0].Name != mainRowElement.ChildNodes[1].Name)
                    {
                        // flat structure
                        hierarchicalData = false;

                        // take the SOAP body element as the main row element, which will fill only one row
                        mainRowElement = (XmlElement)xmlData.SelectSingleNode(@"//env:Body", ns);
                    }
                    

                    foreach (XmlElement node in mainRowElement)
                    {
                        DataRow newRow = mainDataTable.NewRow();
                        
                        // With hierarchicalData true, each node's own name starts the column path.
                        // In the flat case it does not, so the response element's children map
                        // straight onto top-level columns.
                        FillInfo(newRow, "", hierarchicalData, node, namespaces, data);
                        mainDataTable.Rows.Add(newRow);
                    }

                    mainDataTable.EndLoadData();
                }
                else
                {
                    //check for need for a new row
                    templateRow = data[0].NewRow();
                    // Searches depth-first from the first element in the Body. repeatingNodePath
                    // receives the path of the repeating element's parent, and rows are later
                    // filled relative to it.
                    XmlElement repeatingNode = FindRepeatingNode((XmlElement)xmlData.SelectSingleNode(@"//env:Body/*[1]", ns), "", ref repeatingNodePath, namespaces);

                    //No repeating nodes
                    if (repeatingNode == null)
                    {
                        //bodyData does not have any child nodes, this is why we fill the data into the templateRow
                        FillNonRepeatingInfo(templateRow, "", (XmlElement)xmlData.SelectSingleNode(@"//env:Body/*[1]", ns), "", namespaces);
                        data[0].Rows.Add(templateRow);
                    }
                    else
                    {
                        //bodyData has child nodes, we can fill the data into the templateRow or 
                        //the repeating nodes in the next step
                        allDataNodesToBeAdded = repeatingNode.ParentNode.SelectNodes("*[name()='" + repeatingNode.Name + "']");

                        //Fill the template row with the repeated sections
                        FillNonRepeatingInfo(templateRow, "", (XmlElement)xmlData.SelectSingleNode(@"//env:Body/*[1]", ns), repeatingNode.Name, namespaces);
                        extraRowForChild = true;
                    }
                }
            }
            else
            {
                //Get child nodes at the xpath
                templateRow = data[0].NewRow();
                // ApplyCriteria can change the XPath using the filter before nodes are selected.
                // The selection is made relative to the response element.
                xpath = ApplyCriteria(xpath, criteria, true);
                allDataNodesToBeAdded = xmlData.SelectSingleNode(@"//env:Body/*[1]", ns).SelectNodes(xpath, ns);
                // false means each selected node's own name is not added to the column path, so
                // its text goes to the "text()" column and its children map to columns directly.
                extraRowForChild = false;
            }

            if (allDataNodesToBeAdded != null)
            {
                data[0].BeginLoadData(); // Turn off notifications, index maintenance, and constraints while loading.
                foreach (XmlElement node in allDataNodesToBeAdded)
                {
                    DataRow newRow = null;
                    // Each row starts as a copy of the template, because DataRow instances cannot
                    // be shared between rows.
                    newRow = CloneDataRow(templateRow);

                    //Fill all the child data
                    FillInfo(newRow, repeatingNodePath, extraRowForChild, node, namespaces, data);
                    //Add record once all setup
                    data[0].Rows.Add(newRow);
                }

                data[0].EndLoadData();
            }
        }
        //Return the node that repeats
        private XmlElement FindRepeatingNode(XmlElement xmlData, string parentPath, ref string repeatingNodePath, Dictionary<string, string> namespaces)
        {
            //Cycle through till find two child nodes with the same name
            if (xmlData.HasChildNodes)
            {
                string currentPath = null;
                XmlElement returnElement = null;

                foreach (XmlNode xn in xmlData.ChildNodes)
                {
                    if (xn is XmlElement)
                    {
                        if (parentPath.Length == 0)
                        {
                            currentPath = GetNodeDisplayNameByUri(xn.NamespaceURI, xn.LocalName, namespaces);
                        }
                        else
                        {
                            currentPath = parentPath + @"\" + GetNodeDisplayNameByUri(xn.NamespaceURI, xn.LocalName, namespaces);
                        }

                        if (xn.NextSibling != null && xn.NextSibling.Name == xn.Name)
                        {
                            repeatingNodePath = parentPath;
                            return (XmlElement)xn;
                        }
                        else //Keep looking
                        {
                            returnElement = FindRepeatingNode((XmlElement)xn, currentPath, ref repeatingNodePath, namespaces);
                            if (returnElement != null)
                            {
                                return returnElement;
                            }
                        }
                    }
                }
            }

            return null;
        }
        /// <summary>
        /// Copies leaf text and attributes into the columns whose names match the path. Paths are
        /// display names joined with "\". It stops at the repeating element, and the return ends
        /// only the current level, so ancestor levels carry on after it.
        /// </summary>
        private void FillNonRepeatingInfo(DataRow currentRow, string parentPath, XmlElement xmlData, string repeatingNodeName, Dictionary<string, string> namespaces)
        {
            string currentPath = null;

            //Add data into row
            foreach (XmlNode xn in xmlData.ChildNodes)
            {
                if (xn is XmlElement)
                {
                    // Compared with the full qualified name, so the check matches only elements
                    // that share both the prefix and the local name of the repeating element.
                    if (xn.Name == repeatingNodeName)
                    {
                        return; // Leave repeated sections for later
                    }
                    else
                    {
                        if (parentPath.Length == 0)
                        {
                            currentPath = GetNodeDisplayNameByUri(xn.NamespaceURI, xn.LocalName, namespaces);
                        }
                        else
                        {
                            currentPath = parentPath + @"\" + GetNodeDisplayNameByUri(xn.NamespaceURI, xn.LocalName, namespaces);
                        }

                        if (currentRow.Table.Columns.Contains(currentPath))
                        {
                            //Need to account for Nil nodes, in document literal soap with repeating nodes
                            if (!xn.HasChildNodes || xn.FirstChild.NodeType == XmlNodeType.Text)
                            {
                                SetColumnValue(currentRow, currentPath, xn.InnerText);
                            }
                        }

                        foreach (XmlAttribute xna in xn.Attributes)
                        {
                            if (currentRow.Table.Columns.Contains(currentPath + "." + xna.Name))
                            {
                                SetColumnValue(currentRow, (currentPath + "." + xna.LocalName), xna.InnerText);
                            }
                        }

                        if (xn.HasChildNodes)
                        {
                            FillNonRepeatingInfo(currentRow, currentPath, (XmlElement)xn, repeatingNodeName, namespaces);
                        }
                    }
                }
                else if (xn is XmlText)
                {
                    //Cover where nodes just contain value without field name
                    if (currentRow.Table.Columns.Contains(parentPath))
                    {
                        SetColumnValue(currentRow, parentPath, xn.Value);
                    }
                }
            }
        }
        /// <summary>
        /// Fills one element into currentRow and recurses into child elements. childNode decides
        /// whether the element's own name is added to the path. A column typed DataTable holds a
        /// child table: each occurrence adds a row to it, and that element's value, attributes and
        /// descendants go into that child row, so the child table's columns must use the full
        /// paths.
        /// </summary>
        private void FillInfo(DataRow currentRow, string parentPath, bool childNode, XmlElement node, Dictionary<string, string> namespaces, List<DataTable> data)
        {
            string currentPath = "";

            if (childNode)
            {
                if (parentPath.Length == 0)
                {
                    currentPath = GetNodeDisplayNameByUri(node.NamespaceURI, node.LocalName, namespaces);
                }
                else
                {
                    currentPath = parentPath + @"\" + GetNodeDisplayNameByUri(node.NamespaceURI, node.LocalName, namespaces);
                }
            }

            //Cover where nodes just contain value without field name
            if (string.IsNullOrEmpty(currentPath) && currentRow.Table.Columns.Contains(TEXTNODE))
            {
                SetColumnValue(currentRow, TEXTNODE, node.InnerText);
            }
            //Find columns
            else if (currentRow.Table.Columns.Contains(currentPath))
            {
                string finalPath;
                //A child table is here
                if (currentRow.Table.Columns[currentPath].DataType == typeof(DataTable))
                {
                    DataTable dt;
                    if (currentRow[currentPath] is System.DBNull)
                    {
                        // The child table is created on first use by cloning the template table
                        // whose name equals the column path. Colons are removed from the clone's
                        // name. If no template matches, values stay in the current row.
                        dt = data.FirstOrDefault(tbl => tbl.TableName == currentPath);
                        if (dt != null)
                        {
                            dt = dt.Clone();
                            dt.TableName = dt.TableName.Replace(":", "");
                            currentRow[currentPath] = dt;
                        }
                    }
                    else
                    {
                        dt = (DataTable)(currentRow[currentPath]);
                    }

                    if (dt != null)
                    {
                        currentRow = dt.NewRow();
                        dt.Rows.Add(currentRow);
                    }
                    // A child table keeps the element's plain value in a column named by its path
                    // followed by "\text()".
                    finalPath = currentPath + @"\" + TEXTNODE;

                }
                else
                {
                    finalPath = currentPath;
                }
                //Need to account for Nil nodes, in document literal soap with repeating nodes
                if (!node.HasChildNodes || node.FirstChild.NodeType == XmlNodeType.Text)
                {
                    SetColumnValue(currentRow, finalPath, node.InnerText);
                }


            }



            // Attribute columns are named "path.attribute" with the attribute's qualified name.
            // When currentRow was switched to a child row, they are looked up in the child table.
            foreach (XmlAttribute xna in node.Attributes)
            {
                string columnName = null;
                columnName = currentPath + "." + xna.Name;

                //Find columns
                if (currentRow.Table.Columns.Contains(columnName))
                {
                    SetColumnValue(currentRow, columnName, xna.InnerText);
                }
            }

            //Add data into row
            if (node.HasChildNodes)
            {
                foreach (XmlNode xn in node.ChildNodes)
                {
                    if (xn is XmlElement)
                    {
                        FillInfo(currentRow, currentPath, true, (XmlElement)xn, namespaces, data);
                    }
                }
            }
        }
        /// <summary>
        /// Copies every column value by ordinal into a new row of the same table. The new row is
        /// not added; the caller fills it further and adds it.
        /// </summary>
        private DataRow CloneDataRow(DataRow templateRow)
        {
            DataRow newRow = null;

            newRow = templateRow.Table.NewRow();
            foreach (DataColumn dc in templateRow.Table.Columns)
            {
                newRow[dc.Ordinal] = templateRow[dc.Ordinal];
            }

            return newRow;
        }
        /// <summary>
        /// The two object types offered for this datasource. Queries compare their Guids against
        /// HierarchicalMethodGuid.
        /// </summary>
        public override Cybevex.Extension.Datasource.ObjectType[] ObjectTypes()
        {
            return new Cybevex.Extension.Datasource.ObjectType[] { 
                new Cybevex.Extension.Datasource.ObjectType(HierarchicalMethodGuid, "HierarchicalMethod", false), 
                new Cybevex.Extension.Datasource.ObjectType(MethodGuid, "Method", false)
            };
        }
        /// <summary>
        /// Succeeds whenever loading the WSDL throws no exception, even if no service description
        /// was found. Failures are logged and rethrown.
        /// </summary>
        public override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {
            bool retVal = false;

            try
            {
                CreateDescriptions(connectionString, auth, properties);
                retVal = true;
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw ex;
            }

            return Task.FromResult(retVal);
        }

        /// <summary>
        /// Reads the WSDL straight from the URL or the stored text and lists the names of
        /// operations under top-level wsdl:binding elements, keeping those that start with
        /// prefixText. StartsWith is case-sensitive. An operation present in several bindings is
        /// listed once per binding, and imported WSDL files are not read. Any error yields the
        /// names collected so far, often none.
        /// </summary>
        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, Cybevex.QAWizard.DatasourceProperties properties)
        {
            List<string> result = new List<string>();
            XNamespace ns = @"http://schemas.xmlsoap.org/wsdl/";

            try
            {
                XElement sd;
                if (string.IsNullOrEmpty(properties.Schema))
                {
                    sd = XElement.Load(connectionString);
                }
                else
                {
                    using (System.IO.StringReader sr = new System.IO.StringReader(properties.Schema))
                    {
                        sd = XElement.Load(sr);
                    }
                }

                //Fetch binding information
                foreach (XElement xb in sd.Elements(ns + "binding").Elements(ns + "operation"))
                {
                    if (xb.Attribute("name").Value.StartsWith(prefixText))
                    {
                        result.Add(xb.Attribute("name").Value);
                    }
                }
            }
            catch
            {
                //No data
            }

            return Task.FromResult(result.ToArray());
        }

        /// <summary>
        /// Method queries send filter values as request parameters, so only equality can be
        /// expressed.
        /// </summary>
        public override List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            return new List<ComparisonType>
            {
                ComparisonType.Equals
            };
        }

        /// <summary>
        /// The wider set of comparisons offered for hierarchical queries.
        /// </summary>
        public override List<ComparisonType> SupportedHierarchicalFilterComparisons(Guid objectType)
        {
            return new List<ComparisonType>
            {
                ComparisonType.Equals,
                ComparisonType.NotEqualTo,
                ComparisonType.BeginsWith,
                ComparisonType.EndsWith,
                ComparisonType.Contains,
                ComparisonType.NotContain
            };
        }
        /// <summary>
        /// Return the node Display name - prefered name with Namespace if existing 
        /// If the namespaceUri is not defined in the namespaces, then it returns default value - name as it is.
        /// </summary>
        /// <param name="namespaceUri">namespace Uri</param>
        /// <param name="name">node name</param>
        /// <param name="namespaces">namespaces dictionary</param>
        /// <returns>Display name of the node</returns>
        private string GetNodeDisplayNameByUri(string namespaceUri, string name, Dictionary<string, string> namespaces)
        {
            // Example: with "urn:a" mapped to "ns1", ("urn:a", "Id") gives "ns1:Id". An unmapped
            // or empty URI gives just "Id". Column and field names rely on this format.
            if (!string.IsNullOrEmpty(namespaceUri) &&
                namespaces.ContainsKey(namespaceUri))
            {
                return namespaces[namespaceUri] + ":" + name;
            }
            
            return name;      
        }
        /// <summary>
        /// Reverses the URI-to-prefix map into a namespace manager, so that prefixed field paths
        /// can be used in XPath queries.
        /// </summary>
        private XmlNamespaceManager GetNamespace(XmlNameTable nameTable, Dictionary<string, string> namespaces)
        {
            XmlNamespaceManager ns = new XmlNamespaceManager(nameTable);
            foreach (string key in namespaces.Keys)
            {
                ns.AddNamespace(namespaces[key], key);
            }

            return ns;
        }
        /// <summary>
        /// Only the first backslash separates the two parts. A query without a backslash is
        /// entirely the operation, with an empty XPath.
        /// </summary>
        private void SplitQuery(string query, ref string operation, ref string xpath)
        {
            //First \ denotes the operation followed by the optional xpath to execute
            if(query == null)
            {
                return;
            }

            if (query.Contains(@"\"))
            {
                operation = query.Substring(0, query.IndexOf(@"\"));
                xpath = query.Substring(query.IndexOf(@"\") + 1);
            }
            else
            {
                operation = query;
                xpath = "";
            }

        }
        /// <summary>
        /// Loads schemas referenced by wsdl:import locations, resolving relative locations against
        /// the connection URL. A load failure is ignored and the import is skipped. The connection
        /// string must be an absolute URI, or the Uri constructor throws.
        /// </summary>
        private void ImportSchema(XmlSchemaSet schemaSet, List<ServiceDescription> srvDescriptions, string connectionString)
        {
            string schemaTargetNamespace = "";
            Uri wsdlPath = new Uri(connectionString);

            //By using a separate import, and the type looks a little better in intellisense
            foreach (ServiceDescription srvDescription in srvDescriptions)
            {
                foreach (System.Web.Services.Description.Import import in srvDescription.Imports)
                {
                    if (!string.IsNullOrEmpty(import.Location))
                    {
                        Uri schemaUri = new Uri(wsdlPath, import.Location); // Location could be relative or absolute
                        schemaTargetNamespace = import.Namespace;
                        try
                        {
                            schemaSet.Add(schemaTargetNamespace, schemaUri.AbsoluteUri);
                        }
                        catch
                        {
                            // Perhaps the imported schema was downloaded from the WSDL
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Handles xs:import elements inside inline schemas, resolved against the connection URL.
        /// Other include kinds are skipped. Unlike the WSDL overload, load errors propagate to the
        /// caller.
        /// </summary>
        private void ImportSchema(XmlSchemaSet schemaSet, XmlSchema schema, string connectionString)
        {
            string schemaTargetNamespace = "";
            Uri wsdlPath = new Uri(connectionString);

            //By using a separate import, and the type looks a little better in intellisense
            foreach (XmlSchemaObject import in schema.Includes)
            {
                if (import is XmlSchemaImport)
                {
                    if (!string.IsNullOrEmpty(((XmlSchemaImport)import).SchemaLocation))
                    {
                        Uri schemaUri = new Uri(wsdlPath, ((XmlSchemaImport)import).SchemaLocation); // Location could be relative or absolute
                        schemaTargetNamespace = ((XmlSchemaImport)import).Namespace;
                        schemaSet.Add(schemaTargetNamespace, schemaUri.AbsoluteUri);
                    }
                }
            }
        }
        /// <summary>
        /// Turns a SOAP 1.1 Fault under Body into a SoapException with its string, code, actor and
        /// first detail element, so GetDataAsync can log the detail. Missing parts become empty
        /// strings, and the child elements are looked up without a namespace.
        /// </summary>
        private void CheckForSoapFault(XmlElement xmlData, XmlNamespaceManager ns)
        {
            XmlNode soapFault = xmlData.SelectSingleNode("env:Body/env:Fault", ns);
            if (soapFault != null)
            {
                string faultString = soapFault.SelectSingleNode("faultstring", ns)?.InnerText;
                if (faultString == null)
                {
                    faultString = "";
                }
                // The code uses InnerXml, so a prefixed value such as "soap:Server" is kept as
                // written and used as the name of the qualified name.
                string faultCode = (soapFault.SelectSingleNode("faultcode", ns)?.InnerXml) ?? "";
                string faultActor = (soapFault.SelectSingleNode("faultactor", ns)?.InnerText) ?? "";
                throw new System.Web.Services.Protocols.SoapException(faultString, new XmlQualifiedName(faultCode), faultActor, soapFault.SelectSingleNode("detail/*[1]", ns));
            }
        }
        /// <summary>
        /// Declares a global "schema" element in the XSD namespace, typed as a plain string.
        /// Message parts or elements that reference xs:schema then resolve during compilation and
        /// lookup instead of failing.
        /// </summary>
        private void AddDataSetSchema(XmlSchemaSet schemaSet)
        {
            //The data form of Microsoft .Net datasets
            XmlSchemaElement elem = new XmlSchemaElement();
            elem.Name = "schema";

            XmlSchemaSimpleType st = new XmlSchemaSimpleType();
            st.Name = "schemaType";

            XmlSchemaSimpleTypeRestriction r = new XmlSchemaSimpleTypeRestriction();
            r.BaseTypeName = new XmlQualifiedName("string", "http://www.w3.org/2001/XMLSchema");

            st.Content = r;

            elem.SchemaTypeName = new XmlQualifiedName("schemaType", "http://www.w3.org/2001/XMLSchema");

            XmlSchema schema = new XmlSchema();
            schema.TargetNamespace = "http://www.w3.org/2001/XMLSchema";
            schema.Items.Add(elem);
            schema.Items.Add(st);

            schemaSet.Add(schema);
        }
        /// <summary>
        /// Returns a new tree and leaves the input unchanged. Unqualified elements without the
        /// blankns marker are recreated as paramns:Name in the given namespace, with their
        /// attributes copied. Other elements are shallow-cloned. Only element and text children are
        /// carried over.
        /// </summary>
        private XmlElement PrefixNodesRecursive(XmlElement element, string nodeNamespace)
        {
            XmlElement newElement = null;

            // If this element has no namespace and not in "blankns" namespace
            if (string.IsNullOrEmpty(element.NamespaceURI) && !element.HasAttribute("blankns"))
            {
                // It needs the Schema namespace
                newElement = element.OwnerDocument.CreateElement("paramns", element.Name, nodeNamespace);

                // And it needs to keep any attributes it had
                foreach (XmlAttribute attr in element.Attributes)
                {
                    newElement.Attributes.Append((XmlAttribute)attr.CloneNode(false));
                }
            }
            else
            {
                newElement = (XmlElement)element.CloneNode(false);
            }

            // Now recurse into children
            foreach (XmlNode child in element.ChildNodes)
            {
                if (child is XmlElement)
                {
                    newElement.AppendChild(PrefixNodesRecursive((XmlElement)child, nodeNamespace));
                }
                else if (child is XmlText)
                {
                    newElement.AppendChild(child.CloneNode(true));
                }
            }

            return newElement;
        }
        /// <summary>
        /// A username in any mode other than None gives explicit network credentials, including in
        /// Windows and AccessToken modes. Otherwise the process's default credentials are used.
        /// </summary>
        private ICredentials GetRequestCredentials(string connectionString, Authentication auth)
        {
            if (auth.Mode != AuthenticationMode.None && !string.IsNullOrEmpty(auth.Username))
            {
                return new NetworkCredential(auth.Username, auth.Password);
            }

            switch(auth.Mode)
            {
                case AuthenticationMode.None:
                case AuthenticationMode.AccessToken:
                default:
                    return CredentialCache.DefaultCredentials;
            }
        }
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode>()
            {
                AuthenticationMode.None,
                AuthenticationMode.UserNameAndPassword,
                AuthenticationMode.Windows,
                AuthenticationMode.AccessToken
            };
        }

        /// <summary>
        /// Allows WSDL text to be stored in properties.Schema. CreateDescriptions, GetSchemaInfo
        /// and ObjectListAsync then use it instead of the URL.
        /// </summary>
        public override bool AllowSchema()
        {
            return true;
        }

        /// <summary>
        /// Collects the schemas and compiles them into one set. Without stored WSDL text, a
        /// credentialed resolver downloads imported schemas first, then adds the inline schemas and
        /// their xs:imports. With stored text, only the first description's inline schemas are used
        /// and nothing is downloaded. Compile errors propagate to the caller.
        /// </summary>
        private XmlSchemaSet GetSchemaInfo(Cybevex.QAWizard.DatasourceProperties properties, Authentication auth, string connectionString, List<ServiceDescription> srvDescriptions)
        {
            var schemaInfo = new XmlSchemaSet();
            if (string.IsNullOrEmpty(properties.Schema))
            {
                // Reads the external WSDL web page with custom credentials.
                XmlUrlResolver resolver = new XmlUrlResolver();
                resolver.Credentials = GetRequestCredentials(connectionString, auth); // Credential to access WSDL file

                // Feed custom resolver to the schemaset so it can read the WSDL page
                // (Note: This is important even if no external WSDL is needed because 
                // ImportSchema will use the resolver to read the schema file from the connectionString URL).
                schemaInfo.XmlResolver = resolver;

                ImportSchema(schemaInfo, srvDescriptions, connectionString);
                // Pick embedded schema within the WSDL file
                //Add inline schemes
                foreach (ServiceDescription srvDescription in srvDescriptions)
                {
                    foreach (XmlSchema s in srvDescription.Types.Schemas)
                    {
                        schemaInfo.Add(s);
                        if (s.Includes.Count > 0)
                        {
                            ImportSchema(schemaInfo, s, connectionString);
                        }
                    }
                }
            }
            else
            {
                // If the service has a menual defined WSDL then add it to the schema info and skip the part
                // where it looks for schema files in the WSDL URL.
                foreach (XmlSchema s in srvDescriptions[0].Types.Schemas)
                {
                    schemaInfo.Add(s);
                }
            }
            // Added in both cases, before Compile, so that references to xs:schema can be
            // resolved.
            AddDataSetSchema(schemaInfo);

            schemaInfo.Compile();
            return schemaInfo;

        }
        /// <summary>
        /// Maps namespace URIs to prefixes, first from the WSDL declarations and then from the
        /// schema declarations. The first prefix seen for a URI wins. Empty URIs and the target
        /// namespace are skipped, so elements in the target namespace appear unprefixed and
        /// requests put them into the message namespace. On a prefix clash, input maps use "ns"
        /// plus the URI's hash code and output maps use the URI itself.
        /// </summary>
        private Dictionary<string, string> GetNamespaces(XmlSchemaSet schemaInfo, List<ServiceDescription> srvDescriptions, bool input)
        {
            Dictionary<string, string> namespaces = new Dictionary<string, string>();
            
            foreach (ServiceDescription srvDescription in srvDescriptions)
            {
                foreach (XmlQualifiedName ns in srvDescription.Namespaces.ToArray())
                {
                    if (!string.IsNullOrEmpty(ns.Namespace) && ns.Namespace != srvDescription.TargetNamespace && !namespaces.ContainsKey(ns.Namespace))
                    {
                        if (namespaces.Values.Any(v => v == ns.Name))
                        {
                            if (input)
                            {
                                namespaces.Add(ns.Namespace, "ns" + ns.Namespace.GetHashCode().ToString());
                            }
                            else
                            {
                                namespaces.Add(ns.Namespace, ns.Namespace);
                            }
                        }
                        else
                        {
                            namespaces.Add(ns.Namespace, ns.Name);
                        }
                    }
                }
            }

            foreach (XmlSchema schema in schemaInfo.Schemas())
            {
                foreach (XmlQualifiedName ns in schema.Namespaces.ToArray())
                {
                    // For schemas, the target namespace of the first description is the one
                    // excluded, whatever namespace each schema itself targets.
                    if (!string.IsNullOrEmpty(ns.Namespace) && ns.Namespace != srvDescriptions[0].TargetNamespace && !namespaces.ContainsKey(ns.Namespace))
                    {
                        if (namespaces.Values.Any(v => v == ns.Name))
                        {
                            if (input)
                            {
                                namespaces.Add(ns.Namespace, "ns" + ns.Namespace.GetHashCode().ToString());
                            }
                            else
                            {
                                namespaces.Add(ns.Namespace, ns.Namespace);
                            }
                        }
                        else
                        {
                            namespaces.Add(ns.Namespace, ns.Name);
                        }
                    }
                }
            }

            return namespaces;
        }
    }
}
