/*
 * Adds SAML 2.0 sign-in and sign-out to the identity extension pipeline, with settings taken from
 * each business unit. ProcessRequestAsync dispatches on the request path. On the login path it
 * writes a self-submitting form that POSTs a base64 AuthnRequest to the identity provider. On the
 * authenticate path SamlAuthenticate checks the returned Response, finds or creates the user,
 * applies mapped profile fields and group memberships, and builds a ClaimsIdentity. The
 * SessionIndex and NameID claims it stores are read back later to build a deflated, optionally
 * signed LogoutRequest redirect, and inbound IdP logout messages are answered by ProcessLogout.
 * Diagnostic text for each attempt collects in a StringBuilder and goes to the event log only when
 * the unit's SamlLog flag is set; failures are also saved on the unit as SamlLastLoginFail.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.DataObjects;
using Cybevex.Extension.IdentityExtension;
using Cybevex.Model;
using Microsoft.Security.Application;
using Cybevex.Common;
using System.Security.Cryptography.Xml;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Security.Claims;
using Cybevex.Auth;
using System.Xml;
using System.Xml.Schema;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using ValidationType = Cybevex.Model.ValidationType;

namespace Cybevex.Extension.IdentityBuiltin
{
    /// <summary>
    /// Identity extension for SAML sign-in and sign-out. The only per-instance state is the issuer
    /// selector passed to the constructor; everything else is read per request from the business
    /// unit and the HTTP context.
    /// </summary>
    public class SamlIdentity : Cybevex.Extension.IdentityExtension.IdentityExtension
    {
        /// <summary>
        /// Issuer selector handed to GetIssuer. A case-insensitive "Produce" selects the unit's
        /// SamlProduceEntityId, and any other value selects SamlManageEntityId. The result becomes
        /// the AuthnRequest issuer, the expected assertion audience and the logout issuer.
        /// </summary>
        private string m_Issuer;

        /// <summary>
        /// Fixed identity of this extension: a constant GUID and the display name "SAML". The
        /// setter is protected, so outside code cannot replace it.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity() { Id = new Guid("424CBC13-D093-4A09-AAD8-8C63F150AB29"), Name = "SAML" };

        public SamlIdentity(string issuer)
        {
            m_Issuer = issuer;
        }

        /// <summary>
        /// True only when a business unit resolves for the current request and that unit has
        /// SamlEnabled set; a missing unit gives false rather than an exception.
        /// </summary>
        public override bool IsActive
        {
            get
            {
                BusinessUnit bu = GetBusinessUnit();
                return bu != null && bu.SamlEnabled;
            }
        }

        /// <summary>
        /// Routes on case-insensitive substrings of the path plus query string, tested in the order
        /// written; the first match wins. A request matching none of the four patterns gets back an
        /// empty RequestDetails, so the pipeline carries on as if this extension did nothing.
        /// </summary>
        public override Task<RequestDetails> ProcessRequestAsync()
        {
            RequestDetails result = new RequestDetails();
            string url = GetRequestUrl().PathAndQuery;

            // SAML Login
            if (url.IndexOf("account/samllogin", StringComparison.OrdinalIgnoreCase) > -1)
            {
                // The unit comes from the businessUnitGuid query value, which
                // ProcessUnauthenticatedResponseAsync writes into the redirect URL. Guid.Parse
                // throws if the value is missing or malformed.
                BusinessUnit bu = BusinessUnitController.GetBusinessUnit(Guid.Parse(GetQueryStringValue("businessUnitGuid")));

                // Any earlier session state is cleared before a fresh login round trip starts.
                SessionProperties.ClearState();
                StringBuilder sb = new StringBuilder();
                // The body's onload submits the form, so the browser POSTs the request to the
                // identity provider without any user action, as the HTTP-POST binding expects.
                sb.Append("<!DOCTYPE HTML><html><body onload=\"document.forms[0].submit()\"><form method=\"post\" action=\"");
                sb.Append(Microsoft.Security.Application.Encoder.HtmlAttributeEncode(bu.SamlLoginUrl));
                sb.Append("\" /><input type=\"hidden\" name=\"RelayState\" value=\"");
                // RelayState is the unit GUID in its default 36-character form followed directly
                // by the return URL, with no separator; SamlAuthenticate splits it at character
                // 36. Example: a GUID followed by "/Reports" comes back as redirect "/Reports".
                sb.Append(Microsoft.Security.Application.Encoder.HtmlAttributeEncode(bu.BusinessUnitGuid.ToString() + GetQueryStringValue("returnUrl")));
                sb.Append("\" /><input type=\"hidden\" name=\"SAMLRequest\" value=\"");
                // Base64 text contains only letters, digits, '+', '/' and '=', none of which need
                // HTML attribute encoding.
                sb.Append(CreateSamlAssertion(GetIssuer(bu, m_Issuer)));
                sb.Append("\" /></form></body></html>");

                HttpContext.Current.Response.ContentType = "text/html; charset=utf-8";
                HttpContext.Current.Response.Write(sb.ToString());
                // Handled tells the pipeline the response body has already been written.
                result.RequestAction = RequestAction.Handled;
            }
            // SAML Authenticate
            else if (url.IndexOf("samlauthenticate.aspx", StringComparison.OrdinalIgnoreCase) > -1 || url.IndexOf("account/samlauthenticate", StringComparison.OrdinalIgnoreCase) > -1)
            {
                // RelayState is read from the posted form first and from the query string only
                // when the form value is empty; the SAML response itself is read only from the
                // form.
                string relayState = GetFormValue("RelayState");
                string samlResponse = GetFormValue("SamlResponse");
                if (string.IsNullOrEmpty(relayState))
                {
                    relayState = GetQueryStringValue("RelayState");
                }

                string redirectTo;
                // A null identity means one of the checks or the user sync failed. The reason is
                // only in the diagnostic log, and redirectTo may already hold a value.
                ClaimsIdentity ci = SamlAuthenticate(relayState, samlResponse, out redirectTo);

                if (ci == null)
                {
                    HttpContext.Current.Response.ContentType = "text/html; charset=utf-8";
                    HttpContext.Current.Response.Write("<!DOCTYPE HTML><html><body><div style=\"text-align:center\">" + Resources.Strings.FailedMessage + "</div></body></html>");
                    result.RequestAction = RequestAction.Handled;
                }
                else
                {
                    result.LoginIdentity = ci;
                    // The relay-state redirect is used only when it passes IsLocalRedirect;
                    // otherwise RedirectUrl stays unset and the caller picks the destination.
                    if (!string.IsNullOrEmpty(redirectTo) && IsLocalRedirect(redirectTo))
                    {
                        result.RedirectUrl = redirectTo;
                    }
                }
            }
            else if (url.IndexOf("account/logoff", StringComparison.OrdinalIgnoreCase) > -1)
            {
                // The identity provider is involved in logoff only when the unit has a logout URL;
                // without one the result is returned unchanged.
                BusinessUnit bu = GetBusinessUnit();

                if (!string.IsNullOrEmpty(bu.SamlLogoutUrl))
                {
                    RedirectToLogout(bu, result);
                }
            }
            else if (url.IndexOf("account/samllogout", StringComparison.OrdinalIgnoreCase) > -1)
            {
                // Handles logout messages sent by the identity provider, either a LogoutRequest it
                // starts or a LogoutResponse to a request sent from here.
                ProcessLogout(result);
            }
            return Task.FromResult(result);
        }

        /// <summary>
        /// Replaces the unauthenticated response with a redirect to the SAML login path when the
        /// current unit has SAML enabled. Otherwise it returns an empty ResponseDetails and leaves
        /// the default behaviour alone.
        /// </summary>
        public override Task<ResponseDetails> ProcessUnauthenticatedResponseAsync()
        {
            ResponseDetails result = new ResponseDetails();

            BusinessUnit bu = GetBusinessUnit();

            if (bu != null && bu.SamlEnabled)
            {
                // An explicit ReturnUrl query value takes priority over the current request URL.
                string returnUrl = GetQueryStringValue("ReturnUrl");

                if (string.IsNullOrEmpty(returnUrl))
                {
                    // Falls back to the full current URL. A URL containing Account/Challenge is
                    // blanked, so the challenge page is never carried through as the post-login
                    // target.
                    returnUrl = GetRequestUrl().ToString();
                    if (returnUrl.IndexOf("Account/Challenge", StringComparison.OrdinalIgnoreCase) > -1)
                    {
                        returnUrl = "";
                    }
                }

                result.ResponseAction = ResponseAction.Redirect;
                // Both values are URL-encoded into an app-relative URL that ProcessRequestAsync
                // later matches on "account/samllogin". Example: a unit GUID and return URL
                // "/Reports" give "~/Account/SamlLogin?BusinessUnitGuid=<guid>&ReturnURL="
                // followed by the encoded "/Reports".
                result.RedirectUrl = "~/Account/SamlLogin?BusinessUnitGuid=" + UrlEncode(bu.BusinessUnitGuid.ToString()) + "&ReturnURL=" + UrlEncode(returnUrl);
            }

            return Task.FromResult(result);
        }

        /// <summary>
        /// Checks, in order: relay state and response present, Success status, assertion present,
        /// NotBefore/NotOnOrAfter window, audience, issuer, and signature against the unit's
        /// certificate. It then finds or creates the user, applies mappings and groups, and returns
        /// the claims identity. Any exception is caught, logged when logging is on, and turns into
        /// a null return. redirectTo starts empty and is set from the relay state before most
        /// checks run.
        /// </summary>
        public ClaimsIdentity SamlAuthenticate(string relayState, string samlResponse, out string redirectTo)
        {
            // Starts true so steps before the business unit is known are still recorded. From the
            // point the unit is loaded, the unit's SamlLog setting takes over.
            bool logMode = true;

            StringBuilder log = new StringBuilder();
            // Read once, so the logged time and the validity-window comparison use the same
            // instant.
            DateTime currentTime = DateTime.UtcNow;
            bool isSuccessfulLogin = true;
            BusinessUnit bu = null;
            redirectTo = "";

            try
            {
                if (logMode)
                {
                    log.AppendLine("SAML 2.0 AUTHENTICATION START");
                    log.AppendLine("UTCTime: " + currentTime.ToString());
                }

                XmlDocument document = new System.Xml.XmlDocument();

                // These exceptions only abort the attempt; the catch below turns them into a null
                // result.
                if (string.IsNullOrEmpty(relayState))
                {
                    throw new ArgumentNullException("RelayState");
                }

                if (logMode)
                {
                    log.AppendLine("Relay State: " + relayState);
                }

                if (string.IsNullOrEmpty(samlResponse))
                {
                    throw new ArgumentNullException("SAMLResponse");
                }

                Guid bunit = Guid.Empty;

                // Relay state starting with a parseable GUID picks the unit directly and keeps the
                // remainder as the redirect. Example: 36 GUID characters plus "/Home" gives
                // redirect "/Home". Any other relay state, shorter or not starting with a GUID, is
                // used whole as the redirect, and the unit is resolved from the current request.
                if (relayState.Length >= 36 && Guid.TryParse(relayState.Substring(0, 36), out bunit))
                {
                    bu = BusinessUnitController.GetBusinessUnit(bunit);
                    if (bu == null)
                    {
                        // An unknown GUID stops the login here, before the response is parsed.
                        throw new ArgumentNullException("Unable to find business unit '" + bunit.ToString() + "'");
                    }

                    redirectTo = relayState.Substring(36);
                }
                else
                {
                    bu = BusinessUnitController.GetBusinessUnit(DetermineBusinessUnit());
                    bunit = bu.BusinessUnitGuid;
                    redirectTo = relayState;
                }

                // From here on, logging follows the unit's own SamlLog flag.
                logMode = bu.SamlLog;

                if (logMode)
                {
                    log.AppendLine("Business Unit: " + bu.BusinessUnitGuid.ToString());
                    log.AppendLine("Loading SAML Response");
                }

                // Whitespace must be kept because it is part of the signed content; dropping it
                // would change the canonical form and make CheckSignature fail.
                document.PreserveWhitespace = true;

                // The form value is base64 of UTF-8 XML. Bad base64 throws a FormatException,
                // which the catch turns into a failed login. The reader settings come from
                // XmlSettingsHelper.
                using (XmlReader reader = XmlReader.Create(new StringReader(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(samlResponse))), XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                {
                    document.Load(reader);
                }

                // Registers the prefixes that every XPath below relies on; a document using other
                // prefixes still matches, because matching is by namespace URI.
                XmlNamespaceManager ns = new XmlNamespaceManager(document.NameTable);
                ns.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol");
                ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion");
                ns.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#");

                // Check Success Code
                if (logMode)
                {
                    log.AppendLine("LOGIN STATUS");
                }

                // The absolute path requires the document root to be a samlp:Response; any other
                // root yields no attribute and fails the status check.
                string xPath = "/samlp:Response/samlp:Status/samlp:StatusCode/@Value";

                XmlAttribute statusCodeAtt = document.SelectSingleNode(xPath, ns) as XmlAttribute;
                // The status code must equal the Success URN exactly (case-sensitive); a missing
                // status counts as failure.
                if (statusCodeAtt == null || statusCodeAtt.Value != "urn:oasis:names:tc:SAML:2.0:status:Success")
                {
                    if (logMode)
                    {
                        if (statusCodeAtt == null)
                        {
                            log.AppendLine("Unable to find Status attribute (" + xPath + ")");
                        }
                        else
                        {
                            log.AppendLine("Success Code Fail (" + statusCodeAtt.Value + ")");
                        }
                    }

                    throw new Exception("Unsuccessful Login");
                }
                else if (logMode)
                {
                    log.AppendLine("Login Status urn:oasis:names:tc:SAML:2.0:status:Success");
                }

                // Find Assertion Node
                xPath = "/samlp:Response/saml:Assertion";
                if (logMode)
                {
                    log.AppendLine("ASSERTION NODE");
                }
                // Only an unencrypted saml:Assertion directly under the root is considered, and
                // the first one when there are several.
                XmlElement assertionNode = document.SelectSingleNode(xPath, ns) as XmlElement;
                string sessionIndex = null;

                if (assertionNode == null)
                {
                    throw new Exception("Unable to find assertion node (" + xPath + ")");
                }

                // Authentication Statement
                XmlElement authNStatement = assertionNode.SelectSingleNode("saml:AuthnStatement", ns) as XmlElement;
                if (authNStatement != null)
                {
                    if (authNStatement.HasAttribute("SessionIndex"))
                    {
                        sessionIndex = authNStatement.Attributes["SessionIndex"].Value;
                    }
                }

                // Time Check
                if (logMode)
                {
                    log.AppendLine("CONDITIONS");
                }
                XmlElement conditions = assertionNode.SelectSingleNode("saml:Conditions", ns) as XmlElement;
                // The window is enforced only when Conditions carries both attributes; if either
                // is missing the time check is skipped.
                if (conditions != null && conditions.Attributes["NotBefore"] != null && conditions.Attributes["NotOnOrAfter"] != null)
                {
                    // NotBefore gets five seconds of leeway for clock skew. Example: with now at
                    // 10:00:00, a NotBefore of 10:00:04 passes and 10:00:06 fails. NotOnOrAfter
                    // gets none and must be strictly later than now.
                    DateTime beforeRaw = currentTime.AddSeconds(5);
                    // Convert.ToDateTime parses with the current culture and then converts to UTC.
                    // Text it cannot parse throws, which fails the login.
                    DateTime notBefore = Convert.ToDateTime(conditions.Attributes["NotBefore"].Value).ToUniversalTime();
                    DateTime notOnOrAfter = Convert.ToDateTime(conditions.Attributes["NotOnOrAfter"].Value).ToUniversalTime();

                    if (logMode)
                    {
                        log.AppendLine("TIME RANGE CHECK");
                        log.AppendLine("NotBefore: " + notBefore.ToString("o"));
                        log.AppendLine("Now: " + currentTime.ToString("o"));
                        log.AppendLine("NotOnOrAfter: " + notOnOrAfter.ToString("o"));
                    }
                    if (notBefore <= beforeRaw && currentTime < notOnOrAfter)
                    {
                        if (logMode)
                        {
                            log.AppendLine("Time Range OK");
                        }
                    }
                    else
                    {
                        throw new Exception("Time Range Fail");
                    }
                }
                else if (logMode)
                {
                    log.AppendLine("Conditions OK");
                }

                XmlElement audience = assertionNode.SelectSingleNode("saml:Conditions/saml:AudienceRestriction/saml:Audience", ns) as XmlElement;
                // When any Audience elements are present, at least one must equal this side's
                // entity ID from GetIssuer after trimming, compared case-insensitively. An
                // assertion with no Audience passes. The error text shows only the first audience
                // found.
                if (audience != null && !assertionNode.SelectNodes("saml:Conditions/saml:AudienceRestriction/saml:Audience", ns).Cast<XmlElement>().Any(a => string.Equals(a.InnerText.Trim(), GetIssuer(bu, m_Issuer), StringComparison.OrdinalIgnoreCase)))
                {
                    throw new Exception("Audience mismatch. Received \"" + audience.InnerText + "\"");
                }

                // Issuer check
                if (logMode)
                {
                    log.AppendLine("ISSUER");
                }
                xPath = "saml:Issuer";
                // The assertion's Issuer must match the unit's SamlIssuer case-insensitively;
                // InnerText is compared untrimmed, so surrounding whitespace causes a mismatch.
                XmlElement issuerNode = (XmlElement)assertionNode.SelectSingleNode(xPath, ns);

                if (issuerNode == null)
                {
                    throw new Exception("Unable to find issuer node in assertion (" + xPath + ")");
                }

                if (string.Equals(bu.SamlIssuer, issuerNode.InnerText, StringComparison.OrdinalIgnoreCase))
                {
                    if (logMode)
                    {
                        log.AppendLine("Issuer OK");
                    }
                }
                else
                {
                    throw new Exception("Issuer mismatch. Expected \"" + bu.SamlIssuer + "\" but received \"" + issuerNode.InnerText + "\"");
                }

                XmlElement subjectConf = assertionNode.SelectSingleNode("saml:Subject/saml:SubjectConfirmation", ns) as XmlElement;

                // Get Signature
                string signaturePath = "samlp:Response/ds:Signature";
                // A signature on the whole Response is preferred. SignedXml is built over the
                // document or over the assertion to match where the signature sits, and
                // signedElement records which element the reference must point at.
                XmlElement signature = document.SelectSingleNode(signaturePath, ns) as XmlElement;
                SignedXml signed;
                XmlElement signedElement;

                // SIGNATURE CHECK
                if (logMode)
                {
                    log.AppendLine("SIGNATURE VALIDATION");
                    log.AppendLine("Checking response node for signature. + (" + signaturePath + ")");
                }
                if (signature == null)
                {
                    signaturePath = "ds:Signature";

                    if (logMode)
                    {
                        log.AppendLine("Response signature not found");
                        log.AppendLine("Checking Assertion node for signature. (" + signaturePath + ")");
                    }
                    signature = assertionNode.SelectSingleNode(signaturePath, ns) as XmlElement;

                    // Built on the assertion element so references are resolved in that element's
                    // document while the signature is taken from inside the assertion.
                    signed = new SignedXml(assertionNode);
                    signedElement = assertionNode;
                }
                else
                {
                    signed = new SignedXml(document);
                    signedElement = document.DocumentElement;
                }

                if (signature == null)
                {
                    throw new Exception("Signature Not Found");
                }

                log.AppendLine("Signature found");

                // CERT CHECK
                if (logMode)
                {
                    log.AppendLine("CERTIFICATE LOAD");
                }
                X509Certificate2 cert = null;

                // Loading the signature before checking it lets ReferencesElement confirm that it
                // covers exactly the element whose contents are trusted below.
                signed.LoadXml(signature);

                if (!ReferencesElement(signed, signedElement))
                {
                    throw new Exception("Signature reference does not match the signed element");
                }

                // Upload means SamlCertificate holds base64 certificate bytes. Any other type
                // treats it as a thumbprint to find in the LocalMachine store.
                if (bu.SamlCertificateType == CertificateType.Upload)
                {
                    if (logMode)
                    {
                        log.AppendLine("Loading uploaded certificate");
                    }

                    cert = new X509Certificate2(Convert.FromBase64String(bu.SamlCertificate));
                }
                else
                {
                    X509Store store = new X509Store(StoreLocation.LocalMachine);
                    try
                    {
                        if (logMode)
                        {
                            log.AppendLine("Loading certificate from local machine store with thumbprint: \"" + bu.SamlCertificate + "\"");
                        }

                        store.Open(OpenFlags.ReadOnly);

                        // The last argument, true, makes Find return only certificates that pass
                        // chain validation, so an untrusted or expired certificate counts as not
                        // found.
                        X509Certificate2Collection certCollection = store.Certificates.Find(X509FindType.FindByThumbprint, bu.SamlCertificate, true);

                        if (certCollection.Count > 0)
                        {
                            cert = certCollection[0];
                        }
                        else
                        {
                            throw new NullReferenceException("Certificate Not Found");
                        }
                    }
                    finally
                    {
                        // The store is closed even when the lookup throws.
                        store.Close();
                    }
                }

                if (logMode)
                {
                    log.AppendLine("Certificate loaded \"" + cert.Subject + "\"");
                    log.AppendLine("SIGNATURE CHECK");
                }

                // Check signature
                if (!signed.CheckSignature(cert.PublicKey.Key))
                {
                    throw new Exception("Signature check failed");
                }
                else if (logMode)
                {
                    log.AppendLine("Signature check OK");
                }

                // SYNC USER
                if (logMode)
                {
                    log.AppendLine("USER SYNC");
                }
                string name = null;
                string nameRaw = null;
                string nameFormat = null;
                // Mappings are configured per business unit. FieldFrom is a local code such as
                // USERNAME, EMAIL or GROUPS, FieldTo is the SAML Attribute Name to read, and
                // CustomFieldId marks custom-field mappings.
                List<UserProfileMapping> userProfileMap = new UserProfileMapService().GetConfiguredMapping(bunit).ToList();
                if (logMode && userProfileMap.Count > 0)
                {
                    // Lists the attribute names the assertion offers, to help diagnose mappings;
                    // this happens only when mappings exist.
                    log.AppendLine(GetAttributeStatementNames(assertionNode, ns));
                }

                // Get Default Username from NameID
                if (logMode)
                {
                    log.AppendLine("USERNAME");
                }
                string defaultUserNameXPath = "saml:Subject/saml:NameID";
                if (logMode)
                {
                    log.AppendLine("Get SAML default Username (" + defaultUserNameXPath + ")");
                }

                // The raw NameID and its Format are kept even when the username comes from a
                // mapping, because the logout claims need the identity provider's own NameID.
                XmlNode usernameNode = assertionNode.SelectSingleNode(defaultUserNameXPath, ns);

                if (usernameNode != null && usernameNode.InnerText != null)
                {
                    nameRaw = usernameNode.InnerText;

                    XmlAttribute format = usernameNode.Attributes["Format"];
                    if (format != null)
                    {
                        nameFormat = format.Value;
                    }
                }

                // A USERNAME mapping overrides the NameID. If the mapped attribute is missing,
                // GetFirstSAMLAttributeValue returns empty and the login fails with "Username not
                // found".
                if (userProfileMap.Any(m => m.FieldFrom == "USERNAME"))
                {
                    if (logMode)
                    {
                        log.AppendLine("Get username from mapping");
                    }
                    var usernameMap = userProfileMap.First(m => m.FieldFrom == "USERNAME");
                    name = GetFirstSAMLAttributeValue(logMode, log, usernameMap.FieldFrom, usernameMap.FieldTo, assertionNode, ns);
                }
                else
                {
                    name = nameRaw;
                }

                if (!string.IsNullOrEmpty(name))
                {
                    // Users are matched by username within the unit only.
                    Cybevex.Model.User user = UserController.FindUserByUsername(bu.BusinessUnitGuid, name);

                    // Only selects the wording of the audit entry, Create or Edit.
                    bool createUser = false;

                    if (user == null)
                    {
                        createUser = true;

                        if (bu.SamlCreateUsers)
                        {
                            if (logMode)
                            {
                                log.AppendLine("CREATE USER \"" + name + "\"");
                            }

                            // Passed by reference to Update. Its value after a failed insert
                            // chooses the error message.
                            bool licenceOk = false;

                            // An empty address row is saved first so the new user has an
                            // AddressId; UpdateUserProfileSaml fills it from the mapped attributes
                            // afterwards.
                            AddressBookItem newAddress = new AddressBookItem();
                            AddressController.Update(newAddress);

                            Cybevex.DataObjects.User newUser = new Cybevex.DataObjects.User("", "");
                            newUser.UserGuid = Guid.NewGuid();
                            newUser.Username = name;
                            newUser.BusinessUnitGuid = bu.BusinessUnitGuid;
                            newUser.PasswordSalt = UserController.CreateSalt();
                            // The password is hashed from a fresh random GUID that is never kept,
                            // so the new account gets no password anyone knows.
                            newUser.Password = UserController.HashPasswordFormat4(Guid.NewGuid().ToString(), newUser.PasswordSalt);
                            newUser.PasswordFormat = 4;
                            newUser.AddressId = newAddress.AddressId;
                            newUser.Update(ref licenceOk);

                            // An ID above zero means the insert worked and the user is reloaded
                            // through the controller. Otherwise licenceOk true gives "License
                            // Exceeded" and false gives "User Creation Error".
                            if (newUser.ID > 0)
                            {
                                user = UserController.GetUser(newUser.UserGuid);
                                if (logMode) { log.AppendLine("User " + name + " created. (" + user.UserGuid.ToString() + ")"); }
                            }
                            else
                            {
                                throw new Exception(licenceOk ? "License Exceeded" : "User Creation Error");
                            }
                        }
                        else
                        {
                            // Unknown users are rejected when the unit does not allow automatic
                            // creation.
                            throw new Exception("No User Match");
                        }
                    }

                    if (user != null)
                    {
                        // Loads the full data object by numeric UserId, because profile and group
                        // updates work on this type rather than the model user.
                        Cybevex.DataObjects.User userData = new Cybevex.DataObjects.User("", "");
                        userData.Load(user.UserId, DataObjects.DataMemberBase.IDTypeEnum.typeUserID);


                        // Apply mapped fields
                        UpdateUserProfileSaml(logMode, log, bunit, userData, userProfileMap, assertionNode, ns);

                        // Group sync runs only when a GROUPS mapping exists; otherwise existing
                        // memberships are left untouched.
                        if (userProfileMap.Any(m => m.FieldFrom == "GROUPS"))
                        {
                            UpdateUserGroups(logMode, log, userData, userProfileMap.First(m => m.FieldFrom == "GROUPS"), assertionNode, ns);
                        }


                        // CLAIMS
                        ClaimsIdentity principal = SessionProperties.GetClaimsIdentity(userData.ID, null, true);
                        // The whole signed assertion XML is kept as an AccessToken claim on the
                        // identity.
                        principal.AddClaim(new Claim("AccessToken", assertionNode.OuterXml));

                        // For logout request
                        if (!string.IsNullOrEmpty(bu.SamlLogoutUrl))
                        {
                            // These three claims are added only when the unit has a logout URL;
                            // RedirectToLogout reads them to build its LogoutRequest and omits any
                            // that are absent.
                            if (!string.IsNullOrEmpty(sessionIndex))
                            {
                                principal.AddClaim(new Claim("SessionIndex", sessionIndex));
                            }

                            if (!string.IsNullOrEmpty(nameRaw))
                            {
                                principal.AddClaim(new Claim("idpnid", nameRaw));
                            }

                            if (!string.IsNullOrEmpty(nameFormat))
                            {
                                principal.AddClaim(new Claim("idpnidf", nameFormat));
                            }
                        }

                        // Every successful SAML login writes an audit entry with the caller's
                        // REMOTE_ADDR; the action text reads "Create" for new users and "Edit"
                        // otherwise.
                        AuditController.LogEvent(user.UserGuid, user.Username, (createUser ? "Create" : "Edit") + " User - SAML Authentication",
                            "User Guid: " + user.UserGuid + " | User Name: " + user.Username,
                            HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"]);

                        return principal;
                    }
                }
                else
                {
                    throw new NullReferenceException("Username not found");
                }


            }
            catch (Exception ex)
            {
                // All exceptions are swallowed here; execution then falls through to the null
                // return after the finally block.
                isSuccessfulLogin = false;

                if (logMode)
                {
                    log.AppendLine("EXCEPTION");
                    log.AppendLine(ex.Message);
                    log.AppendLine(ex.StackTrace);
                }
            }
            finally
            {
                // The log is written once per attempt. A failure also stores the whole log text on
                // the unit as SamlLastLoginFail and saves the unit. When logMode is false nothing
                // is recorded at all.
                if (logMode)
                {
                    if (isSuccessfulLogin)
                    {
                        log.AppendLine("SUCCESS");
                        EventLogController.Log(log.ToString(), EventLevel.Information);
                    }
                    else
                    {
                        EventLogController.Log(log.ToString(), EventLevel.Errored);
                        if (bu != null)
                        {
                            bu.SamlLastLoginFail = log.ToString();
                            BusinessUnitController.Update(bu);
                        }
                    }
                }
            }

            // Reached after any caught failure.
            return null;
        }

        /// <summary>
        /// Accepts a signature only when it has exactly one Reference. An empty URI, which refers
        /// to the whole document, is accepted as is. Otherwise the URI must be "#" plus the
        /// element's ID attribute, and that value must occur exactly once across all ID, Id and id
        /// attributes in the document. Example: ID="_a1" with reference "#_a1" passes only if no
        /// other element carries "_a1".
        /// </summary>
        private static bool ReferencesElement(SignedXml signed, XmlElement element)
        {
            if (signed.SignedInfo == null || signed.SignedInfo.References.Count != 1)
            {
                return false;
            }

            string uri = ((Reference)signed.SignedInfo.References[0]).Uri;
            if (uri == null)
            {
                return false;
            }
            if (uri.Length == 0)
            {
                return true;
            }

            string id = element.GetAttribute("ID");
            if (string.IsNullOrEmpty(id) || !string.Equals(uri, "#" + id, StringComparison.Ordinal))
            {
                return false;
            }

            // The ID value is encoded by XPathFilterEncode before it is placed into the expression
            // as a literal.
            string literal = Functions.XPathFilterEncode(id);
            return element.OwnerDocument.SelectNodes("//*[@ID=" + literal + " or @Id=" + literal + " or @id=" + literal + "]").Count == 1;
        }

        private bool IsLocalRedirect(string url)
        {
            Uri absolute;
            if (Uri.TryCreate(url, UriKind.Absolute, out absolute))
            {
                Uri requestUrl = GetRequestUrl();
                return (absolute.Scheme == Uri.UriSchemeHttp || absolute.Scheme == Uri.UriSchemeHttps)
                    && string.Equals(absolute.Authority, requestUrl.Authority, StringComparison.OrdinalIgnoreCase);
            }

            return !url.StartsWith("//", StringComparison.Ordinal)
                && !url.StartsWith("/\\", StringComparison.Ordinal)
                && !url.StartsWith("\\", StringComparison.Ordinal);
        }

        #region Update Profile

        /// <summary>
        /// Overwrites the user's address fields from the non-custom mappings, then the mapped
        /// custom fields, and saves the address and then the user. Because
        /// GetFirstSAMLAttributeValue returns empty for a missing attribute, a mapped field whose
        /// attribute is absent is cleared. Mappings with codes not listed below, such as USERNAME
        /// or GROUPS, match no branch and change nothing here.
        /// </summary>
        private void UpdateUserProfileSaml(bool logMode, StringBuilder log, Guid businessUnitGuid, Cybevex.DataObjects.User dataUser, List<UserProfileMapping> profileMap, XmlElement assertionNode, XmlNamespaceManager ns)
        {
            // The address row is loaded by the user's AddressId; for a user created during this
            // login it is the empty row saved earlier.
            AddressBookItem addressItem = AddressController.GetAddress(dataUser.AddressId);

            if (logMode)
            {
                log.AppendLine("USER PROFILE");
            }

            // Standard address fields
            foreach (UserProfileMapping map in profileMap.Where(f => !f.CustomFieldId.HasValue))
            {
                if (map.FieldFrom == "EMAIL")
                {
                    addressItem.EmailAddress = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "FIRSTNAME")
                {
                    addressItem.FirstName = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "LASTNAME")
                {
                    addressItem.LastName = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PREFIX")
                {
                    addressItem.Prefix = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "ORGANISATION")
                {
                    addressItem.Organisation = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "JOBTITLE")
                {
                    addressItem.Title = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "FULLNAME")
                {
                    addressItem.FullName = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PHONENUMBER")
                {
                    addressItem.PhoneNumber = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "FAXNUMBER")
                {
                    addressItem.FaxNumber = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "CULTURE")
                {
                    // The culture name is accepted when GetCultureInfo recognises it. An empty
                    // value resolves to the invariant culture and so stores an empty culture.
                    // Unknown names throw, and the catch leaves the user's culture unchanged.
                    string countryCode = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                    try
                    {
                        CultureInfo.GetCultureInfo(countryCode);
                        dataUser.Culture = countryCode;
                    }
                    catch
                    {
                        if (logMode)
                        {
                            log.AppendLine("Culture string \"" + countryCode + "\" not recognised");
                        }
                    }
                }
                else if (map.FieldFrom == "TIMEZONE")
                {
                    string timezone = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                    try
                    {
                        // Stores the Id of the system time zone found. Any lookup failure is
                        // caught and leaves the existing time zone unchanged.
                        dataUser.Timezone = TimeZoneInfo.FindSystemTimeZoneById(timezone).Id;
                    }
                    catch
                    {
                        if (logMode)
                        {
                            log.AppendLine("Timezone string \"" + timezone + "\" not recognised");
                        }
                    }
                }
                else if (map.FieldFrom == "LANGUAGE")
                {
                    // An empty value clears the language. A non-empty value is stored only when it
                    // names a culture in LocalisationHelper.SupportedUICultures; an invalid
                    // culture name throws and is caught.
                    string language = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                    if (!string.IsNullOrEmpty(language))
                    {
                        try
                        {
                            if (LocalisationHelper.SupportedUICultures.Contains(new System.Globalization.CultureInfo(language)))
                            {
                                dataUser.Language = language;
                            }
                            else if (logMode)
                            {
                                log.AppendLine("Language \"" + language + "\" not supported by Talrarix");
                            }
                        }
                        catch
                        {
                            if (logMode)
                            {
                                log.AppendLine("Language \"" + language + "\" not recognised");
                            }
                        }
                    }
                    else
                    {
                        dataUser.Language = "";
                    }
                }
                else if (map.FieldFrom == "SADDRESS1")
                {
                    // Street and postal address parts are written through the address item's two
                    // sub-objects in the same way as the other fields.
                    addressItem.StreetAddress.Address1 = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "SADDRESS2")
                {
                    addressItem.StreetAddress.Address2 = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "SSUBURB")
                {
                    addressItem.StreetAddress.Suburb = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "SSTATE")
                {
                    addressItem.StreetAddress.State = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "SPOSTAL")
                {
                    addressItem.StreetAddress.Postcode = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "SCOUNTRY")
                {
                    addressItem.StreetAddress.Country = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PADDRESS1")
                {
                    addressItem.PostalAddress.Address1 = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PADDRESS2")
                {
                    addressItem.PostalAddress.Address2 = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PSUBURB")
                {
                    addressItem.PostalAddress.Suburb = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PSTATE")
                {
                    addressItem.PostalAddress.State = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PPOSTAL")
                {
                    addressItem.PostalAddress.Postcode = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }
                else if (map.FieldFrom == "PCOUNTRY")
                {
                    addressItem.PostalAddress.Country = GetFirstSAMLAttributeValue(logMode, log, map.FieldFrom, map.FieldTo, assertionNode, ns) ?? "";
                }

            }

            // Custom Fields
            var customFields = profileMap.Where(f => f.CustomFieldId.HasValue);
            // Custom-field definitions are loaded only when at least one custom mapping exists.
            if (customFields.Any())
            {
                // Definitions are those for the User location of this unit; a mapping whose
                // CustomFieldId has no definition here is skipped.
                CustomFieldCollection cfc = CustomFieldController.GetCustomFields(CustomFieldLocation.User, businessUnitGuid);
                foreach (var map in customFields)
                {
                    // The "CUSTOM FIELD ID" label is used only in the log line.
                    string value = GetFirstSAMLAttributeValue(logMode, log, "CUSTOM FIELD ID: " + map.CustomFieldId, map.FieldTo, assertionNode, ns);

                    // Starts empty, so a date that fails to parse stores an empty value instead of
                    // the raw text.
                    string customFieldValue = string.Empty;

                    var validationType = cfc.FirstOrDefault(f => f.Id == map.CustomFieldId);
                    if (validationType != null)
                    {
                        if (value != null)
                        {
                            if (validationType.ValidationType == ValidationType.DateType)
                            {
                                DateTime dateValue;
                                // DateTime.TryParse uses the current culture. Parsed dates are
                                // stored in the culture-independent yyyy-MM-dd form; other
                                // validation types keep the attribute text as is.
                                if (DateTime.TryParse(value, out dateValue))
                                {
                                    customFieldValue = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                }
                                else
                                {
                                    if (logMode) { log.AppendLine("Unable to parse date value - '" + value + "'"); }
                                }
                            }
                            else
                            {
                                customFieldValue = value.ToString();
                            }
                        }

                        // An existing value for the field is overwritten. Otherwise a new entry is
                        // added with AddressCustomFieldId set to the negated field Id, for example
                        // -7 for field 7.
                        if (addressItem.CustomFields.Any(f => f.CustomFieldId == map.CustomFieldId))
                        {
                            addressItem.CustomFields.First(f => f.CustomFieldId == map.CustomFieldId).Value = customFieldValue;
                        }
                        else
                        {
                            AddressCustomField acf = new AddressCustomField();
                            acf.CustomFieldId = validationType.Id;
                            acf.AddressCustomFieldId = -validationType.Id;
                            acf.Value = customFieldValue;
                            addressItem.CustomFields.Add(acf);
                        }
                    }
                }
            }

            // The address is saved before the user record; user-level fields such as culture, time
            // zone and language are saved by the Update call after it.
            AddressController.Update(addressItem);

            bool licenseOk = false;
            dataUser.Update(ref licenseOk);
        }

        /// <summary>
        /// Builds one log line listing every Attribute Name in the assertion. Example: attributes
        /// "mail" and "groups" give "Attribute Names: mail, groups". "(none)" appears only when no
        /// Attribute elements exist; attributes without a Name are left out.
        /// </summary>
        private string GetAttributeStatementNames(XmlElement assertionNode, XmlNamespaceManager ns)
        {
            string result = "(none)";
            string xPath = "saml:AttributeStatement/saml:Attribute";

            XmlNodeList nodes = assertionNode.SelectNodes(xPath, ns);

            if (nodes.Count > 0)
            {
                List<string> names = new List<string>();
                foreach (XmlNode node in nodes)
                {
                    XmlAttribute att = node.Attributes["Name"];
                    if (att != null)
                    {
                        names.Add(att.Value);
                    }
                }

                result = string.Join(", ", names);
            }

            return "Attribute Names: " + result;
        }

        /// <summary>
        /// Looks up the first Attribute whose Name equals fieldTo, encoded by XPathFilterEncode for
        /// the filter, and returns the InnerText of its first child node. It returns string.Empty,
        /// never null, when the attribute is missing or has no children. fieldFrom is used only in
        /// log text.
        /// </summary>
        private string GetFirstSAMLAttributeValue(bool logMode, StringBuilder log, string fieldFrom, string fieldTo, XmlElement assertionNode, XmlNamespaceManager ns)
        {
            string xPath = "saml:AttributeStatement/saml:Attribute[@Name=" + Functions.XPathFilterEncode(fieldTo) + "]";

            if (logMode)
            {
                log.AppendLine("Field Mapping - " + fieldFrom + " to " + fieldTo + " (" + xPath + ").");
            }

            XmlNode node = assertionNode.SelectSingleNode(xPath, ns);

            if (node != null && node.FirstChild != null)
            {
                if (logMode)
                {
                    log.AppendLine(fieldTo + " found");
                }
                return node.FirstChild.InnerText;
            }

            if (logMode)
            {
                log.AppendLine(fieldTo + " not found");
            }

            return string.Empty;
        }

        /// <summary>
        /// Same lookup as GetFirstSAMLAttributeValue, but returns the InnerText of every child node
        /// of the first matching Attribute, one list entry per child. The list is empty when the
        /// attribute is missing.
        /// </summary>
        private List<string> GetAllSAMLAttributeValues(bool logMode, StringBuilder log, UserProfileMapping userProfileMap, XmlElement assertionNode, XmlNamespaceManager ns)
        {
            string xPath = "saml:AttributeStatement/saml:Attribute[@Name=" + Functions.XPathFilterEncode(userProfileMap.FieldTo) + "]";

            if (logMode)
            {
                log.AppendLine("Field Mapping - " + userProfileMap.FieldFrom + " to " + userProfileMap.FieldTo + " (" + xPath + ").");
            }

            List<string> result = new List<string>();
            XmlNode node = assertionNode.SelectSingleNode(xPath, ns);

            if (node != null && node.FirstChild != null)
            {
                foreach (XmlNode childNode in node.ChildNodes)
                {
                    result.Add(childNode.InnerText);

                    if (logMode)
                    {
                        log.AppendLine("Found value: " + childNode.InnerText);
                    }
                }
            }
            else
            {
                if (logMode)
                {
                    log.AppendLine(userProfileMap.FieldTo + " not found.");
                }
            }

            return result;
        }

        /// <summary>
        /// Syncs the user's memberships for the unit's external groups to the SAML group values. A
        /// matching group the user lacks is subscribed, and a group the user holds but SAML does
        /// not list is unsubscribed. Group names are compared case-insensitively after
        /// distinguished names are reduced to their CN. Groups outside the external set are not
        /// touched, except the system group "Mobile App Users", which is added when listed and
        /// never removed here.
        /// </summary>
        private void UpdateUserGroups(bool logMode, StringBuilder log, Cybevex.DataObjects.User dataUser, UserProfileMapping groupsUserProfileMap, XmlElement assertionNode, XmlNamespaceManager ns)
        {
            if (logMode)
            {
                log.AppendLine("Update User Group Subscriptions");
            }

            // The external group set from GetWindowsGroups defines which memberships this sync may
            // add or remove.
            GroupCollection externalGroups = GroupController.GetWindowsGroups(dataUser.BusinessUnitGuid);

            var samlGroups = GetAllSAMLAttributeValues(logMode, log, groupsUserProfileMap, assertionNode, ns);

            for (int i = 0; i < samlGroups.Count; i++)
            {
                if (logMode)
                {
                    log.AppendLine("Group Common Name (CN) Conversion: " + samlGroups[i]);
                }
                // Reduces a distinguished name to its CN. Example: "CN=Sales,OU=Groups,DC=corp"
                // splits on commas, and the first pair whose key is "cn" gives "Sales". A value
                // containing "cn=" where no comma-separated part has the key exactly "cn" makes
                // First throw, which fails the login.
                if (samlGroups[i].IndexOf("cn=", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    samlGroups[i] = samlGroups[i].Split(',')
                         .Select(value => value.Split('='))
                         .First(pair => string.Equals(pair[0], "cn", StringComparison.OrdinalIgnoreCase))[1];
                }
                if (logMode)
                {
                    log.AppendLine("Common Name: " + samlGroups[i]);
                }
            }

            // Current memberships are reloaded from storage so the checks below compare against
            // saved state.
            dataUser.UserGroups.Load(Guid.Empty, Cybevex.DataObjects.DataMemberBase.IDTypeEnum.typeUserID, dataUser.ID);

            foreach (var externalGroup in externalGroups)
            {
                if (logMode)
                {
                    log.AppendLine("Membership Check: " + externalGroup.Name);
                }
                if (samlGroups.Any(samlGroup => String.Equals(samlGroup, externalGroup.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    // UserGroups is indexed by the group Id as a string; null means the user is
                    // not subscribed.
                    if (dataUser.UserGroups[externalGroup.GroupId.ToString()] == null)
                    {
                        dataUser.SubscribeUserGroup(externalGroup.GroupId, false);
                        if (logMode)
                        {
                            log.AppendLine("Subscribe user to group: " + externalGroup.Name);
                        }
                    }
                    else if (logMode)
                    {
                        log.AppendLine("User already subscribed to group: " + externalGroup.Name);
                    }
                }
                else if(dataUser.UserGroups[externalGroup.GroupId.ToString()] != null)
                {
                    dataUser.UnsubscribeUserGroup(externalGroup.GroupId);
                    if (logMode)
                    {
                        log.AppendLine("Unsubscribed user from group: " + externalGroup.Name);
                    }
                }
                else if (logMode)
                {
                    log.AppendLine("User not a member of group: " + externalGroup.Name);
                }

                // Only a system group named exactly "Mobile App Users", compared ordinally,
                // qualifies. It is subscribed when a SAML group value matches its name
                // case-insensitively.
                var mobileGroup = GroupController.GetGroups(dataUser.BusinessUnitGuid).FirstOrDefault(g => g.IsSystemGroup && g.Name.Equals("Mobile App Users", StringComparison.Ordinal));
                if (mobileGroup != null && samlGroups.Any(samlGroup => String.Equals(samlGroup, mobileGroup.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    if (dataUser.UserGroups[mobileGroup.GroupId.ToString()] == null)
                    {
                        dataUser.SubscribeUserGroup(mobileGroup.GroupId, false);
                        if (logMode)
                        {
                            log.AppendLine("Subscribe user to group: " + mobileGroup.Name);
                        }
                    }
                    else if (logMode)
                    {
                        log.AppendLine("User already subscribed to group: " + mobileGroup.Name);
                    }
                }
            }
        }
        #endregion

        #region Login Request

        /// <summary>
        /// Chooses this side's entity ID. Example: selector "produce" with an empty
        /// SamlProduceEntityId yields "Produce". Any other selector, such as "Manage", yields
        /// SamlManageEntityId, or "Manage" when that is empty.
        /// </summary>
        private string GetIssuer(BusinessUnit bu, string issuer)
        {
            if (string.Equals(issuer, "Produce", StringComparison.OrdinalIgnoreCase))
            {
                issuer = bu.SamlProduceEntityId;
                if (string.IsNullOrEmpty(issuer))
                    issuer = "Produce";
            }
            else
            {
                issuer = bu.SamlManageEntityId;
                if (string.IsNullOrEmpty(issuer))
                    issuer = "Manage";
            }

            return issuer;
        }

        /// <summary>
        /// Builds an unsigned AuthnRequest requesting HTTP-POST for the reply and an unspecified
        /// NameID format. The ID is "_" plus a new GUID, because an XML ID may not start with a
        /// digit, and IssueInstant is UTC to the millisecond. The issuer text goes into the XML as
        /// given. The result is plain base64 of the UTF-8 bytes, not deflated, as the POST binding
        /// uses.
        /// </summary>
        private string CreateSamlAssertion(string issuer)
        {
            var authnRequest = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><samlp:AuthnRequest xmlns:samlp=\"urn:oasis:names:tc:SAML:2.0:protocol\" ID=\"_" + Guid.NewGuid().ToString() +
            "\" Version=\"2.0\" IssueInstant=\"" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture) +
            "\" ProtocolBinding=\"urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST\">    <saml:Issuer xmlns:saml=\"urn:oasis:names:tc:SAML:2.0:assertion\">" + issuer +
            "</saml:Issuer>   <samlp:NameIDPolicy Format=\"urn:oasis:names:tc:SAML:1.1:nameid-format:unspecified\" /></samlp:AuthnRequest>";

            return Convert.ToBase64String(Encoding.UTF8.GetBytes(authnRequest));
        }

        #endregion

        #region Logoff Request

        /// <summary>
        /// Resolves the unit for the current request. The result can be null when the request maps
        /// to no unit.
        /// </summary>
        private BusinessUnit GetBusinessUnit()
        {
            return BusinessUnitController.GetBusinessUnit(DetermineBusinessUnit());
        }
        /// <summary>
        /// Builds an HTTP-Redirect binding LogoutRequest from the claims saved at login. The
        /// request is raw-deflated, base64-encoded and URL-encoded, and signed with RSA-SHA1 when
        /// the unit has a service-provider certificate. The result is set to redirect to the unit's
        /// logout URL. Failures are caught and logged like logins, including SamlLastLoginFail; in
        /// that case the result is left unchanged.
        /// </summary>
        private void RedirectToLogout(BusinessUnit bu, RequestDetails result)
        {
            bool logMode = bu.SamlLog;
            StringBuilder log = new StringBuilder();
            
            string issuer = GetIssuer(bu, m_Issuer);
            string samlRequest;
            string sessionIndex = null;
            string nameId = null;
            string nameIdFormat = null;
            bool isSuccessfulLogin = true;

            if (logMode)
            {
                log.AppendLine("SAML 2.0 LOGOUT START");
                log.AppendLine("UTCTime: " + System.DateTime.UtcNow.ToString());
            }

            // The current identity must be a ClaimsIdentity for the cast to succeed; its claims
            // were added by SamlAuthenticate.
            ClaimsIdentity userClaims = (ClaimsIdentity)HttpContext.Current.User.Identity;

            if (userClaims.HasClaim(c => c.Type == "SessionIndex"))
            {
                sessionIndex = ClaimsPrincipal.Current.FindFirst("SessionIndex").Value;
            }
            else if (logMode)
            {
                log.AppendLine("No sessionIndex claim available");
            }

            if (userClaims.HasClaim(c => c.Type == "idpnid"))
            {
                nameId = ClaimsPrincipal.Current.FindFirst("idpnid")?.Value;
            }
            else if (logMode)
            {
                log.AppendLine("No nameID claim available");
            }

            if (userClaims.HasClaim(c => c.Type == "idpnidf"))
            {
                nameIdFormat = ClaimsPrincipal.Current.FindFirst("idpnidf")?.Value;
            }
            else if (logMode)
            {
                log.AppendLine("No nameID format claim available");
            }

            try
            {
                // Signing logic

                X509Certificate2 cert = null;

                // Without a configured service-provider certificate the request is sent unsigned.
                if (string.IsNullOrEmpty(bu.SamlSpCertificate))
                {
                    if (logMode)
                    {
                        log.AppendLine("No certificate supplied for signing");
                    }
                }
                else
                {
                    if (bu.SamlSpCertificateType == CertificateType.Upload)
                    {
                        if (logMode)
                        {
                            log.AppendLine("Loading uploaded certificate");
                        }

                        // Upload stores base64 certificate bytes; it must include the private key
                        // for signing to work.
                        cert = new X509Certificate2(Convert.FromBase64String(bu.SamlSpCertificate));
                    }
                    else
                    {
                        X509Store store = new X509Store(StoreLocation.LocalMachine);
                        try
                        {
                            if(logMode)
                            {
                                log.AppendLine("Loading certificate from local machine store with thumbprint: \"" + bu.SamlSpCertificate + "\"");
                            }

                            store.Open(OpenFlags.ReadOnly);

                            // As at login, only certificates passing chain validation are
                            // returned.
                            X509Certificate2Collection certCollection = store.Certificates.Find(X509FindType.FindByThumbprint, bu.SamlSpCertificate, true);
                            
                            if (certCollection.Count > 0)
                            {
                                cert = certCollection[0];
                            }
                            else
                            {
                                throw new NullReferenceException("Certificate Not Found");
                            }
                        }
                        finally
                        {
                            store.Close();
                        }
                    }

                    if (logMode)
                    {
                        log.AppendLine("Certificate loaded \"" + cert.Subject + "\"");

                        if (!cert.HasPrivateKey)
                        {
                            throw new Exception("Certificate doesn't contain a private key");
                        }
                    }
                }

                // Logout Request

                using (var memoryStream = new System.IO.MemoryStream())
                {
                    // Disposing the writer flushes it and closes the DeflateStream, which writes
                    // the final block, so the bytes are read only after the inner using blocks
                    // end. ToArray still works on a closed MemoryStream.
                    using (var zipStream = new DeflateStream(memoryStream, CompressionMode.Compress))
                    {
                        using (var writer = new StreamWriter(zipStream))
                        {
                            // NameID with its Format and SessionIndex are included only when the
                            // matching claim was found; an element with no claim is left out
                            // entirely.
                            writer.Write("<samlp:LogoutRequest xmlns:samlp=\"urn:oasis:names:tc:SAML:2.0:protocol\" " +
                                "xmlns:saml=\"urn:oasis:names:tc:SAML:2.0:assertion\" ID=\"_" + Guid.NewGuid().ToString() + "\" Version=\"2.0\" " +
                                "IssueInstant=\"" + System.DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture) + "\"><saml:Issuer>" + issuer + "</saml:Issuer>" +
                                (String.IsNullOrEmpty(nameId) ? "" : "<saml:NameID" +
                                (String.IsNullOrEmpty(nameIdFormat) ? "" : " Format=\"" + nameIdFormat + "\"") + ">" + nameId + "</saml:NameID>") +
                                (String.IsNullOrEmpty(sessionIndex) ? "" : "<samlp:SessionIndex>" + sessionIndex + "</samlp:SessionIndex>") +
                                "</samlp:LogoutRequest>");
                        }
                    }

                    samlRequest = Convert.ToBase64String(memoryStream.ToArray());
                }

                // The identity provider is told to send the browser back to this application's
                // Account/LoggedOff page.
                string returnTo = HttpContext.Current.Request.Url.Scheme + "://" + HttpContext.Current.Request.Url.Authority + HttpContext.Current.Request.ApplicationPath + "/Account/LoggedOff";
                // The signature covers exactly the "SAMLRequest=...&SigAlg=..." text built here,
                // with the values already URL-encoded, so the parameter order matters; ReturnTo is
                // added later and is not signed.
                string urlParams = "SAMLRequest=" + UrlEncode(samlRequest);

                if(cert != null)
                {
                    urlParams += "&SigAlg=" + UrlEncode("http://www.w3.org/2000/09/xmldsig#rsa-sha1");
                    byte[] paramsBytes = System.Text.Encoding.UTF8.GetBytes(urlParams);
                    if (logMode)
                    {
                        log.AppendLine("SIGNING REQUEST");
                    }

                    string signature;
                    // The query text is hashed with SHA-1 and the hash signed with the SHA-1 OID,
                    // matching the rsa-sha1 SigAlg. The cast needs an RSACryptoServiceProvider
                    // private key; any other key type throws and is caught below.
                    using (SHA1 sha1 = SHA1.Create())
                    {
                        var hash = sha1.ComputeHash(paramsBytes);
                        signature = Convert.ToBase64String(((RSACryptoServiceProvider)cert.PrivateKey).SignHash(hash, CryptoConfig.MapNameToOID("SHA1")));
                    }
                    urlParams += "&Signature=" + UrlEncode(signature);
                }

                // Final shape: the logout URL, then "?ReturnTo=...", then SAMLRequest, and SigAlg
                // and Signature when signed.
                result.RedirectUrl = bu.SamlLogoutUrl + "?ReturnTo=" + UrlEncode(returnTo) + "&" + urlParams;
                result.RequestAction = RequestAction.Redirect;
            }
            catch (Exception ex)
            {
                // Named as on the login path; here it marks whether building the logout redirect
                // succeeded.
                isSuccessfulLogin = false;

                if (logMode)
                {
                    log.AppendLine("EXCEPTION");
                    log.AppendLine(ex.Message);
                    log.AppendLine(ex.StackTrace);
                }
            }
            finally
            {
                if (logMode)
                {
                    if (isSuccessfulLogin)
                    {
                        log.AppendLine("SUCCESS");
                        EventLogController.Log(log.ToString(), EventLevel.Information);
                    }
                    else
                    {
                        EventLogController.Log(log.ToString(), EventLevel.Errored);
                        if (bu != null)
                        {
                            bu.SamlLastLoginFail = log.ToString();
                            BusinessUnitController.Update(bu);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Handles the logout endpoint. An incoming LogoutRequest is answered with a deflated
        /// Success LogoutResponse sent back to the unit's logout URL together with its RelayState.
        /// An incoming LogoutResponse sends the browser to the local LoggedOff page. In both cases
        /// the session cookie is expired and the browser redirected.
        /// </summary>
        private void ProcessLogout(RequestDetails result)
        {
            string logoutUrl = "";
            BusinessUnit bu;

            // The unit comes from the user's BusinessUnit claim, or else the first unit in the
            // list from GetBusinessUnits.
            if (((ClaimsIdentity)HttpContext.Current.User.Identity).HasClaim(c => c.Type == "BusinessUnit"))
            {
                bu = BusinessUnitController.GetBusinessUnit(new Guid(ClaimsPrincipal.Current.FindFirst("BusinessUnit").Value));
            }
            else
            {
                bu = BusinessUnitController.GetBusinessUnits()[0];
            }

            string issuer = GetIssuer(bu, m_Issuer);

            logoutUrl = bu.SamlLogoutUrl;
            bool request = true;
            // Get SAML Request
            string message = "";
            string relayState = "";

            // A SAMLRequest parameter marks an inbound request; without one, SAMLResponse is read
            // and the message treated as a response. GET messages use the redirect binding, so
            // only requests are inflated here.
            if (HttpContext.Current.Request.HttpMethod == "GET")
            {
                message = GetQueryStringValue("SAMLRequest");
                if (string.IsNullOrEmpty(message))
                {
                    message = GetQueryStringValue("SAMLResponse");
                    request = false;
                }
                relayState = GetQueryStringValue("RelayState");

                // Inflates the base64 payload back to the XML text of the LogoutRequest.
                if (request)
                using (var memoryStream = new System.IO.MemoryStream(Convert.FromBase64String(message)))
                {
                    using (var zipStream = new DeflateStream(memoryStream, CompressionMode.Decompress))
                    {
                        using (var reader = new StreamReader(zipStream))
                        {
                            message = reader.ReadToEnd();
                        }
                    }
                }
            }
            else
            {
                // POST values are read as posted, with the same request-or-response choice as for
                // GET.
                message = GetFormValue("SAMLRequest");
                if (string.IsNullOrEmpty(message))
                {
                    message = GetFormValue("SAMLResponse");
                    request = false;
                }
                relayState = GetFormValue("RelayState");
            }

            // SAML Logout
            if (request)
            {
                XmlDocument document = new System.Xml.XmlDocument();
                document.PreserveWhitespace = true;

                using (XmlReader reader = XmlReader.Create(new StringReader(message), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
                {
                    document.Load(reader);
                }

                XmlNamespaceManager ns = new XmlNamespaceManager(document.NameTable);
                ns.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol");
                ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion");
                ns.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#");

                // The incoming request's ID becomes InResponseTo in the reply.
                string samlResponseId = document.DocumentElement.Attributes["ID"].Value;

                // Same deflate-then-base64 pattern as RedirectToLogout. The reply is unsigned and
                // always reports Success.
                using (var memoryStream = new System.IO.MemoryStream())
                {
                    using (var zipStream = new DeflateStream(memoryStream, CompressionMode.Compress))
                    {
                        using (var writer = new StreamWriter(zipStream))
                        {
                            writer.Write("<samlp:LogoutResponse xmlns:samlp=\"urn:oasis:names:tc:SAML:2.0:protocol\" " +
                                "xmlns:saml=\"urn:oasis:names:tc:SAML:2.0:assertion\" ID=\"_" + Guid.NewGuid().ToString() + "\" Version=\"2.0\" " +
                                "IssueInstant=\"" + System.DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture) + "\" Destination=\"" + logoutUrl + "\" " +
                                "InResponseTo=\"" + samlResponseId + "\">" +
                                "<saml:Issuer>" + issuer + "</saml:Issuer>" +
                                "<samlp:Status><samlp:StatusCode Value=\"urn:oasis:names:tc:SAML:2.0:status:Success\" /></samlp:Status>" +
                                "</samlp:LogoutResponse>");
                        }
                    }

                    message = Convert.ToBase64String(memoryStream.ToArray());
                }
                logoutUrl = logoutUrl + "?SAMLResponse=" + UrlEncode(message) + "&RelayState=" + UrlEncode(relayState);
            }
            else
            {
                message = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(message));
                // After an identity-provider response the browser is sent to this application's
                // LoggedOff page.
                logoutUrl = HttpContext.Current.Request.Url.Scheme + "://" + HttpContext.Current.Request.Url.Authority + HttpContext.Current.Request.ApplicationPath + "/Account/LoggedOff";
            }

            // A cookie with the session name and an expiry one day in the past makes the browser
            // delete its session cookie.
            HttpCookie cookie = new HttpCookie(SessionProperties.CookieName());
            cookie.HttpOnly = true;
            cookie.Expires = System.DateTime.UtcNow.AddDays(-1);
            HttpContext.Current.Response.Cookies.Add(cookie);

            // Passing false means the response is not ended at this point; Handled tells the
            // pipeline the redirect is already set.
            HttpContext.Current.Response.Redirect(logoutUrl, false);
            result.RequestAction = RequestAction.Handled;
        }

        #endregion

    }
}
