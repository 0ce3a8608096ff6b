namespace Cybevex.Administration.Proxy {
    using System;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Net;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using Newtonsoft.Json;
    using System.Text;
    using Cybevex.Model;
    using Talrarix.Model.Apis;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="AdminServiceSoap", Namespace="http://services.cybevex.com/")]
    public class AdminServiceProxy : System.Web.Services.Protocols.SoapHttpClientProtocol {

        public SessionHeader SessionHeaderValue {
            get;
            set;
        }

        private System.Threading.SendOrPostCallback ImportProjectOperationCompleted;

        /// <remarks/>
        public event ImportProjectCompletedEventHandler ImportProjectCompleted;

        /// <remarks/>
        public AdminServiceProxy() {
            this.UseDefaultCredentials = true;
            this.EnableDecompression = true;
        }

        /// <remarks/>
        public new string Url {
            get {
                return base.Url;
            }
            set {
                base.Url = value;
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/AuthMode", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string AuthMode() {
            object[] results = this.Invoke("AuthMode", new object[0]);
            return System.Convert.ToString(results[0]);
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("SessionHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/Login", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public Cybevex.Model.LoginResult Login(string userName, string password) {
            object[] results = this.Invoke("Login", new object[] {
                        userName,
                        password});
            return ((Cybevex.Model.LoginResult)(results[0]));
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("SessionHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/GetContentItemList", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public Cybevex.Model.ContentItemCollection GetContentItemList(Cybevex.Model.ContentItemSearchOptions searchOptions) {
            object[] results = this.Invoke("GetContentItemList", new object[] {
                        searchOptions});
            return ((Cybevex.Model.ContentItemCollection)(results[0]));
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("SessionHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/GetContentItemData", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object GetContentItemData(System.Guid contentItemGuid, int contentTypeId) {
            object[] results = this.Invoke("GetContentItemData", new object[] {
                        contentItemGuid,
                        contentTypeId});
            return ((object)(results[0]));
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("SessionHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/StartImportProject", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void StartImportProject(long length) {
            this.Invoke("StartImportProject", new object[] {
                        length});
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/ImportProjectChunk", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void ImportProjectChunk(long offset, [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")] byte[] chunk) {
            this.Invoke("ImportProjectChunk", new object[] {
                        offset,
                        chunk});
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("SessionHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.cybevex.com/CompleteImportProject", RequestNamespace="http://services.cybevex.com/", ResponseNamespace="http://services.cybevex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public Cybevex.Model.ImportResults CompleteImportProject(Cybevex.Model.ImportSettings settings) {
            object[] results = this.Invoke("CompleteImportProject", new object[] {
                        settings});
            return ((Cybevex.Model.ImportResults)(results[0]));
        }

        /// <remarks/>
        public void CompleteImportProjectAsync(Cybevex.Model.ImportSettings settings) {
            this.CompleteImportProjectAsync(settings, null);
        }

        /// <remarks/>
        public void CompleteImportProjectAsync(Cybevex.Model.ImportSettings settings, object userState) {
            if ((this.ImportProjectOperationCompleted == null)) {
                this.ImportProjectOperationCompleted = new System.Threading.SendOrPostCallback(this.OnImportProjectOperationCompleted);
            }
            this.InvokeAsync("CompleteImportProject", new object[] {
                        settings}, this.ImportProjectOperationCompleted, userState);
        }

        private void OnImportProjectOperationCompleted(object arg) {
            if ((this.ImportProjectCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ImportProjectCompleted(this, new ImportProjectCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")]
    public delegate void ImportProjectCompletedEventHandler(object sender, ImportProjectCompletedEventArgs e);
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ImportProjectCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal ImportProjectCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <remarks/>
        public Cybevex.Model.ImportResults Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((Cybevex.Model.ImportResults)(this.results[0]));
            }
        }
    }
    
    /// <remarks/>
    public class SessionHeader : System.Web.Services.Protocols.SoapHeader {
        /// <remarks/>
        public System.Guid SessionId {
            get;
            set;
        }

        /// <remarks/>
        public SessionHeader() {
        }
    }

	/// <summary>
	/// This class is the web proxy for the WebApi methods.
	/// This class provides calls to all of the WebApi calls in order to query information.
	/// It keeps the calls in one centralised list rather than scattered throughout.
	/// </summary>
	public class WebApiProxy
	{
		/// <summary>
		/// Returns the authentication mode.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		public static string AuthMode(string apiUrl)
		{
			using (WebClient proxy = CreateProxy(Guid.Empty))
			{
				return JsonConvert.DeserializeObject<string>(proxy.DownloadString(apiUrl + "login/authmode"));
			}
		}

		/// <summary>
		/// Log a user in.
		/// Use the returned SessionId for subsequent calls.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="account">The login details.</param>
		public static LoginResult Login(string apiUrl, Login account)
		{
            string postString = String.Empty;

			if (account != null)
				postString = JsonConvert.SerializeObject(account);

			using (WebClientEx proxy = CreateProxy(Guid.Empty))
			{
				proxy.AddContentTypeHeader();
				return JsonConvert.DeserializeObject<LoginResult>(proxy.UploadString(apiUrl + "login/login", postString));
			}
		}

		/// <summary>
		/// Login via the Sso cookie
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="authCookie">Authentication Cookie to include in the POST request, which contains the Sso authToken.</param>
		/// <returns>Logon Result.</returns>
		public static LoginResult LoginViaCookie(string apiUrl, System.Net.Cookie authCookie)
		{
			string postString = String.Empty;
			using (WebClientEx proxy = CreateProxy(Guid.Empty))
			{
				proxy.AddContentTypeHeader();
				proxy.IncludeCookie = authCookie;
				return JsonConvert.DeserializeObject<LoginResult>(proxy.UploadString(apiUrl + "login/login", postString));
			}
		}

		/// <summary>
		/// Returns the collection of data providers
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns>Collection of data providers.</returns>
		public static DataProviderCollection GetDataProviders(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<DataProviderCollection>(proxy.DownloadString(apiUrl + "dataProviders"));
			}
		}

		/// <summary>
		/// Returns the collection of data services.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns>Collection of data services.</returns>
		public static List<DataService> GetDataServices(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<DataService>>(proxy.DownloadString(apiUrl + "dataServices"));
			}
		}

		/// <summary>
		/// Returns the collection of settings.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns>Collection of settings.</returns>
		public static Settings GetSettings(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<Settings>(proxy.DownloadString(apiUrl + "settings"));
			}
		}

		/// <summary>
		/// Returns  the collection of data objects.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="dataServiceGuid">The data service unique identifier.</param>
		/// <returns>Collection of data objects.</returns>
		public static DataObjectCollection GetDataObjects(string apiUrl, Guid sessionId, Guid dataServiceGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<DataObjectCollection>(proxy.DownloadString(apiUrl + "dataObjects?dataServiceGuid=" + dataServiceGuid.ToString()));
			}
		}

		/// <summary>
		/// Returns the collection of data fields.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="dataObjectGuid">The data object unique identifier.</param>
		/// <returns>
		/// Collection of data fields.
		/// </returns>
		public static List<SchemaField> GetDataFields(string apiUrl, Guid sessionId, Guid dataObjectGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<SchemaField>>(proxy.DownloadString(apiUrl + "dataFields?dataObjectGuid=" + dataObjectGuid.ToString()));
			}
		}

		/// <summary>
		/// Returns the collection of data key fields.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="dataObjectGuid">The data object unique identifier.</param>
		/// <returns>Collection of data key fields.</returns>
		public static List<KeyField> GetDataKeyFields(string apiUrl, Guid sessionId, Guid dataObjectGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<KeyField>>(proxy.DownloadString(apiUrl + "dataKeyFields?dataObjectGuid=" + dataObjectGuid.ToString()));
			}
		}
	
		/// <summary>
		/// Returns collection of data links.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="dataObjectTypeGuid">The data object type unique identifier.</param>
		/// <returns>Collection of data links.</returns>
		public static List<LinkType> GetDataLinks(string apiUrl, Guid sessionId, Guid dataObjectTypeGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<LinkType>>(proxy.DownloadString(apiUrl + "dataLinks?dataObjectTypeGuid=" + dataObjectTypeGuid.ToString()));
			}
		}

		/// <summary>
		/// Returns the collection of address field variables.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns>Collection of address field variables.</returns>
		public static List<Variable> GetAddressFields(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<Variable>>(proxy.DownloadString(apiUrl + "addressFields"));
			}
		}

		/// <summary>
		/// Returns the collection of projects.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="editableOnly">if set to <c>true</c> [editable only].</param>
		/// <returns>Collection of projects.</returns>
		public static List<Project> GetProjects(string apiUrl, Guid sessionId, bool editableOnly)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<Project>>(proxy.DownloadString(apiUrl + "projects?editableonly=" + (editableOnly ? "true" : "false")));
			}
		}

		/// <summary>
		/// Returns the project definition.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="projectGuid">The project unique identifier.</param>
		/// <param name="getDocument">if set to <c>true</c> [get document].</param>
		/// <returns></returns>
		public static ProjectDefinitionResponse GetProjectDefinition(string apiUrl, Guid sessionId, Guid projectGuid, bool getDocument)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<ProjectDefinitionResponse>(proxy.DownloadString(apiUrl + "projectDefinition/" + projectGuid.ToString() + "?getDocument=" + getDocument.ToString()));
			}
		}

		/// <summary>
		/// Saves the project definition.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="updateRequest">The update request.</param>
		public static void UpdateProjectDefinition(string apiUrl, Guid sessionId, ProjectDefinitionRequest updateRequest)
		{
			using (WebClientEx proxy = CreateProxy(sessionId))
			{
				proxy.Timeout = 600000; // 10 minutes
				proxy.AddContentTypeHeader();

				proxy.UploadString(apiUrl + "projectdefinition?compressedFields=true", JsonConvert.SerializeObject(updateRequest));
			}
		}

		/// <summary>
		/// Try to lock a project.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="projectGuid">GUID that identifies the project.</param>
		/// <returns>The username of the user that owns the lock</returns>
		public static string TryLockProject(string apiUrl, Guid sessionId, Guid projectGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<string>(proxy.DownloadString(apiUrl + "projectlock/" + projectGuid.ToString()));
			}
		}

		/// <summary>
		/// Unlocks the project.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="projectGuid">GUID that identifies the project.</param>
		/// <param name="projectVersionComment">Comment.</param>
		/// <param name="forceUnlock">Forcibly unlock.</param>
		public static void UnlockProject(string apiUrl, Guid sessionId, Guid projectGuid, string projectVersionComment, bool forceUnlock)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				proxy.UploadString(apiUrl + "projectlock/" + projectGuid.ToString() + "?projectVersionComment=" + Uri.EscapeDataString(projectVersionComment) + "&forceUnlock=" + forceUnlock.ToString(), "DELETE", "");
			}
		}

		/// <summary>
		/// Gets the routing types.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="providerType">Type of the provider.</param>
		/// <param name="checkLicence">if set to <c>true</c> [check licence].</param>
		/// <returns></returns>
		public static RoutingTypeCollection GetRoutingTypes(string apiUrl, Guid sessionId, ProviderType providerType, bool checkLicence)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<RoutingTypeCollection>(proxy.DownloadString(apiUrl + "routingTypes?providerType=" + ((int)providerType).ToString() + "&checkLicence=" + checkLicence.ToString()));
			}
		}

		/// <summary>
		/// Gets the routing element types.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="routingTypeId">The routing type unique identifier.</param>
		/// <returns></returns>
		public static RoutingElementTypeCollection GetRoutingElementTypes(string apiUrl, Guid sessionId, Guid routingTypeId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<RoutingElementTypeCollection>(proxy.DownloadString(apiUrl + "routingElementTypes?routingTypeId=" + routingTypeId.ToString()));
			}
		}

		/// <summary>
		/// Gets the action outputs.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="actionTypeId">The action type unique identifier.</param>
		/// <returns></returns>
		public static List<ActionOutput> GetActionOutputs(string apiUrl, Guid sessionId, Guid actionTypeId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<ActionOutput>>(proxy.DownloadString(apiUrl + "actionOutputs?actionTypeId=" + actionTypeId.ToString()));
			}
		}

		/// <summary>
		/// Gets the variables.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns></returns>
		public static List<Variable> GetVariables(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<Variable>>(proxy.DownloadString(apiUrl + "variables"));
			}
		}

		/// <summary>
		/// Get Content Placeholders
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="contentItems">The content item unique identifiers.</param>
		/// <returns>A list of ContentPlaceholderResults</returns>
		public static List<ContentPlaceholderResult> GetContentItemPlaceholders(string apiUrl, Guid sessionId, List<Guid> contentItems)
		{
			using (WebClientEx proxy = CreateProxy(sessionId))
			{
				proxy.Timeout = 600000; // 10 minutes
				proxy.AddContentTypeHeader();
				return JsonConvert.DeserializeObject<List<ContentPlaceholderResult>>(proxy.UploadString(apiUrl + "contentItemPlaceholders", JsonConvert.SerializeObject(contentItems)));
			}
		}

		/// <summary>
		/// Gets the content categories.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns></returns>
		public static CategoryCollection GetContentCategories(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<CategoryCollection>(proxy.DownloadString(apiUrl + "categories"));
			}
		}

		/// <summary>
		/// Gets the content items.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="searchOptions">The search options.</param>
		/// <returns></returns>
		public static ContentItemCollection GetContentItems(string apiUrl, Guid sessionId, ContentItemSearchOptions searchOptions)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<ContentItemCollection>(proxy.DownloadString(apiUrl+
                    "contentitems?categoryId="+
                    (searchOptions.CategoryId).ToString()+
					"&contentTypeId=" + (searchOptions.ContentTypeID).ToString() +
                    ((String.IsNullOrEmpty(searchOptions.Description)) ? "" : "&description=" + Uri.EscapeDataString(searchOptions.Description)) +
                    "&folderGuid=" + (searchOptions.FolderGuid).ToString() +
                    ((String.IsNullOrEmpty(searchOptions.FullText)) ? "" : "&fullText=" + Uri.EscapeDataString(searchOptions.FullText)) +
                    ((String.IsNullOrEmpty(searchOptions.Name)) ? "" : "&name=" + Uri.EscapeDataString(searchOptions.Name)) +
                    "&noFolder=" + (searchOptions.NoFolder).ToString() +
                    "&userId=" + Guid.Empty.ToString()));
			}
		}

		/// <summary>
		/// Gets the content folders.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="editableOnly">if set to <c>true</c> [editable only].</param>
		/// <returns></returns>
		public static ContentFolderCollection GetContentFolders(string apiUrl, Guid sessionId, bool editableOnly)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<ContentFolderCollection>(proxy.DownloadString(apiUrl + "contentfolders?editableonly=" + (editableOnly ? "true" : "false")));
			}
		}

		/// <summary>
		/// Gets the suppport Filter Comparision Types.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="dataServiceGuid">The data service unique identifier.</param>
		/// <param name="dataObjectGuid">The data object unique identifier.</param>
		/// <returns></returns>
		public static List<ComparisonType> GetSuppportedFilterComparisions(string apiUrl, Guid sessionId, Guid dataServiceGuid, Guid dataObjectGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<ComparisonType>>(proxy.DownloadString(apiUrl + "supportedFilterComparisions?dataServiceGuid=" + dataServiceGuid.ToString() + "&dataObjectGuid=" + dataObjectGuid.ToString()));
			}
		}

		/// <summary>
		/// Gets the supported hierarchical filter comparisons.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="dataServiceGuid">The data service unique identifier.</param>
		/// <param name="dataObjectGuid">The data object unique identifier.</param>
		/// <returns></returns>
		public static List<ComparisonType> GetSupportedHierarchicalFilterComparisons(string apiUrl, Guid sessionId, Guid dataServiceGuid, Guid dataObjectGuid)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<ComparisonType>>(proxy.DownloadString(apiUrl + "supportedHierarchicalFilterComparisons?dataServiceGuid=" + dataServiceGuid.ToString() + "&dataObjectGuid=" + dataObjectGuid.ToString()));
			}
		}

		/// <summary>
		/// Gets the users.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns></returns>
		public static List<SearchResults> GetUsers(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<SearchResults>>(proxy.DownloadString(apiUrl + "users"));
			}
		}

		/// <summary>
		/// Gets the groups.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns></returns>
		public static List<SearchResults> GetGroups(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<SearchResults>>(proxy.DownloadString(apiUrl + "groups"));
			}
		}

		/// <summary>
		/// Determines whether the specified module is licensed
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">Session Id</param>
		/// <param name="moduleType">Type of the module.</param>
		/// <returns>
		///   <c>true</c> if [has module license] [the specified module type]; otherwise, <c>false</c>.
		/// </returns>
		public static bool HasModuleLicense(string apiUrl, Guid sessionId, CybevexModule moduleType)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<bool>(proxy.DownloadString(apiUrl + "modulelicense?moduleType=" + moduleType.ToString()));
			}
		}

		/// <summary>
		/// Gets the custom question types.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="checkLicence">if set to <c>true</c> [check licence].</param>
		/// <returns></returns>
		public static List<CustomQuestionType> GetCustomQuestionTypes(string apiUrl, Guid sessionId, bool checkLicence)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<CustomQuestionType>>(proxy.DownloadString(apiUrl + "customQuestionTypes?checkLicence=" + checkLicence.ToString()));
			}
		}

		/// <summary>
		/// Gets the custom question input types.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="customQuestionId">The custom question unique identifier.</param>
		/// <returns></returns>
		public static RoutingElementTypeCollection GetCustomQuestionInputTypes(string apiUrl, Guid sessionId, Guid customQuestionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<RoutingElementTypeCollection>(proxy.DownloadString(apiUrl + "customQuestionInputTypes?customQuestionId=" + customQuestionId.ToString()));
			}
		}

		/// <summary>
		/// Gets the custom question output types.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <param name="customQuestionId">The custom question unique identifier.</param>
		/// <returns></returns>
		public static List<CustomQuestionOutput> GetCustomQuestionOutputTypes(string apiUrl, Guid sessionId, Guid customQuestionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<List<CustomQuestionOutput>>(proxy.DownloadString(apiUrl + "customQuestionOutputTypes?customQuestionId=" + customQuestionId.ToString()));
			}
		}

		/// <summary>
		/// Gets the response metadata.
		/// </summary>
		/// <param name="apiUrl">The APIUrl to connect to.</param>
		/// <param name="sessionId">The validated session identifier.</param>
		/// <returns></returns>
		public static ResponseMetadataFieldCollection GetResponseMetadata(string apiUrl, Guid sessionId)
		{
			using (WebClient proxy = CreateProxy(sessionId))
			{
				return JsonConvert.DeserializeObject<ResponseMetadataFieldCollection>(proxy.DownloadString(apiUrl + "responseMetadata"));
			}
		}
	
		/// <summary>
		/// Creates the proxy.
		/// </summary>
		/// <param name="sessionId">The session identifier.</param>
		/// <returns></returns>
		static WebClientEx CreateProxy(Guid sessionId)
		{
			WebClientEx proxy = new WebClientEx();
			proxy.Headers.Add("Accept", "application/json");
			proxy.UseDefaultCredentials = true;
			proxy.Encoding = UTF8Encoding.UTF8;
			if (sessionId != Guid.Empty)
				proxy.Headers.Add("Authorization-Token", sessionId.ToString());
			return proxy;
		}

		private class WebClientEx : System.Net.WebClient
		{
			public int Timeout { get; set; }
			public Cookie IncludeCookie { get; set; }

			public void AddContentTypeHeader()
			{
				Headers.Add("Content-Type", "application/json; charset=utf-8");
			}

			protected override WebRequest GetWebRequest(Uri address)
			{
				// Accept all secure protocol types
				System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;

				var request = (HttpWebRequest)base.GetWebRequest(address);
				if (Timeout > 0)
					request.Timeout = Timeout;

				if (IncludeCookie != null)
				{
					request.CookieContainer = new CookieContainer();
					request.CookieContainer.Add(IncludeCookie);
				}
                request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;

				return request;
			}
		}
	}
}
