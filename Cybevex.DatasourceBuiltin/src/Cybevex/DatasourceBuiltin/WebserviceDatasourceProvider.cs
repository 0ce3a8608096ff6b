/*
 * Exposes a SOAP web service as a tabular datasource, with the WSDL URL passed in as the
 * connection string. A query of the form operation or operation\path picks the operation and an
 * optional sub-path of its response. GetData discovers the service descriptions and walks the
 * input message schema to build a SOAP envelope from the filter criteria. It posts the envelope,
 * then walks the output message schema to turn the response XML into DataTable rows. GetSchema and
 * GetAvailableKeyFields stop after that schema walk. The URI-to-prefix dictionary filled during
 * the walk is reused for envelope prefixes, XPath evaluation and column naming, so schema
 * resolution has to run before any of those steps.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Claims;
using System.Text;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Discovery;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using Talrarix.XmlHandling;
using Cybevex.Controller;
using Cybevex.Datasource;
using Cybevex.Model;
using Microsoft.VisualBasic;
using Message = System.Web.Services.Description.Message;

namespace Cybevex.DatasourceBuiltin
{
    /// <summary>
    /// Every reference to this class produces a compiler warning with this message; runtime
    /// behaviour is unchanged.
    /// </summary>
    [Obsolete("Datasource providers are now obsolete. Please migrate to the new extension")]
    public class WebserviceDatasourceProvider : XmlSchemaBase
    {
        /// <summary>
        /// Column name for an element's own text. GetWebServiceSchema renames the field that equals
        /// the query sub-path to this name, and FillInfo writes a row root's inner text into a
        /// column with this name.
        /// </summary>
        const string TEXTNODE = "text()";
        /// <summary>
        /// Identifier of the hierarchical object type. Callers compare objectType with
        /// HierarchicalMethodGuid to switch on nested-table output and to keep repeated fields
        /// during de-duplication.
        /// </summary>
        const string HIERARCHICAL_METHOD_GUID = "59BE7ADE-889E-4FC6-BF1B-C3EB49A690C1";
        /// <summary>
        /// Identifier of the flat object type. BuildSoapEnvelope always resolves the input schema
        /// under this type, whatever type the caller asked for.
        /// </summary>
        const string METHOD_GUID = "EB9A43D2-C6E5-4C39-A24F-9BC420072739";

        /// <summary>
        /// Hierarchical method GUID
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        /// <remarks></remarks>
        protected virtual Guid HierarchicalMethodGuid
        {
            // A new Guid is parsed from the constant on every read. The property is virtual, so a
            // derived provider can report its own identifier and every comparison in this class
            // follows it.
            get { return new Guid(HIERARCHICAL_METHOD_GUID); }
        }

        /// <summary>
        /// Method GUID
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        /// <remarks></remarks>
        protected virtual Guid MethodGuid
        {
            // Parsed on each read, like HierarchicalMethodGuid. Overriding it changes both the
            // type listed by ObjectTypes and the type used when the request parameters are built.
            get { return new Guid(METHOD_GUID); }
        }

        /// <summary>
        /// Query datasource with filter
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="query"></param>
        /// <param name="objectType"></param>
        /// <param name="criteria"></param>
        /// <param name="username"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public override DataTable GetData(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication)
        {
            string requestEnvelope = null;
            List<ServiceDescription> srvDescriptions = null;
            HttpWebRequest webRequest = null;
            HttpWebResponse webResponse = null;
            string requestResult = null;
            XmlDocument xmlData = new XmlDocument();
            List<DataTable> data = null;
            // Maps namespace URI to prefix. Only GetWebServiceSchema fills it, and FillDataTable
            // then reads it to evaluate XPath and build column paths, so the same instance must
            // reach both.
            Dictionary<string, string> namespaces = new Dictionary<string, string>();
            string operation = null;
            string xpath = null;
            string messageNs = "";
            string location = "";

            // Example: "GetOrders\Order\Line" gives operation "GetOrders" and xpath "Order\Line".
            // A query with no backslash gives an empty xpath, which means the whole response is
            // mapped.
            SplitQuery(query, ref operation, ref xpath);
            // Discovery fetches the WSDL and the documents it references. Every later step,
            // including building the envelope and reading the schema, works from these
            // descriptions.
            srvDescriptions = CreateDescriptions(connectionString, username, password, windowsAuthentication);
            try
            {
                // The endpoint is taken from a service port's SOAP address, or is the WSDL URL
                // itself when none is found. A malformed address, or any failure while looking it
                // up, is reported as an invalid url.
                location = GetAddressLocation(srvDescriptions, connectionString);
                webRequest = (HttpWebRequest)WebRequest.Create(location);
            }
            catch (Exception ex)
            {
                throw new CybevexDatasourceException("Invalid url", ex);
            }

            // A null username becomes empty strings for the later calls. GetRequestCredentials
            // treats an empty username the same as a missing one and falls back to default
            // credentials.
            if (username == null)
            {
                username = "";
                password = "";
            }

            // Specify properties of the request.
            webRequest.ContentType = "text/xml; charset=utf-8";
            // SOAP 1.1 expects the action value in quotes. An operation with no soap:operation
            // extension gets the header value "" (an empty quoted string).
            webRequest.Headers.Add("SOAPAction", "\"" + GetSoapAction(srvDescriptions, operation) + "\"");
            webRequest.Method = "POST";
            // Credentials are keyed to the resolved endpoint, not the WSDL URL, because that is
            // the URI a CredentialCache is matched against for this request.
            webRequest.Credentials = GetRequestCredentials(location, username, password, windowsAuthentication);
            webRequest.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
            webRequest.UserAgent = "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0; Talrarix) like Gecko";
            // With Expect: 100-continue turned off, the body is sent straight away instead of
            // after an interim response from the server.
            webRequest.ServicePoint.Expect100Continue = false;
            // The envelope is built before ContentLength is set because the header must equal the
            // UTF-8 byte count of the exact string written below. For example, "é" is one
            // character but two bytes.
            requestEnvelope = BuildSoapEnvelope(srvDescriptions, connectionString, operation, criteria, username, password, windowsAuthentication);
            webRequest.ContentLength = Encoding.UTF8.GetByteCount(requestEnvelope);

            try
            {
                // put the xml from the request into the request stream
                Stream oPostStream = webRequest.GetRequestStream();
                byte[] tmpData = Encoding.UTF8.GetBytes(requestEnvelope);
                oPostStream.Write(tmpData, 0, tmpData.Length);
                oPostStream.Close();

                // create web response
                try
                {
                    // A SOAP fault usually arrives as HTTP 500, which GetResponse raises as a
                    // ProtocolError WebException. Its Response still carries the fault envelope,
                    // so that envelope is read like a normal reply and CheckForSoapFault turns it
                    // into a SoapException.
                    webResponse = (HttpWebResponse)webRequest.GetResponse();
                }
                catch (WebException ex)
                {
                    // Fault exception
                    if ((ex.Status == WebExceptionStatus.ProtocolError))
                    {
                        webResponse = (HttpWebResponse)ex.Response;
                    }
                    else
                    {
                        // Errors with no HTTP response, such as timeouts or name resolution
                        // failures, are rethrown here and then logged and wrapped by the outer
                        // catch.
                        throw;
                    }
                }

                // retrieve response result
                Stream oResultStream = webResponse.GetResponseStream();
                StreamReader oReader = new StreamReader(oResultStream);
                List<XmlField> schema = new List<XmlField>();
                requestResult = oReader.ReadToEnd();
                oResultStream.Close();

                // The raw response text goes through PrepareData before parsing, so a derived
                // provider can adjust it. It is then loaded with the reader settings from
                // XmlSettingsHelper.
                using (XmlReader reader = XmlReader.Create(new StringReader(PrepareData(connectionString,  requestResult)), XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                {
                    xmlData.Load(reader);
                }

                // The output message schema (input false) is resolved after the call. This fills
                // both the field list and the namespace map that FillDataTable needs to match
                // elements to columns.
                GetWebServiceSchema(objectType, srvDescriptions, operation, xpath, false, ref messageNs, schema, new List<string>(), namespaces, connectionString, new List<string>(), username, password, windowsAuthentication);
                // FillDataTable takes the first table as the result table. When the list holds
                // more than one table, FillDataTable switches to hierarchical filling and looks up
                // the extra tables by name as templates for nested child tables.
                data = ListToTable(schema, objectType == HierarchicalMethodGuid, objectType == HierarchicalMethodGuid);
                FillDataTable(xmlData.DocumentElement, data, namespaces, xpath, criteria);
            }
            catch (SoapException ex1)
            {
                // For a SOAP fault, the detail XML (if any) is logged ahead of the exception text.
                // Both fault and non-fault errors reach the caller wrapped under the same message.
                string soapFaultMessage = "";
                if ((ex1.Detail != null))
                {
                    soapFaultMessage = ex1.Detail.OuterXml;
                }
                soapFaultMessage = soapFaultMessage + ("\r\n\r\n" + ex1.ToString());
                DatasourceProvider.LogEvent(soapFaultMessage, 1);
                throw new CybevexDatasourceException("Error querying web service", ex1);
            }
            catch (Exception ex)
            {
                DatasourceProvider.LogEvent(ex.ToString(), 1);
                throw new CybevexDatasourceException("Error querying web service", ex);
            }

            // Only the first table is returned. In hierarchical mode, nested data is held in
            // DataTable-typed cells of its rows.
            return data[0];
        }

        public override IDataReader GetDataReader(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication)
        {
            // The whole response is loaded into a DataTable first, so the reader only walks that
            // in-memory table.
            return GetData(connectionString, query, objectType, criteria, username, password, windowsAuthentication).CreateDataReader();
        }

        /// <summary>
        /// Return schema of web service
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="query"></param>
        /// <param name="objectType"></param>
        /// <param name="criteria"></param>
        /// <param name="username"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public override DataTable GetSchema(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication)
        {
            List<ServiceDescription> srvDescriptions = null;
            List<XmlField> schema = new List<XmlField>();
            string operation = null;
            string xpath = null;
            string messageNs = "";

            SplitQuery(query, ref operation, ref xpath);
            srvDescriptions = CreateDescriptions(connectionString, username, password, windowsAuthentication);
            try
            {
                // Output fields (input false), filtered and renamed by the query's sub-path, the
                // same way GetData resolves them.
                GetWebServiceSchema(objectType, srvDescriptions, operation, xpath, false, ref messageNs, schema, new List<string>(), new Dictionary<string, string>(), connectionString, new List<string>(), username, password, windowsAuthentication);
            }
            catch (Exception ex)
            {
                DatasourceProvider.LogEvent(ex.ToString(), 1);
                throw new CybevexDatasourceException("Unable to retrieve web service fields", ex);
            }

            // Only the first table of the field list is returned to describe the columns.
            return ListToTable(schema, false, objectType == HierarchicalMethodGuid)[0];
        }


        public override DataTable GetAvailableKeyFields(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication)
        {
            List<ServiceDescription> srvDescriptions = null;
            List<XmlField> schema = new List<XmlField>();
            string operation = null;
            string xpath = null;
            string messageNs = "";

            SplitQuery(query, ref operation, ref xpath);
            srvDescriptions = CreateDescriptions(connectionString, username, password, windowsAuthentication);
            // The sub-path is cleared because key fields are the operation's input parameters, and
            // the sub-path only applies to the response.
            xpath = "";
            try
            {
                GetWebServiceSchema(objectType, srvDescriptions, operation, xpath, true, ref messageNs, schema, new List<string>(), new Dictionary<string, string>(), connectionString, new List<string>(), username, password, windowsAuthentication);
                // Fields supplied by a derived provider are appended after the WSDL input fields.
                // CreateParamNodes leaves these names out of the SOAP body.
                schema.AddRange(AdditionalKeyFields(connectionString, objectType, criteria));
            }
            catch (Exception ex)
            {
                DatasourceProvider.LogEvent(ex.ToString(), 1);
                throw new CybevexDatasourceException("Unable to retrieve web service parameters", ex);
            }

            return ListToTable(schema, false, objectType == HierarchicalMethodGuid)[0];
        }

        /// <summary>
        /// Additional key fields that may be passed into the web service but are not part of the WSDL
        /// eg. <param name="xmlep" value="21" /> would be represented as Field("xmlep")
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="objectType"></param>
        /// <param name="criteria"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public virtual List<XmlField> AdditionalKeyFields(string connectionString, Guid objectType, DataFilter criteria)
        {
            // The base implementation adds nothing. Overrides return fields that can be filtered
            // on but are left out of the generated envelope.
            return new List<XmlField>();
        }

        /// <summary>
        /// Discover and create the WSDL service descriptions
        /// </summary>
        /// <param name="url"></param>
        /// <param name="username"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private List<ServiceDescription> CreateDescriptions(string url, string username, string password, bool windowsAuthentication)
        {
            List<ServiceDescription> serviceDescriptions = new List<ServiceDescription>();
            // DiscoverAny reads the URL as a WSDL, schema or discovery document. ResolveAll then
            // downloads everything it references, using the same credentials.
            DiscoveryClientProtocol oDiscovery = new DiscoveryClientProtocol();

            oDiscovery.Credentials = GetRequestCredentials(url, username, password, windowsAuthentication);
            oDiscovery.EnableDecompression = true;
            oDiscovery.UserAgent = "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0; Talrarix) like Gecko";

            try
            {
                // Attempt to see if current system has access to the URL
                oDiscovery.DiscoverAny(url);
                oDiscovery.ResolveAll();
                // Extract description from Documents collection.
                foreach (DictionaryEntry docObject in oDiscovery.Documents)
                {
                    // Only WSDL documents are kept. Referenced schemas are loaded separately
                    // through ImportSchema while the schema is walked.
                    if (((docObject.Value is ServiceDescription)))
                    {
                        serviceDescriptions.Add(((ServiceDescription)(docObject.Value)));
                    }
                }

                // Build Service Reference
                if ((serviceDescriptions.Count > 0))
                {
                    return serviceDescriptions;
                }
                else
                {
                    // When nothing discovered is a WSDL, the result is null rather than an empty
                    // list.
                    return null;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Return schema of the web service's input or output message parameters
        /// </summary>
        /// <param name="objectType"></param>
        /// <param name="srvDescriptions"></param>
        /// <param name="operationName"></param>
        /// <param name="xpath"></param>
        /// <param name="input"></param>
        /// <param name="messageNamespace"></param>
        /// <param name="availableFields"></param>
        /// <param name="multiValueFields"></param>
        /// <param name="namespaces"></param>
        /// <param name="connectionString"></param>
        /// <param name="optionalFields"></param>
        /// <param name="username"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private string GetWebServiceSchema(Guid objectType, List<ServiceDescription> srvDescriptions, string operationName, string xpath, bool input, ref string messageNamespace, List<XmlField> availableFields, List<string> multiValueFields, Dictionary<string, string> namespaces, string connectionString, List<string> optionalFields, string username, string password, bool windowsAuthentication)
        {
            // Only the first binding with a soap:binding extension is used. When there is none, no
            // fields are produced and the returned root name is "".
            Binding soapBinding = GetSoapBinding(srvDescriptions);
            string rootName = "";
            bool hierarchical = (objectType == HierarchicalMethodGuid);

            if ((soapBinding != null))
            {
                foreach (OperationBinding binding in soapBinding.Operations)
                {
                    // Operation names are compared exactly, so a name in a different case, or one
                    // not in the binding, yields an empty field list.
                    if ((operationName == binding.Name))
                    {
                        // Get target
                        Operation operation = GetPortOperation(srvDescriptions, binding.Name);
                        // The binding's abstract operation supplies the message names. The input
                        // flag decides whether request parameters or response fields are
                        // described.
                        Message message = null;

                        if ((input))
                        {
                            message = GetMessage(srvDescriptions, operation.Messages.Input.Message.Name);
                        }
                        else
                        {
                            message = GetMessage(srvDescriptions, operation.Messages.Output.Message.Name);
                        }

                        foreach (MessagePart part in message.Parts)
                        {
                            // Single text field
                            if (part.Element.IsEmpty)
                            {
                                messageNamespace = message.ServiceDescription.TargetNamespace;
                                rootName = operationName;

                                availableFields.Add(new Talrarix.XmlHandling.XmlField(part.Name, "", true, false));
                            }
                            else
                            {
                                // An element-based part takes its root name and namespace from the
                                // element and has its full structure expanded from the schemas
                                // below. With several parts, the last part's element sets the root
                                // name.
                                messageNamespace = part.Element.Namespace;
                                rootName = part.Element.Name;

                                // Find schema for input parameters
                                XmlUrlResolver resolver = new XmlUrlResolver();
                                // The resolver carries the request credentials, so imported
                                // schemas behind authentication can still be fetched while the set
                                // loads and compiles.
                                resolver.Credentials = GetRequestCredentials(connectionString, username, password, windowsAuthentication);

                                XmlSchemaSet schemaSet = new XmlSchemaSet();
                                schemaSet.XmlResolver = resolver;

                                // Schemas are gathered in this order: documents imported by the
                                // WSDL, then each inline types schema, then the xs:import
                                // locations inside inline schemas, resolved against the WSDL URL.
                                ImportSchema(schemaSet, srvDescriptions, connectionString);

                                foreach (ServiceDescription srvDesc in srvDescriptions)
                                {
                                    foreach (XmlSchema schema in srvDesc.Types.Schemas)
                                    {
                                        schemaSet.Add(schema);
                                        if (schema.Includes.Count > 0)
                                        {
                                            ImportSchema(schemaSet, schema, connectionString);
                                        }
                                    }
                                }

                                // The extra definition declares an xs:schema element. Types that
                                // refer to that element can then be resolved when the set is
                                // compiled.
                                AddDataSetSchema(schemaSet);
                                // Compile must run before GlobalElements is read. Until then the
                                // collection holds no resolved elements.
                                schemaSet.Compile();

                                XmlQualifiedName[] aNames;
                                foreach (ServiceDescription srvDesc in srvDescriptions)
                                {
                                    aNames = srvDesc.Namespaces.ToArray();
                                    for (int i = 0; i < aNames.Length; i++)
                                    {
                                        XmlQualifiedName qName = aNames[i];
                                        // Each namespace declared in the WSDL gets its declared
                                        // prefix, unless it is the target namespace or is already
                                        // mapped; the first declaration wins. When the prefix is
                                        // already taken by another URI, the input side invents
                                        // "ns" plus the string hash (possibly negative, e.g.
                                        // "ns-1234567") and the output side uses the URI itself as
                                        // the prefix.
                                        if ((!string.IsNullOrEmpty(qName.Namespace) && qName.Namespace != srvDesc.TargetNamespace) && (!namespaces.ContainsKey(qName.Namespace)))
                                        {
                                            if (namespaces.Values.Any(v => v == qName.Name))
                                            {
                                                if (input)
                                                {
                                                    namespaces.Add(qName.Namespace, "ns" + qName.Namespace.GetHashCode());
                                                }
                                                else
                                                {
                                                    namespaces.Add(qName.Namespace, qName.Namespace);
                                                }
                                            }
                                            else
                                            {
                                                namespaces.Add(qName.Namespace, qName.Name);
                                            }
                                        }
                                    }
                                }

                                // Applies the same prefix rules to namespaces declared inside the
                                // compiled schemas, but compares only with the first description's
                                // target namespace.
                                foreach (XmlSchema schema in schemaSet.Schemas())
                                {
                                    aNames = schema.Namespaces.ToArray();
                                    for (int i = 0; i < aNames.Length; i++)
                                    {
                                        XmlQualifiedName qName = aNames[i];
                                        if ((!string.IsNullOrEmpty(qName.Namespace) && qName.Namespace != srvDescriptions[0].TargetNamespace) && (!namespaces.ContainsKey(qName.Namespace)))
                                        {
                                            if (namespaces.Values.Any(v => v == qName.Name))
                                            {
                                                if (input)
                                                {
                                                    namespaces.Add(qName.Namespace, "ns" + qName.Namespace.GetHashCode());
                                                }
                                                else
                                                {
                                                    namespaces.Add(qName.Namespace, qName.Namespace);
                                                }
                                            }
                                            else
                                            {
                                                namespaces.Add(qName.Namespace, qName.Name);
                                            }
                                        }
                                    }
                                }

                                // Generate root level XML tree based on schema, assuming that the schema type is global, otherwise won't work
                                // It's globalElement in my case. Otherwise, it has to be cast into XmlSchemaComplexType or something
                                ParseElement(schemaSet, (XmlSchemaElement)schemaSet.GlobalElements[part.Element], part.Element.Namespace, availableFields, multiValueFields, "", namespaces, optionalFields, false, false);
                            }
                        }
                        // Only the first binding operation with this name is processed, even when
                        // the binding lists the name more than once.
                        break;
                    }
                }
            }

            // Remove duplicated nodes due to import schema statement
            for (int i = availableFields.Count - 2; i >= 0; i += -1)
            {
                // Walks backwards so RemoveAt doesn't shift entries still to be visited. A field
                // followed by one of its own children is a container and is dropped; for example
                // "Order" followed by "Order\Id" removes "Order". In hierarchical mode repeated
                // fields are kept, since they become nested tables.
                if (!((hierarchical && availableFields[i].IsRepeated)))
                {
                    if ((availableFields[i + 1].Name.StartsWith((availableFields[i].Name + "\\"))))
                    {
                        availableFields.RemoveAt(i);
                    }
                }
            }

            // Filter results
            if (!string.IsNullOrEmpty(xpath))
            {
                // With xpath "Order": the field "Order" becomes "text()", "Order\Id" becomes "Id",
                // "Order.code" becomes ".code", and "Customer" is removed. Strings.Replace swaps
                // only the first match, ignoring case.
                for (int i = availableFields.Count - 1; i >= 0; i += -1)
                {
                    if ((availableFields[i].Name == xpath))
                    {
                        availableFields[i].Name = TEXTNODE;
                    }
                    else if (availableFields[i].Name.StartsWith(xpath + "\\") || availableFields[i].Name.StartsWith(xpath + "."))
                    {
                        availableFields[i].Name = Strings.Replace(availableFields[i].Name, xpath + "\\", "", 1, 1, CompareMethod.Text);
                        availableFields[i].Name = Strings.Replace(availableFields[i].Name, xpath + ".", ".", 1, 1, CompareMethod.Text);
                    }
                    else
                    {
                        availableFields.RemoveAt(i);
                    }
                }
            }

            // The root name becomes the wrapper element of the request body. It is "" when no SOAP
            // binding or matching operation was found.
            return rootName;
        }

        /// <summary>
        /// Gets the WSDL binding that utilises the SOAP protocol
        /// </summary>
        /// <param name="serviceDescriptions"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private Binding GetSoapBinding(List<ServiceDescription> serviceDescriptions)
        {
            // Checks descriptions, then bindings, then extensions in order and returns the first
            // match. The exact type comparison excludes the SOAP 1.2 binding extension, whose type
            // derives from SoapBinding.
            foreach (ServiceDescription serviceDescription in serviceDescriptions)
            {
                foreach (Binding binding in serviceDescription.Bindings)
                {
                    foreach (ServiceDescriptionFormatExtension extension in binding.Extensions)
                    {
                        if (extension.GetType() == typeof(System.Web.Services.Description.SoapBinding))
                        {
                            return binding;
                        }
                    }
                }
            }

            return null;
        }

        private Operation GetPortOperation(List<ServiceDescription> sds, string name)
        {
            // Only the first port type of each description is searched. The result is null when no
            // description has an operation with this name.
            foreach (ServiceDescription sd in sds)
            {
                if (sd.PortTypes.Count > 0)
                {
                    foreach (Operation operation in sd.PortTypes[0].Operations)
                    {
                        if ((operation.Name == name))
                        {
                            return operation;
                        }
                    }
                }
            }
            return null;
        }

        private Message GetMessage(List<ServiceDescription> srvDescriptions, string inputMessageName)
        {
            // Messages are looked up by local name across all descriptions, and the first
            // description that has the name wins.
            foreach (ServiceDescription serviceDescription in srvDescriptions)
            {
                if ((serviceDescription.Messages[inputMessageName] != null))
                {
                    return serviceDescription.Messages[inputMessageName];
                }
            }

            throw new ApplicationException("No message definitions found in WSDL");
        }

        /// <summary>
        /// Build the SOAP envelope for the HTTP request
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="query"></param>
        /// <param name="criteria"></param>
        /// <param name="username"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private string BuildSoapEnvelope(List<ServiceDescription> srvDescriptions, string connectionString, string query, DataFilter criteria, string username, string password, bool windowsAuthentication)
        {
            string sEnvelopeClose = null;
            string parameters = "";
            XmlDocument xmlParams = new XmlDocument();
            string paramsNamespace = null;
            // The root name starts as the operation name and is replaced by the schema's root
            // element name in both branches below.
            string rootName = query;

            // With criteria, parameter elements are built from the input schema and filled with
            // filter values. Without criteria, the schema is walked only to get the root name and
            // namespace, and the body gets an empty wrapper element.
            if ((criteria != null))
            {
                xmlParams = CreateParamNodes(MethodGuid, srvDescriptions, query, ref paramsNamespace, ref rootName, criteria, connectionString, username, password, windowsAuthentication);
            }
            else
            {
                rootName = GetWebServiceSchema(MethodGuid, srvDescriptions, query, "", true, ref paramsNamespace, new List<XmlField>(), new List<string>(), new Dictionary<string, string>(), connectionString, new List<string>(), username, password, windowsAuthentication);
            }

            // The paramns prefix is bound to the input message namespace. The optional header
            // comes before the Body, as the SOAP envelope requires.
            string sEnvelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + "<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:paramns=\"" + paramsNamespace + "\">"
                + BuildSoapHeader(connectionString, query, criteria, windowsAuthentication)
                + "<soap:Body>";
            sEnvelopeClose = "</soap:Body></soap:Envelope>";

            // The placeholder params element is dropped; only its children go inside the paramns
            // root. For example, root "GetOrders" with CustomerId 5 gives
            // <paramns:GetOrders><paramns:CustomerId>5</paramns:CustomerId></paramns:GetOrders>.
            if ((xmlParams.DocumentElement != null))
            {
                // Add prefix to params nodes...in a very dodgy xml manner
                XmlElement root = xmlParams.DocumentElement;
                if (!string.IsNullOrEmpty(paramsNamespace))
                {
                    root = PrefixNodesRecursive(root, paramsNamespace);
                }
                parameters = string.Format("<paramns:{0}>{1}</paramns:{0}>", rootName, root.InnerXml);
            }
            else
            {
                parameters = string.Format("<paramns:{0}></paramns:{0}>", rootName);
            }

            // The blankns marker only tells PrefixNodesRecursive which elements to leave
            // unqualified. It is removed here by plain text replacement before sending.
            parameters = parameters.Replace(" blankns=\"blankns\"", "");
            return sEnvelope + parameters + sEnvelopeClose;
        }

        protected virtual string BuildSoapHeader(string connectionString, string query, DataFilter criteria, bool windowsAuthentication)
        {
            // A header is produced only when Windows authentication is on and the current claims
            // principal has an AccessToken claim. Otherwise the string is empty and nothing is
            // inserted.
            if (!windowsAuthentication)
            {
                return "";
            }
            var accessToken = ClaimsPrincipal.Current.FindFirst("AccessToken");
            if (accessToken == null)
            {
                return "";
            }

            // The claim value is inserted as raw markup inside wsse:Security, so it must already
            // be well-formed XML. Derived providers can override this method to supply a different
            // header.
            return "<soap:Header><wsse:Security xmlns:wsse=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\">" + accessToken.Value + "</wsse:Security></soap:Header>";
        }

        /// <summary>
        /// Create parameter XML nodes from the schema
        /// </summary>
        /// <param name="operation"></param>
        /// <param name="srvDescriptions"></param>
        /// <param name="paramsNamespace"></param>
        /// <param name="criteria"></param>
        /// <param name="connectionString"></param>
        /// <param name="username"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private XmlDocument CreateParamNodes(Guid objectType, List<ServiceDescription> srvDescriptions, string operation, ref string paramsNamespace, ref string rootName, DataFilter criteria, string connectionString, string username, string password, bool windowsAuthentication)
        {
            XmlDocument xmlParams = new XmlDocument();
            List<XmlField> schema = new List<XmlField>();
            List<string> multiValueFields = new List<string>();
            Dictionary<string, string> namespaces = new Dictionary<string, string>();
            XmlNamespaceManager ns = null;
            List<string> optionalFields = new List<string>();

            // The params element is only a container: BuildSoapEnvelope keeps its children and
            // discards the element itself.
            using (XmlReader reader = XmlReader.Create(new StringReader("<params></params>"), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
            {
                xmlParams.Load(reader);
            }

            // Walking the input schema fills four things at once: field paths, paths that may
            // repeat, optional paths, and the namespace map.
            rootName = GetWebServiceSchema(objectType, srvDescriptions, operation, "", true, ref paramsNamespace, schema, multiValueFields, namespaces, connectionString, optionalFields, username, password, windowsAuthentication);
            // The manager inverts the map to prefix-to-URI, so prefixed paths can be created and
            // selected in the parameter document.
            ns = GetNamespace(xmlParams.NameTable, namespaces);

            // Insert nodes into param document based on schema
            foreach (XmlField field in schema)
            {
                // Names starting with "[" are skipped. The attribute part is cut off, so only
                // elements are created; for example "Order\Item.id" creates "Order\Item", and the
                // attribute is set later from the criteria.
                if (!string.IsNullOrEmpty(field.Name) && !field.Name.StartsWith("["))
                {
                    if ((field.Name.IndexOf('.') > -1))
                    {
                        field.Name = field.Name.Substring(0, field.Name.IndexOf('.'));
                    }

                    // Insert node into params for each schema branch
                    CreateParamNode(xmlParams.DocumentElement, field, ns);
                }
            }

            // prepare an generate the extra key fields without applying this client's criteria just yet
            List<string> extraKeyFields = new List<string>();
            // Only the names are gathered here. CreateParamNodesRecursive skips comparisons on
            // them, so they never appear in the SOAP body.
            foreach (XmlField field in AdditionalKeyFields(connectionString, objectType, criteria))
            {
                extraKeyFields.Add(field.Name);

            }

            // Values must be filled before cleansing. Otherwise every optional element would still
            // look empty and would be removed.
            CreateParamNodesRecursive(criteria, xmlParams, multiValueFields, ns, extraKeyFields);
            CleanseOptionalNodeRecursive(xmlParams, optionalFields, "");
            return xmlParams;
        }

        /// <summary>
        /// Create XML param nodes from the query criteria
        /// </summary>
        /// <param name="criteria"></param>
        /// <param name="params"></param>
        /// <param name="ns"></param>
        /// <remarks></remarks>
        private void CreateParamNodesRecursive(DataFilter criteria, XmlDocument @params, List<string> multiValuefields, XmlNamespaceManager ns, List<string> extraKeyFields)
        {
            // AllOf and AnyOf are treated the same: every comparison under either one becomes a
            // parameter value. Other clause types add nothing.
            if ((criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf))
            {
                foreach (DataFilter subFilter in criteria.SubFilters)
                {
                    CreateParamNodesRecursive(subFilter, @params, multiValuefields, ns, extraKeyFields);
                }
            }
            else if ((criteria.DataFilterType == ClauseType.Comparison))
            {
                string element = criteria.FieldName;

                // Put new value into elements. If element contains text like "\TEXT()\@Attr1" then put the value into the element text and @Attr1 into the element's Attr1 attribute
                if ((!string.IsNullOrEmpty(element) && !element.StartsWith("[") && ! extraKeyFields.Contains(element)))
                {
                    string attribute = null;
                    XmlElement param = null;

                    // Remove index and find property
                    if ((element.IndexOf('.') > -1))
                    {
                        attribute = element.Substring(element.IndexOf('.') + 1);
                        element = element.Substring(0, element.IndexOf('.'));
                    }
                    else
                    {
                        attribute = "";
                    }
                    // Backslash paths become XPath relative to the params element, with prefixes
                    // resolved through ns. This only finds elements that CreateParamNode built
                    // from the schema.
                    param = (XmlElement)@params.DocumentElement.SelectSingleNode(element.Replace("\\", "/"), ns);
                    // Empty or null values leave the element untouched, so optional elements left
                    // empty can be removed by CleanseOptionalNodeRecursive.
                    if (!string.IsNullOrEmpty(criteria.FieldValue))
                    {
                        if (string.IsNullOrEmpty(attribute))
                        {
                            // Multi value field
                            if ((multiValuefields.Contains(element) && !string.IsNullOrEmpty(param.InnerText)))
                            {
                                // Duplicate sibling element
                                XmlElement newNode = null;
                                newNode = (XmlElement)param.CloneNode(true);
                                param.ParentNode.AppendChild(newNode);
                                param = newNode;
                            }

                            param.InnerText = criteria.FieldValue;
                        }
                        else
                        {
                            param.SetAttribute(attribute, criteria.FieldValue);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Create tree of XML params nodes
        /// </summary>
        /// <param name="parentNode"></param>
        /// <param name="path"></param>
        /// <param name="ns"></param>
        /// <remarks></remarks>
        private void CreateParamNode(XmlElement parentNode, XmlField path, XmlNamespaceManager ns)
        {
            string nodeName = null;
            XmlElement newNode = null;
            string ns1 = null;

            // Create node if doesn't exist
            if ((path.Name.IndexOf('\\') > -1))
            {
                // Only the first path segment is handled at each level; for example
                // "Order\Item\Id" creates or finds "Order" and then recurses with "Item\Id".
                // Existing elements are reused, so fields that share a prefix share elements.
                nodeName = path.Name.Substring(0, path.Name.IndexOf('\\'));
            }
            else
            {
                nodeName = path.Name;
            }
            if ((parentNode.SelectSingleNode(nodeName, ns) == null))
            {
                // A prefixed name is created in the namespace mapped to that prefix. A field
                // flagged NoNamespace gets the blankns marker, so PrefixNodesRecursive leaves it
                // unqualified. Any other element gets no namespace here and is moved into paramns
                // later.
                if ((nodeName.Contains(":")))
                {
                    ns1 = nodeName.Substring(0, nodeName.IndexOf(':'));
                    newNode = parentNode.OwnerDocument.CreateElement(nodeName, ns.LookupNamespace(ns1));
                }
                else if (path.NoNamespace)
                {
                    newNode = parentNode.OwnerDocument.CreateElement(nodeName);
                    newNode.SetAttribute("blankns", "blankns");
                }
                else
                {
                    newNode = parentNode.OwnerDocument.CreateElement(nodeName);
                }
                parentNode.AppendChild(newNode);
            }
            else
            {
                newNode = ((XmlElement)(parentNode.SelectSingleNode(nodeName, ns)));
            }

            if ((path.Name.IndexOf('\\') > -1))
            {
                // The rest of the path is written back into the same XmlField, so after the call
                // the caller's field holds only the last segment.
                path.Name = path.Name.Substring(path.Name.IndexOf('\\') + 1);
                CreateParamNode(newNode, path, ns);
            }
        }

        /// <summary>
        /// Removes the node if it has no child nodes and no value and it's an optional parameter
        /// </summary>
        /// <param name="paramNode"></param>
        /// <param name="optionalFields"></param>
        /// <param name="currentPath"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private bool CleanseOptionalNodeRecursive(XmlNode paramNode, List<string> optionalFields, string currentPath)
        {
            bool isEmpty = true;

            // Children are walked backwards so that RemoveChild doesn't shift indices still to be
            // visited.
            for (int i = paramNode.ChildNodes.Count - 1; i >= 0; i += -1)
            {
                XmlNode childNode = paramNode.ChildNodes[i];

                string path = null;
                // Paths use the same backslash form as schema field names. The document's own
                // element (params) gets an empty path, its children their own name, and deeper
                // elements are joined; for example params/Order/Id gives "Order\Id".
                if (currentPath.Length == 0)
                {
                    if (childNode.ParentNode is XmlDocument)
                    {
                        path = "";
                    }
                    else
                    {
                        path = childNode.Name;
                    }
                }
                else
                {
                    path = currentPath + "\\" + childNode.Name;
                }

                // A child with content makes this node count as non-empty. An empty child is
                // removed only when its path is listed as optional; empty required elements are
                // kept.
                if (CleanseOptionalNodeRecursive(childNode, optionalFields, path))
                {
                    // The child node has contents - can't remove it
                    isEmpty = false;
                }
                else if (optionalFields.Contains(path))
                {
                    // Child node is empty
                    paramNode.RemoveChild(childNode);
                }
            }

            // The blankns marker alone doesn't count as content, but any other attribute does.
            bool isBlankAttr = false;
            if ((paramNode.Attributes != null && paramNode.Attributes.Count > 0))
            {
                if ((paramNode is XmlElement))
                {
                    isBlankAttr = ((XmlElement)paramNode).HasAttribute("blankns");
                }
            }
            // A node is empty only when no child has content, it has no value of its own, and it
            // has no attributes apart from the marker. A text node with text therefore makes its
            // parent non-empty.
            if ((isEmpty && string.IsNullOrEmpty(paramNode.Value)))
            {
                if ((isBlankAttr && paramNode.Attributes.Count <= 1) || (!isBlankAttr && paramNode.Attributes.Count <= 0))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Get the web service's SOAP action
        /// </summary>
        /// <param name="srvDescriptions"></param>
        /// <param name="operation"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private string GetSoapAction(List<ServiceDescription> srvDescriptions, string operation)
        {
            // Obtain SOAP action
            foreach (OperationBinding binding in GetSoapBinding(srvDescriptions).Operations)
            {
                // The first extension is assumed to be the soap:operation element. If no binding
                // operation has this name with an extension, the action is "".
                if ((binding.Name == operation && binding.Extensions.Count > 0))
                {
                    return ((SoapOperationBinding)(binding.Extensions[0])).SoapAction;
                }
            }
            return "";
        }

        /// <summary>
        /// Obtain the web service's address location
        /// </summary>
        /// <param name="srvDescriptions"></param>
        /// <param name="url"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private string GetAddressLocation(List<ServiceDescription> srvDescriptions, string url)
        {
            Binding binding = GetSoapBinding(srvDescriptions);

            foreach (ServiceDescription serviceDescription in srvDescriptions)
            {
                // Only the first port of the first service in each description is checked, and
                // descriptions are tried in order. When none has a SOAP address, the WSDL URL is
                // returned.
                if (serviceDescription.Services.Count > 0 && serviceDescription.Services[0].Ports.Count > 0)
                {
                    foreach (ServiceDescriptionFormatExtension extension in serviceDescription.Services[0].Ports[0].Extensions)
                    {
                        if ((extension is SoapAddressBinding))
                        {
                            return (((SoapAddressBinding)(serviceDescription.Services[0].Ports[0].Extensions[0])).Location);
                        }
                    }
                }
            }
            return url;
        }

        /// <summary>
        /// Parse XML response and put data into the Data Table
        /// </summary>
        /// <param name="xmlData"></param>
        /// <param name="data"></param>
        /// <param name="namespaces"></param>
        /// <param name="xpath"></param>
        /// <param name="criteria"></param>
        /// <remarks></remarks>
        private void FillDataTable(XmlElement xmlData, List<DataTable> data, Dictionary<string, string> namespaces, string xpath, DataFilter criteria)
        {
            DataRow drRow = null;
            XmlNodeList xmlResults = null;
            string repeatingNodename = "";
            XmlNamespaceManager ns = null;
            bool childNode = false;
            DataTable data0 = data[0];

            // The prefixes come from the output schema's namespace map, plus env for the SOAP
            // envelope, so that the XPath expressions below resolve.
            ns = GetNamespace(xmlData.OwnerDocument.NameTable, namespaces);
            ns.AddNamespace("env", "http://schemas.xmlsoap.org/soap/envelope/");

            // A fault in the body is thrown as a SoapException before any row is built.
            CheckForSoapFault(xmlData, ns);

            if ((string.IsNullOrEmpty(xpath)))
            {
                // More than one table means hierarchical output. When the response element's first
                // two children share a name, each child becomes a row. Otherwise the rows come
                // from the Body's children, so the response element itself is one row.
                if (data.Count > 1)
                {
                    data0.BeginLoadData();

                    bool root = true;
                    XmlElement rootNode = (XmlElement)(xmlData.SelectSingleNode("//env:Body/*[1]", ns));
                    if ((rootNode.ChildNodes.Count > 1) && (rootNode.ChildNodes[0].Name != rootNode.ChildNodes[1].Name))
                    {
                        // Root is service node
                        root = false;
                        rootNode = (XmlElement)(xmlData.SelectSingleNode("//env:Body", ns));
                    }

                    foreach (XmlElement task in rootNode)
                    {
                        DataRow newRow = data0.NewRow();

                        FillInfo(newRow, "", root, task, namespaces, data);

                        data0.Rows.Add(newRow);
                    }
                    data0.EndLoadData();
                }
                else
                {
                    drRow = data0.NewRow();
                    // Flat output with no sub-path: the first element whose next sibling has the
                    // same name marks the repeating rows. Without one, the whole response becomes
                    // a single row of leaf values.
                    XmlElement repeatingNode = FindRepeatingNode((XmlElement)(xmlData.SelectSingleNode("//env:Body/*[1]", ns)), "", ref repeatingNodename, namespaces);
                    if ((repeatingNode == null))
                    {
                        FillNonRepeatingInfo(drRow, "", (XmlElement)(xmlData.SelectSingleNode("//env:Body/*[1]", ns)), "", namespaces);
                        data0.Rows.Add(drRow);
                    }
                    else
                    {
                        // Every child of the same parent with the repeating name is selected, even
                        // when it isn't next to the first one.
                        xmlResults = repeatingNode.ParentNode.SelectNodes("*[name()='" + repeatingNode.Name + "']");
                        // The template row holds values found before the repeating element.
                        // Scanning stops at the level where it appears, and these values are
                        // copied into every result row.
                        FillNonRepeatingInfo(drRow, "", (XmlElement)(xmlData.SelectSingleNode("//env:Body/*[1]", ns)), repeatingNode.Name, namespaces);
                        childNode = true;
                    }
                }
            }
            else
            {
                drRow = data0.NewRow();
                // ApplyCriteria may rewrite the sub-path using the criteria before it is evaluated
                // against the response element. Each match becomes a row, with column paths
                // relative to the match, as the xpath filtering in GetWebServiceSchema named them.
                xpath = ApplyCriteria(ref xpath, criteria, true);
                xmlResults = xmlData.SelectSingleNode("//env:Body/*[1]", ns).SelectNodes(xpath, ns);
                childNode = false;
            }

            if ((xmlResults != null))
            {
                data0.BeginLoadData();

                // Assign all rows in results node to dataRows
                foreach (XmlElement task in xmlResults)
                {
                    DataRow newRow = null;

                    // Use template for starter row
                    newRow = CloneDataRow(drRow);
                    // Each row starts as a copy of the template. Rows inside the repeating branch
                    // build their paths from the repeating element's parent path.
                    FillInfo(newRow, repeatingNodename, childNode, task, namespaces, data);
                    data0.Rows.Add(newRow);
                }
                data0.EndLoadData();
            }
        }

        /// <summary>
        /// Search recursively until it finds an XML node with 2 or more child nodes with the same name
        /// </summary>
        /// <param name="xmlData"></param>
        /// <param name="parentPath"></param>
        /// <param name="repeatingNodePath"></param>
        /// <param name="namespaces"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private XmlElement FindRepeatingNode(XmlElement xmlData, string parentPath, ref string repeatingNodePath, Dictionary<string, string> namespaces)
        {
            string path = null;

            if ((xmlData.HasChildNodes))
            {
                XmlElement foundNode = null;
                foreach (XmlNode childNode in xmlData.ChildNodes)
                {
                    if ((childNode is XmlElement))
                    {
                        if ((parentPath.Length == 0))
                        {
                            path = GetNodeDisplayNameByUri(childNode.NamespaceURI, childNode.LocalName, namespaces);
                        }
                        else
                        {
                            path = parentPath + "\\" + GetNodeDisplayNameByUri(childNode.NamespaceURI, childNode.LocalName, namespaces);
                        }
                        // Search is depth-first, checking each child before moving to its next
                        // sibling, and the first match wins. For Resp/Orders/Order, Order, the
                        // repeating path is "Orders", made from prefixed display names.
                        if (childNode.NextSibling != null && childNode.NextSibling.Name == childNode.Name)
                        {
                            repeatingNodePath = parentPath;
                            return ((XmlElement)(childNode));
                        }
                        else
                        {
                            foundNode = FindRepeatingNode((XmlElement)(childNode), path, ref repeatingNodePath, namespaces);
                            if ((foundNode != null))
                            {
                                return foundNode;
                            }
                        }
                    }
                }
            }
            return null;
        }

        private void FillNonRepeatingInfo(DataRow currentRow, string parentPath, XmlElement xmlData, string repeatingNodeName, Dictionary<string, string> namespaces)
        {
            string path = null;

            // Only run if any child nodes exist
            foreach (XmlNode childNode in xmlData.ChildNodes)
            {
                if ((childNode is XmlElement))
                {
                    // Qualified names are compared. Returning stops this level only; outer levels
                    // go on scanning their remaining siblings.
                    if ((childNode.Name == repeatingNodeName))
                    {
                        return;
                    }
                    else
                    {
                        if ((parentPath.Length == 0))
                        {
                            path = GetNodeDisplayNameByUri(childNode.NamespaceURI, childNode.LocalName, namespaces);
                        }
                        else
                        {
                            path = parentPath + "\\" + GetNodeDisplayNameByUri(childNode.NamespaceURI, childNode.LocalName, namespaces);
                        }
                        if (currentRow.Table.Columns.Contains(path))
                        {
                            // A value is written only for leaf elements or elements whose first
                            // child is text. Containers get no value of their own.
                            if ((!childNode.HasChildNodes || childNode.FirstChild.NodeType == XmlNodeType.Text))
                            {
                                SetColumnValue(currentRow, path, childNode.InnerText);
                            }
                        }
                        // Attributes fill columns named "path.attribute", for example
                        // "Order.code".
                        foreach (XmlAttribute attrib in childNode.Attributes)
                        {
                            if ((currentRow.Table.Columns.Contains(path + "." + attrib.Name)))
                            {
                                SetColumnValue(currentRow, path + "." + attrib.LocalName, attrib.InnerText);
                            }
                        }

                        if ((childNode.HasChildNodes))
                        {
                            FillNonRepeatingInfo(currentRow, path, (XmlElement)(childNode), repeatingNodeName, namespaces);
                        }
                    }
                }
                else if ((childNode is XmlText && currentRow.Table.Columns.Contains(parentPath)))
                {
                    SetColumnValue(currentRow, parentPath, childNode.Value);
                }
            }
        }

        private void FillInfo(DataRow currentRow, string parentPath, bool childNode, XmlElement node, Dictionary<string, string> namespaces, List<DataTable> data)
        {
            string currentPath = "";

            // When childNode is true, the node's display name is added to the path. When false,
            // the node is the row root and its path stays empty.
            if ((childNode))
            {
                if ((parentPath.Length == 0))
                {
                    currentPath = GetNodeDisplayNameByUri(node.NamespaceURI, node.LocalName, namespaces);
                }
                else
                {
                    currentPath = parentPath + "\\" + GetNodeDisplayNameByUri(node.NamespaceURI, node.LocalName, namespaces);
                }
            }
            // A row root with an empty path puts all its inner text into the text() column when
            // that column exists.
            if ((string.IsNullOrEmpty(currentPath) && currentRow.Table.Columns.Contains(TEXTNODE)))
            {
                SetColumnValue(currentRow, TEXTNODE, node.InnerText);
            }
            else if ((currentRow.Table.Columns.Contains(currentPath)))
            {
                string tableColumn;
                // A DataTable-typed column holds a nested table. On first use, the same-named
                // template from data is cloned (structure only), colons are removed from its name,
                // and it is stored in the cell. Each occurrence then adds a new nested row, and
                // filling continues in that row, so two Line elements give two rows.
                if ((currentRow.Table.Columns[currentPath].DataType == typeof(DataTable)))
                {
                    DataTable subDataTable;
                    if (currentRow[currentPath] == DBNull.Value)
                    {
                        subDataTable = data.FirstOrDefault(dt => dt.TableName == currentPath);
                        if (subDataTable != null)
                        {
                            subDataTable = subDataTable.Clone();
                            subDataTable.TableName = subDataTable.TableName.Replace(":", "");
                            currentRow[currentPath] = subDataTable;
                        }
                    }
                    else
                    {
                        subDataTable = (DataTable)currentRow[currentPath];
                    }
                    if (subDataTable != null)
                    {
                        currentRow = subDataTable.NewRow();
                        subDataTable.Rows.Add(currentRow);
                    }
                    // Inside a nested row, the element's own value goes to the "path\text()"
                    // column rather than to the path itself.
                    tableColumn = currentPath + "\\text()";
                }
                else
                {
                    tableColumn = currentPath;
                }
                if (((!node.HasChildNodes || node.FirstChild.NodeType == XmlNodeType.Text)))
                {
                    SetColumnValue(currentRow, tableColumn, node.InnerText);
                }
            }
            // Attribute columns use the path plus a dot. For a row root the path is empty, giving
            // ".code", which matches the names that xpath filtering produces.
            foreach (XmlAttribute xmlAttribute in node.Attributes)
            {
                string attribPath = null;
                attribPath = currentPath + "." + xmlAttribute.Name;
                if ((currentRow.Table.Columns.Contains(attribPath)))
                {
                    SetColumnValue(currentRow, attribPath, xmlAttribute.InnerText);
                }
            }
            if ((node.HasChildNodes))
            {
                foreach (XmlNode childNode1 in node.ChildNodes)
                {
                    if ((childNode1 is XmlElement))
                    {
                        // Only element children are followed, and they take the current row, which
                        // is a nested row when one was opened above.
                        FillInfo(currentRow, currentPath, true, (XmlElement)(childNode1), namespaces, data);
                    }
                }
            }
        }

        private DataRow CloneDataRow(DataRow templateRow)
        {
            // A new detached row from the same table gets every column copied by ordinal. The
            // caller adds it to the table.
            DataRow dr = null;
            dr = templateRow.Table.NewRow();
            foreach (DataColumn dc in templateRow.Table.Columns)
            {
                dr[dc.Ordinal] = templateRow[dc.Ordinal];
            }
            return dr;
        }

        /// <summary>
        /// Return list of object types supported by datasource
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        /// <remarks></remarks>
        public override DatasourceProvider.ObjectType[] ObjectTypes()
        {
            // Both identifier properties are virtual, so overriding them changes the GUIDs listed
            // here.
            return new DatasourceProvider.ObjectType[] {
          new DatasourceProvider.ObjectType(HierarchicalMethodGuid, "HierarchicalMethod", false),
          new DatasourceProvider.ObjectType(MethodGuid, "Method", false)
        };
        }

        /// <summary>
        /// Test to see if connection can be established
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <param name="windowsAuthentication"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public override bool TestConnection(string connectionString, string userName, string password, bool windowsAuthentication)
        {
            bool ret = false;
            ret = false;

            try
            {
                // Success means discovery threw nothing. A URL that yields no WSDL still returns
                // true, because a null result counts as success.
                CreateDescriptions(connectionString, userName, password, windowsAuthentication);
                ret = true;

            }
            catch (Exception ex)
            {
                DatasourceProvider.LogEvent(ex.ToString(), 1);
                // The failure is logged before it is rethrown to the caller.
                throw ex;
            }
            return ret;
        }

        /// <summary>
        /// Retrieve list of available object
        /// </summary>
        /// <param name="connectionString"></param>
        /// <param name="objectType"></param>
        /// <param name="windowsAuthentication"></param>
        /// <param name="prefixText"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public override string[] ObjectList(string connectionString, Guid objectType, string username, string password, bool windowsAuthentication, string prefixText)
        {
            List<string> schemaList = new List<string>();
            XNamespace wsdl = "http://schemas.xmlsoap.org/wsdl/";

            try
            {
                // The connection string is loaded directly as XML, without the supplied
                // credentials. Only direct wsdl:binding children of the root are read, and
                // operation names repeated across bindings stay as duplicates.
                foreach (var method in XElement.Load(connectionString).Elements(wsdl + "binding").Elements(wsdl + "operation").Where(m => m.Attribute("name").Value.StartsWith(prefixText)))
                {
                    schemaList.Add(method.Attribute("name").Value);
                }
            }
            catch
            {
                // May fail due to login failure so just ignore
            }

            // Any failure, including login, parse, or a missing name attribute, yields an empty
            // array.
            return schemaList.ToArray();
        }

        /// <summary>
        /// Return list of supported filter types
        /// </summary>
        /// <param name="objectType"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public override List<ComparisonType> SuppportedFilterComparisions(Guid objectType)
        {
            // Flat queries support only equality, which matches how the filter values become
            // request parameters.
            return new List<ComparisonType>
            {
                ComparisonType.Equals
            };
        }

        /// <summary>
        /// Return list of supported filter types
        /// </summary>
        /// <param name="objectType"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public override List<ComparisonType> SupportedHierarchicalFilterComparisons(Guid objectType)
        {
            // Hierarchical object types report a wider set of comparisons than flat ones.
            return new List<ComparisonType>
            {
                ComparisonType.Equals,
                ComparisonType.GreaterThan,
                ComparisonType.LessThan,
                ComparisonType.GreaterThanOrEquals,
                ComparisonType.LessThanOrEquals,
                ComparisonType.ContainedIn
            };
        }

        private string GetNodeDisplayNameByUri(string namespaceUri, string name, Dictionary<string, string> namespaces)
        {
            // For example, a URI mapped to "tns" with local name "Id" gives "tns:Id". An unmapped
            // or empty URI gives just "Id". Column lookups depend on these exact strings.
            if ((!string.IsNullOrEmpty(namespaceUri) && namespaces.ContainsKey(namespaceUri)))
            {
                return namespaces[namespaceUri] + ":" + name;
            }
            else
            {
                return name;
            }
        }

        private XmlNamespaceManager GetNamespace(XmlNameTable nameTable, Dictionary<string, string> namespaces)
        {
            XmlNamespaceManager ns = new XmlNamespaceManager(nameTable);
            foreach (string s in namespaces.Keys)
            {
                // The map is stored URI-to-prefix, so it is inverted here into prefix-to-URI
                // registrations.
                ns.AddNamespace(namespaces[s], s);
            }
            return ns;
        }

        private void SplitQuery(string query, ref string operation, ref string xpath)
        {

            // A null query leaves both outputs as the caller set them.
            if ((query == null))
                return;

            // Only the first backslash splits the query. Later backslashes stay in the xpath as
            // path separators.
            if ((query.Contains(@"\")))
            {
                operation = query.Substring(0, query.IndexOf('\\'));
                xpath = query.Substring(query.IndexOf('\\') + 1);
            }
            else
            {
                operation = query;
                xpath = "";
            }
        }


        private void ImportSchema(XmlSchemaSet schemaSet, List<ServiceDescription> srvDescriptions, string connectionString)
        {
            // Relative locations are resolved against the WSDL URL, for example "types.xsd" next
            // to the WSDL file.
            Uri uriBase = new Uri(connectionString);

            foreach (ServiceDescription description in srvDescriptions)
            {
                foreach (Import wsdlImport in description.Imports)
                {
                    if (!string.IsNullOrEmpty(wsdlImport.Location))
                    {
                        Uri myUri = new Uri(uriBase, wsdlImport.Location);
                        try
                        {
                            // A failed import is skipped, so the other imports and the inline
                            // schemas are still loaded.
                            schemaSet.Add(wsdlImport.Namespace, myUri.AbsoluteUri);
                        }
                        catch
                        {

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Only xs:import entries with a schemaLocation are loaded; includes and redefines are not.
        /// Unlike the WSDL overload, a failure here propagates to the caller.
        /// </summary>
        private void ImportSchema(XmlSchemaSet schemaSet, XmlSchema schema, string connectionString)
        {

            Uri uriBase = new Uri(connectionString);
            foreach (XmlSchemaObject schemaImport in schema.Includes)
            {
                if (schemaImport is XmlSchemaImport && !string.IsNullOrEmpty(((XmlSchemaImport)schemaImport).SchemaLocation))
                {
                    Uri uri = new Uri(uriBase, ((XmlSchemaImport)schemaImport).SchemaLocation);
                    schemaSet.Add(((XmlSchemaImport)schemaImport).Namespace, uri.AbsoluteUri);
                }
            }
        }

        private void CheckForSoapFault(XmlElement xmlData, XmlNamespaceManager ns)
        {
            XmlNode fault = null;
            // The path is relative to the document element, i.e. Envelope/Body/Fault in the SOAP
            // 1.1 envelope namespace.
            fault = xmlData.SelectSingleNode("env:Body/env:Fault", ns);
            if ((fault != null))
            {
                // Fault child elements are selected unqualified. A missing faultstring element
                // throws a NullReferenceException here, which the caller wraps. The faultactor
                // element is optional.
                XmlNode faultActor = fault.SelectSingleNode("faultactor", ns);
                throw new SoapException(fault.SelectSingleNode("faultstring", ns).InnerText, new XmlQualifiedName(fault.SelectSingleNode("faultcode", ns).InnerXml), faultActor != null ? faultActor.InnerText : null, fault.SelectSingleNode("detail/*[1]", ns));
            }
        }

        private void AddDataSetSchema(XmlSchemaSet schemaSet)
        {
            // An element named schema is declared, typed as a string restriction. It lives in a
            // generated schema that targets the XML Schema namespace.
            var schemaNode = new XmlSchemaElement();
            schemaNode.Name = "schema";
            var schemaType = new XmlSchemaSimpleType();
            schemaType.Name = "schemaType";
            var contentRestriction = new XmlSchemaSimpleTypeRestriction();
            contentRestriction.BaseTypeName = new XmlQualifiedName("string", "http://www.w3.org/2001/XMLSchema");
            schemaType.Content = contentRestriction;
            schemaNode.SchemaTypeName = new XmlQualifiedName("schemaType", "http://www.w3.org/2001/XMLSchema");

            var soapSchema = new XmlSchema();
            soapSchema.TargetNamespace = "http://www.w3.org/2001/XMLSchema";
            soapSchema.Items.Add(schemaNode);
            soapSchema.Items.Add(schemaType);
            // It must be added before Compile, which is where references to the element are
            // resolved.
            schemaSet.Add(soapSchema);
        }

        private XmlElement PrefixNodesRecursive(XmlElement element, string nodeNamespace)
        {
            XmlElement newNode;

            // An unqualified element without the blankns marker is rebuilt as paramns:Name in the
            // message namespace, keeping its attributes. Other elements are copied shallowly,
            // which keeps their attributes.
            if (string.IsNullOrEmpty(element.NamespaceURI) && !element.HasAttribute("blankns"))
            {
                newNode = element.OwnerDocument.CreateElement("paramns", element.Name, nodeNamespace);
                foreach (XmlAttribute attrib in element.Attributes)
                {
                    newNode.Attributes.Append((XmlAttribute)attrib.CloneNode(false));
                }
            }
            else
            {
                newNode = (XmlElement)element.CloneNode(false);
            }

            // Only element and text children are carried over. The new tree belongs to the same
            // document but isn't attached to it.
            foreach (XmlNode childNode in element.ChildNodes)
            {
                if ((childNode is XmlElement))
                {
                    newNode.AppendChild(PrefixNodesRecursive((XmlElement)childNode, nodeNamespace));
                }
                else if ((childNode is XmlText))
                {
                    newNode.AppendChild(((XmlText)childNode).CloneNode(true));
                }
            }

            return (newNode);
        }

        private ICredentials GetRequestCredentials(string connectionString, string username, string password, bool windowsAuthentication)
        {
            if (windowsAuthentication && !string.IsNullOrEmpty(username))
            {
                CredentialCache cache = new CredentialCache();
                string domain = "";

                if (username.IndexOf(@"\") > -1)
                {
                    domain = username.Substring(0, username.IndexOf(@"\"));
                    username = username.Substring(username.IndexOf(@"\") + 1);
                }

                cache.Add(new Uri(connectionString), "NTLM", new NetworkCredential(username, password, domain));
                cache.Add(new Uri(connectionString), "Kerberos", new NetworkCredential(username, password, domain));
                cache.Add(new Uri(connectionString), "Negotiate", new NetworkCredential(username, password, domain));

                return cache;
            }
            else if (!windowsAuthentication && !string.IsNullOrEmpty(username))
            {
                // Without Windows authentication, a username gives plain network credentials for
                // whichever scheme the server asks for.
                return new NetworkCredential(username, password);
            }
            else
            {
                // Without a username, the process's current security context is used, whether or
                // not Windows authentication is on.
                return CredentialCache.DefaultCredentials;
            }
        }
    }
}
