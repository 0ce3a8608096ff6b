/*
 * Keeps process-wide registries of extension objects created from the Extensions configuration
 * section, one per kind: actions, custom questions, datasources, escalations, identity providers
 * and states. LoadExtensions creates each configured type and files it under the first base type
 * it matches. RegisterExtensions then publishes every extension's global settings through the
 * settings controllers and, for actions, custom questions and escalations, also their types,
 * inputs, outputs and documents. ClearExtensions empties the registries. At run time, lookups hand
 * out extensions, some of them checked against the business unit's license. The escalation and
 * action runners resolve inputs, call the provider and write transaction logs; for actions they
 * also narrow documents per row, retry failed runs, commit messages and generated documents into
 * the wizard session, and walk repeater rows and child actions through the same public entry
 * points.
 */
using Cybevex.Controller;
using Cybevex.Extension;
using Cybevex.Extension.CustomQuestion;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using AI = Cybevex.Extension.Action;
using CQ = Cybevex.Extension.CustomQuestion;
using E = Cybevex.Extension.Escalation;
using ID = Cybevex.Extension.IdentityExtension;
using Newtonsoft.Json;
using QA = Cybevex.QAWizard;
using QW = Cybevex.QAWizard.Design;
using S = Cybevex.Extension.State;
namespace Cybevex.ExtensionService
{
    /// <summary>
    /// Every registry below is a static field, so all callers in the process share one set of
    /// loaded extensions until ClearExtensions or a per-kind Clear method empties it.
    /// </summary>
    public static class ExtensionService
    {
        #region identity
        /// <summary>
        /// Identity extensions keyed by ExtensionIdentity.Id. Both LoadExtensions and
        /// RegisterIdentityExtension fill it, and Dictionary.Add makes a second extension with the
        /// same Id throw ArgumentException.
        /// </summary>
        private static Dictionary<Guid, ID.IdentityExtension> m_IdentityExtensions = new Dictionary<Guid, ID.IdentityExtension>();

        /// <summary>
        /// Becomes true as soon as one identity extension has been added by either registration
        /// path, and false again after ClearExtensions.
        /// </summary>
        public static bool HasIdentityExtensions
        {
            get
            {
                return m_IdentityExtensions.Count > 0;
            }
        }

        /// <summary>
        /// Adds an identity extension outside configuration loading. It shares the dictionary with
        /// LoadExtensions, so an Id that configuration already loaded makes Add throw
        /// ArgumentException. Its global settings are published only if RegisterExtensions runs
        /// afterwards.
        /// </summary>
        public static void RegisterIdentityExtension(ID.IdentityExtension custom)
        {
            m_IdentityExtensions.Add(custom.ExtensionIdentity.Id, custom);
        }

        /// <summary>
        /// Copies the values into a new list in dictionary enumeration order, so callers can change
        /// the list without touching the registry. An empty registry gives an empty list, not null.
        /// </summary>
        public static List<ID.IdentityExtension> GetIdentities()
        {

            var identities = new List<ID.IdentityExtension>();
            foreach (var kvp in m_IdentityExtensions)
            {
                identities.Add(kvp.Value);
            }

            return identities;
        }

        /// <summary>
        /// Picks the identity provider to use. While walking the dictionary, the first non-forms
        /// extension whose IsActive is true is returned at once. A forms extension is only
        /// remembered, without checking its IsActive, and is returned when no active non-forms
        /// extension is found. With several forms extensions the last one seen wins; with none and
        /// nothing active the result is null.
        /// </summary>
        public static ID.IdentityExtension ActiveIdentityExtension()
        {
            ID.IdentityExtension idp = null;
            foreach (var kvp in m_IdentityExtensions)
            {
                //always show the form we found if we find the form provider
                if (kvp.Value is ID.FormsIdentityExtension) idp = kvp.Value;
                else if (kvp.Value.IsActive) return kvp.Value;
            }

            return idp;
        }

        /// <summary>
        /// Returns the first forms extension in enumeration order whether or not it is active, or
        /// null when none is registered.
        /// </summary>
        public static ID.FormsIdentityExtension ActiveFormsIdentityExtension()
        {
            foreach (var kvp in m_IdentityExtensions)
            {
                if (kvp.Value is ID.FormsIdentityExtension frm)
                {
                    return frm;
                }
            }

            return null;
        }

        /// <summary>
        /// Identity extensions only publish global settings: one connector settings type per
        /// extension, then one element type per setting under that type's Id. A null or empty
        /// settings list is skipped because null?.Count &gt; 0 is false. No routing type is
        /// registered for this kind.
        /// </summary>
        private static void RegisterIdentities()
        {
            foreach (var kvp in m_IdentityExtensions)
            {
                var availableGlobalSettings = kvp.Value.GetAvailableGlobalSettings();
                if (availableGlobalSettings?.Count > 0)
                {
                    var identity = kvp.Value.GlobalSettingIdentity;
                    ConnectorSettingsTypeController.RegisterConnectorSettingsType(identity.Id, identity.Name, identity.ModuleId);
                    foreach (var global in availableGlobalSettings)
                    {
                        ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(global.Id, identity.Id, global.Name, global.ObfuscateDisplay, global.SortOrder, global.DefaultValue, global.Encrypt);
                    }
                }
            }
        }

        /// <summary>
        /// Private, so it is reached only through ClearExtensions, unlike the public Clear methods
        /// of most other kinds.
        /// </summary>
        private static void ClearIdentities()
        {
            m_IdentityExtensions.Clear();
        }

        #endregion identity
        #region State

        /// <summary>
        /// State extensions are kept in a plain list, not keyed, so loading two entries of the same
        /// type keeps both and nothing throws.
        /// </summary>
        private static List<S.StateExtension> m_StateExtensions = new List<S.StateExtension>();

        /// <summary>
        /// Builds a new list of the state extensions licensed for the given business unit, in load
        /// order. Unlicensed ones are left out, and when none is licensed the result is an empty
        /// list.
        /// </summary>
        public static List<S.StateExtension> GetStates(Guid businessUnitGuid)
        {
            var defaults = new List<S.StateExtension>();
            foreach (var item in m_StateExtensions)
            {
                if (item.IsLicensed(businessUnitGuid))
                {
                    defaults.Add(item);
                }
            }

            return defaults;
        }

        /// <summary>
        /// Same global-settings publication as for identities. State extensions register no routing
        /// type, inputs or outputs.
        /// </summary>
        private static void RegisterStates()
        {
            foreach (var item in m_StateExtensions)
            {
                var availableGlobalSettings = item.GetAvailableGlobalSettings();
                if (availableGlobalSettings?.Count > 0)
                {
                    var identity = item.GlobalSettingIdentity;
                    ConnectorSettingsTypeController.RegisterConnectorSettingsType(identity.Id, identity.Name, identity.ModuleId);
                    foreach (var global in availableGlobalSettings)
                    {
                        ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(global.Id, identity.Id, global.Name, global.ObfuscateDisplay, global.SortOrder, global.DefaultValue, global.Encrypt);
                    }
                }
            }
        }

        public static void ClearStates()
        {
            m_StateExtensions.Clear();
        }
        #endregion State
        #region Escalation
        /// <summary>
        /// Escalation providers keyed by ExtensionIdentity.Id, which is the escalationTypeId
        /// callers pass to GetEscalation and RunEscalationAsync.
        /// </summary>
        private static Dictionary<Guid, E.EscalationExtension> m_EscalationExtensions = new Dictionary<Guid, E.EscalationExtension>();

        /// <summary>
        /// Plain lookup with no license check. An unknown Id gives null rather than an exception,
        /// and RunEscalationAsync turns that null into its own error.
        /// </summary>
        public static E.EscalationExtension GetEscalation(Guid escalationTypeId)
        {
            E.EscalationExtension provider;
            if (m_EscalationExtensions.TryGetValue(escalationTypeId, out provider))
            {
                return provider;
            }
            else return null;
        }

        private static void RegisterEscalations()
        {
            foreach (var kvp in m_EscalationExtensions)
            {
                var availableGlobalSettings = kvp.Value.GetAvailableGlobalSettings();
                if (availableGlobalSettings?.Count > 0)
                {
                    var identity = kvp.Value.GlobalSettingIdentity;
                    ConnectorSettingsTypeController.RegisterConnectorSettingsType(identity.Id, identity.Name, identity.ModuleId);
                    foreach (var global in availableGlobalSettings)
                    {
                        ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(global.Id, identity.Id, global.Name, global.ObfuscateDisplay, global.SortOrder, global.DefaultValue, global.Encrypt);
                    }
                }

                // After the global settings, the escalation is registered as a routing type of
                // kind Escalation only when its Name differs from the text form of its Id. An
                // identity whose Name is just its Id publishes global settings and nothing else.
                E.ExtensionIdentity ident = kvp.Value.ExtensionIdentity;
                if (ident.Id.ToString() != ident.Name)
                {
                    RoutingTypeController.RegisterType(ident.Id, ident.Name, ProviderType.Escalation, false, true, false, kvp.Value.SupportsRecurring(), ident.ModuleId);
                    // Inputs are registered flat against the escalation's Id. Unlike action
                    // inputs, there is no parent Id and no recursion into child inputs.
                    var inputs = kvp.Value.GetAvailableInputs();
                    if (inputs?.Count > 0)
                    {
                        foreach (var input in inputs)
                        {
                            RoutingElementTypeController.RegisterTypeAttribute(ident.Id, input.Id, input.Name, input.InstanceLimit, input.Required, input.AllowTranslation);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Entry point for running an escalation. An unregistered type id raises
        /// NullReferenceException. A provider not licensed for the context's business unit raises
        /// an Exception whose text carries the routing type description read from the controller.
        /// Both checks happen before any input is resolved.
        /// </summary>
        public async static Task RunEscalationAsync(Guid escalationTypeId, EscalationProperties properties)
        {
            var provider = GetEscalation(escalationTypeId);

            if (provider == null)
            {
                throw new NullReferenceException("Could not find escalation provider, check the config file for the escalation section.");
            }

            if (!provider.IsLicensed(properties.Context.BusinessUnitGuid))
            {
                var rt = RoutingTypeController.GetRoutingTypeDetails(escalationTypeId);
                throw new Exception("No Provider License Present - " + rt.Description);
            }

            await RunEscalationAsync(provider, escalationTypeId, properties);
        }

        /// <summary>
        /// Runs a provider that has already been found and checked. Inputs are rebuilt first so
        /// RunAsync sees current values. Exceptions from RunAsync are not caught here and reach the
        /// caller, with no log entry written. The timer starts after inputs are rebuilt, so the
        /// logged milliseconds cover the provider run alone, and the row is written only under a
        /// transactional license.
        /// </summary>
        private async static Task RunEscalationAsync(E.EscalationExtension provider, Guid escalationTypeId, EscalationProperties properties)
        {
            UpdateEscalationInputs(properties);

            var startTime = DateTime.UtcNow;
            Trace.TraceInformation("Start Escalation Run - " + provider.ExtensionIdentity.Name ?? "");
            // RunAsync receives the same properties object whose EscalationInputs were just
            // rebuilt.
            await provider.RunAsync(properties);
            Trace.TraceInformation("End Escalation Run");

            if (LicenseController.HasTransactionalLicense(properties.Context.BusinessUnitGuid))
                TransactionLogController.InsertEscalationLog(escalationTypeId, properties.Context.CurrentStateGuid, (DateTime.UtcNow - startTime).TotalMilliseconds, properties.Context.BusinessUnitGuid, properties.Context.ProjectGuid);

        }

        /// <summary>
        /// Replaces EscalationInputs with a fresh collection on each call, holding one
        /// RoutingOption per stored escalation output for Context.EscalationId. The comment of the
        /// current task list state is read once and shared by all options.
        /// </summary>
        private static void UpdateEscalationInputs(EscalationProperties properties)
        {
            List<EscalationOutput> eo = RoutingElementTypeController.GetEscalationProperties(properties.Context.EscalationId);
            properties.EscalationInputs = new RoutingOptionCollection();

            var tls = new Data.Service.TaskListStateService();
            var comment = tls.GetTaskListStateNoXml(properties.Context.CurrentStateGuid).Comment;

            foreach (EscalationOutput val in eo)
            {
                RoutingOption ro = new RoutingOption();

                ro.RoutingOptionGuid = val.ID;
                // FixedValue keeps the raw stored text while OutputValue receives the substitution
                // below, so the two can differ.
                ro.FixedValue = val.Value.ToString();
                ro.ElementTypeId = val.EscalationTypeId;
                ro.OutputValue = val.Value.ToString();
                ro.Language = val.Language;

                // String.Replace is ordinal and case-sensitive and replaces every occurrence. A
                // value "See Comments" with state comment "Late" becomes "See Late", while
                // "comments" in lower case is left alone.
                ro.OutputValue = ro.OutputValue.Replace("Comments", comment);
                properties.EscalationInputs.Add(ro);
            }
        }

        public static void ClearEscalations()
        {
            m_EscalationExtensions.Clear();
        }
        #endregion Escalation

        #region CustomQuestions
        /// <summary>
        /// Custom question extensions keyed by ExtensionIdentity.Id, the customQuestionId that
        /// callers pass to GetCustomQuestion.
        /// </summary>
        private static Dictionary<Guid, CQ.CustomQuestionExtension> m_CustomQuestionExtensions = new Dictionary<Guid, CQ.CustomQuestionExtension>();

        /// <summary>
        /// Returns the extension only when it exists and is licensed for the context's business
        /// unit. Otherwise it throws CustomQuestionLaunchException, passing true when the extension
        /// exists but is unlicensed and false when the Id is unknown, so callers can tell the two
        /// apart.
        /// </summary>
        public static CQ.CustomQuestionExtension GetCustomQuestion(Guid customQuestionId, CustomQuestionProperties props)
        {
            var licenseError = false;
            if (m_CustomQuestionExtensions.TryGetValue(customQuestionId, out var customQuestionExtension))
            {
                if (customQuestionExtension.IsLicensed(props.Context.BusinessUnitGuid))
                {
                    return customQuestionExtension;
                }
                licenseError = true;
            }
            throw new CustomQuestionLaunchException(licenseError);
        }

        private static void RegisterCustomQuestions()
        {
            foreach (var kvp in m_CustomQuestionExtensions)
            {
                var availableGlobalSettings = kvp.Value.GetAvailableGlobalSettings();
                if (availableGlobalSettings?.Count > 0)
                {
                    var identity = kvp.Value.GlobalSettingIdentity;
                    ConnectorSettingsTypeController.RegisterConnectorSettingsType(identity.Id, identity.Name, identity.ModuleId);
                    foreach (var global in availableGlobalSettings)
                    {
                        ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(global.Id, identity.Id, global.Name, global.ObfuscateDisplay, global.SortOrder, global.DefaultValue, global.Encrypt);
                    }
                }

                // As for escalations, the question type with its two icons, inputs and outputs is
                // published only when the identity Name differs from the Id's text form.
                CQ.ExtensionIdentity ident = kvp.Value.ExtensionIdentity;
                if (ident.Id.ToString() != ident.Name)
                {
                    CustomQuestionController.RegisterType(ident.Id, ident.Name, kvp.Value.Icon16x16Png, kvp.Value.Icon48x48Png, ident.ModuleId);

                    var inputs = kvp.Value.GetAvailableInputs();
                    if (inputs?.Count > 0)
                    {
                        foreach (var input in inputs)
                        {
                            // Inputs are registered flat with their IsKeyValue flag. Custom
                            // questions have no child-input recursion.
                            CustomQuestionController.RegisterCustomQuestionInput(ident.Id, input.Id, input.Name, input.InstanceLimit, input.Required, input.IsKeyValue);
                        }
                    }

                    var outputs = kvp.Value.GetAvailableOutputs();
                    if (outputs?.Count > 0)
                    {
                        foreach (var output in outputs)
                        {
                            // Outputs are registered one per entry, with their OutputType, under
                            // the same question type Id.
                            CustomQuestionController.RegisterCustomQuestionOutput(ident.Id, output.Id, output.Name, output.OutputType);
                        }
                    }
                }
            }
        }

        public static void ClearCustomQuestions()
        {
            m_CustomQuestionExtensions.Clear();
        }

        #endregion CustomQuestions
        #region Datasource extensions
        /// <summary>
        /// Datasources are keyed by ExtensionIdentity.Name, not Id, using the default string
        /// comparer. GetDatasource lookups are therefore case-sensitive, and two datasources with
        /// the same name make LoadExtensions throw.
        /// </summary>
        private static Dictionary<string, DatasourceConnector> m_DatasourceExtensions = new Dictionary<string, DatasourceConnector>();

        /// <summary>
        /// Same pattern as GetCustomQuestion, but the failure is ExtensionNotInstalledException. It
        /// carries the requested name and whether the only problem was a missing license.
        /// </summary>
        public static DatasourceConnector GetDatasource(string name, Guid businessUnitGuid)
        {
            var licenseError = false;
            if (m_DatasourceExtensions.TryGetValue(name, out var datasourceExtension))
            {
                if (datasourceExtension.IsLicensed(businessUnitGuid))
                {
                    return datasourceExtension;
                }
                licenseError = true;
            }
            throw new ExtensionNotInstalledException(name, licenseError);
        }

        /// <summary>
        /// Returns the registry dictionary itself, not a copy, so any change a caller makes to it
        /// changes the loaded datasources.
        /// </summary>
        public static Dictionary<string, DatasourceConnector> GetDatasources()
        {
            return m_DatasourceExtensions;
        }

        /// <summary>
        /// Datasources publish global settings only. No routing or question type is registered for
        /// them.
        /// </summary>
        private static void RegisterDatasources()
        {
            foreach (var kvp in m_DatasourceExtensions)
            {
                var availableGlobalSettings = kvp.Value.GetAvailableGlobalSettings();
                if (availableGlobalSettings?.Count > 0)
                {
                    var identity = kvp.Value.GlobalSettingIdentity;
                    ConnectorSettingsTypeController.RegisterConnectorSettingsType(identity.Id, identity.Name, identity.ModuleId);
                    foreach (var global in availableGlobalSettings)
                    {
                        ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(global.Id, identity.Id, global.Name, global.ObfuscateDisplay, global.SortOrder, global.DefaultValue, global.Encrypt);
                    }
                }
            }
        }

        public static void ClearDatasources()
        {
            m_DatasourceExtensions.Clear();
        }
        #endregion Datasource extensions
        #region All Extensions
        /// <summary>
        /// Reads every child of the Extensions configuration section and files one new instance of
        /// each named type into the registry of the first base type it matches. Calling it twice
        /// without ClearExtensions adds the same keys again: the dictionary Add calls then throw,
        /// while state extensions are simply duplicated.
        /// </summary>
        public static void LoadExtensions()
        {
            // Each child of the section holds a type name in its Value; the child keys are not
            // used.
            var extensions = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetSection("Extensions").GetChildren();
            foreach (var extension in extensions)
            {
                // Type.GetType is called with throwOnError and ignoreCase set, so a name that
                // cannot be resolved throws instead of returning null, and its casing need not
                // match.
                var typeName = Type.GetType(extension.Value, true, true);
                // Activator.CreateInstance needs a public parameterless constructor on the
                // configured type.
                var newType = Activator.CreateInstance(typeName);
                // The type checks run in this fixed order and only the first match is used, so an
                // instance that would pass more than one check lands in a single registry.
                if (newType is DatasourceConnector ds)
                {
                    DatasourceConnector newDatasource = ds;
                    m_DatasourceExtensions.Add(newDatasource.ExtensionIdentity.Name, newDatasource);
                }
                else if (newType is AI.ActionConnector act)
                {
                    m_ActionExtensions.Add(act.ExtensionIdentity.Id, act);
                }
                else if (newType is CQ.CustomQuestionExtension cq)
                {
                    m_CustomQuestionExtensions.Add(cq.ExtensionIdentity.Id, cq);
                }
                else if (newType is E.EscalationExtension esc)
                {
                    m_EscalationExtensions.Add(esc.ExtensionIdentity.Id, esc);
                }
                else if (newType is S.StateExtension state)
                {
                    m_StateExtensions.Add(state);
                }
                else if (newType is ID.IdentityExtension identity)
                {
                    m_IdentityExtensions.Add(identity.ExtensionIdentity.Id, identity);
                }
                else
                {
                    // Any other type stops loading with an exception. Extensions from earlier
                    // configuration entries stay registered and later entries are not loaded.
                    throw new Exception("Unable to identify type of Extension. If the Extension is a pre-version 10 Provider, it will need to be registered as a Legacy Provider");
                }
            }
        }

        /// <summary>
        /// Publishes whatever the registries hold, so it has an effect only after LoadExtensions or
        /// RegisterIdentityExtension has filled them. Kinds are processed in this fixed order. An
        /// exception from one kind, such as a bad enum input in RegisterActionInputs, stops the
        /// kinds that follow.
        /// </summary>
        public static void RegisterExtensions()
        {
            RegisterActions();
            RegisterCustomQuestions();
            RegisterDatasources();
            RegisterEscalations();
            RegisterIdentities();
            RegisterStates();
        }

        /// <summary>
        /// Empties all six registries. Registrations already sent to the controllers are not
        /// touched here.
        /// </summary>
        public static void ClearExtensions()
        {
            ClearActions();
            ClearCustomQuestions();
            ClearDatasources();
            ClearEscalations();
            ClearIdentities();
            ClearStates();
        }

        /// <summary>
        /// Finds the display name of the loaded extension with the given ModuleId and returns the
        /// first hit. It searches actions, then datasources, custom questions, states and
        /// escalations, comparing with ordinal string equality. Identity extensions are not
        /// searched, and no match gives an empty string rather than null.
        /// </summary>
        public static string NameByModuleId(string moduleId)
        {
            foreach (KeyValuePair<Guid, AI.ActionConnector> kvp in m_ActionExtensions)
            {
                if (kvp.Value.ExtensionIdentity.ModuleId == moduleId)
                {
                    return kvp.Value.ExtensionIdentity.Name;
                }
            }

            foreach (KeyValuePair<string, DatasourceConnector> kvp in m_DatasourceExtensions)
            {
                if (kvp.Value.ExtensionIdentity.ModuleId == moduleId)
                {
                    return kvp.Value.ExtensionIdentity.Name;
                }
            }

            foreach (KeyValuePair<Guid, CQ.CustomQuestionExtension> kvp in m_CustomQuestionExtensions)
            {
                if (kvp.Value.ExtensionIdentity.ModuleId == moduleId)
                {
                    return kvp.Value.ExtensionIdentity.Name;
                }
            }

            foreach (S.StateExtension s in m_StateExtensions)
            {
                if (s.ExtensionIdentity.ModuleId == moduleId)
                {
                    return s.ExtensionIdentity.Name;
                }
            }

            foreach (KeyValuePair<Guid, E.EscalationExtension> kvp in m_EscalationExtensions)
            {
                if (kvp.Value.ExtensionIdentity.ModuleId == moduleId)
                {
                    return kvp.Value.ExtensionIdentity.Name;
                }
            }

            return "";
        }
        #endregion
        #region Action extensions
        /// <summary>
        /// Action connectors keyed by ExtensionIdentity.Id, which is matched against the
        /// RoutingTypeId on an action model's type.
        /// </summary>
        private static Dictionary<Guid, AI.ActionConnector> m_ActionExtensions = new Dictionary<Guid, AI.ActionConnector>();

        /// <summary>
        /// Plain lookup with no license check; unknown Ids give null.
        /// </summary>
        public static AI.ActionConnector GetAction(Guid actionId)
        {
            if (m_ActionExtensions.TryGetValue(actionId, out var action))
            {
                return action;
            }
            return null;
        }

        /// <summary>
        /// For each action, global settings come first. Then, when the Name differs from the Id's
        /// text form, the action is registered as a routing type of kind Action with its run and UI
        /// support flags and UsesDocuments as an int, followed by nested inputs, outputs and
        /// available documents.
        /// </summary>
        private static void RegisterActions()
        {
            foreach (var kvp in m_ActionExtensions)
            {
                var availableGlobalSettings = kvp.Value.GetAvailableGlobalSettings();
                if (availableGlobalSettings?.Count > 0)
                {
                    var identity = kvp.Value.GlobalSettingIdentity;
                    ConnectorSettingsTypeController.RegisterConnectorSettingsType(identity.Id, identity.Name, identity.ModuleId);
                    foreach (var global in availableGlobalSettings)
                    {
                        ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(global.Id, identity.Id, global.Name, global.ObfuscateDisplay, global.SortOrder, global.DefaultValue, global.Encrypt);
                    }
                }

                AI.ExtensionIdentity ident = kvp.Value.ExtensionIdentity;
                if (ident.Id.ToString() != ident.Name)
                {
                    RoutingTypeController.RegisterType(ident.Id, ident.Name, ProviderType.Action, false, kvp.Value.SupportsRun(), kvp.Value.SupportsUI(), false, ident.ModuleId, (int)ident.UsesDocuments);

                    var inputs = kvp.Value.GetAvailableInputs();
                    if (inputs?.Count > 0)
                    {
                        // Top-level inputs get Guid.Empty as their parent Id, and
                        // RegisterActionInputs passes each input's own Id down to its children.
                        RegisterActionInputs(ident.Name, ident.Id, Guid.Empty, inputs);
                    }

                    var outputs = kvp.Value.GetAvailableOutputs();
                    if (outputs?.Count > 0)
                    {
                        foreach (var output in outputs)
                        {
                            ActionOutputController.RegisterActionOutput(ident.Id, output.Id, output.Name);
                        }
                    }

                    // Each available document is registered under the action's Id with its
                    // template name and format.
                    var docs = kvp.Value.GetAvailableDocuments();
                    if (docs?.Count > 0)
                    {
                        foreach (var doc in docs)
                        {
                            ActionAvailableDocumentController.RegisterActionDocument(ident.Id, doc.Id, doc.TemplateName, doc.Format);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Registers an action's inputs depth first, to any depth: each input is stored with its
        /// parent Id, then its ChildInputs are registered with that input's Id as parent. Enum
        /// inputs are validated before registration; a bad one throws and leaves inputs already
        /// registered in place.
        /// </summary>
        private static void RegisterActionInputs(string actionName, Guid actionId, Guid parentInputId, List<Extension.Action.AvailableInput> inputs)
        {
            foreach (var input in inputs)
            {
                string[] enumValues = null;
                // Only Enum inputs carry enum values. For every other value type, enumValues stays
                // null when passed to the controller.
                if (input.ValueType == Extension.Action.ValueTypes.Enum)
                {
                    enumValues = input.EnumValues;
                    if (enumValues != null && enumValues.Length > 0)
                    {
                        for (int x = 0; x < enumValues.Length; x++)
                        {
                            // The pipe character is rejected in enum values. For example, values {
                            // "Yes", "A|B" } throw FormatException naming the action, the input
                            // and the value "A|B".
                            if (enumValues[x].IndexOf('|') > -1)
                            {
                                throw new FormatException(actionName + " - " + input.Name + " enum value \"" + enumValues[x] + "\" contains invalid character \"|\"");
                            }
                        }
                    }
                    else
                    {
                        // An Enum input whose EnumValues is null or empty throws
                        // ArgumentNullException with parameter name "EnumValues", including the
                        // case where the array exists but is empty.
                        throw new ArgumentNullException("EnumValues", actionName + " - " + input.Name + " does not contain any enum values");
                    }
                }
                // Registration happens after validation, so an invalid enum input is never stored,
                // though its earlier siblings already are.
                RoutingElementTypeController.RegisterTypeAttribute(actionId, parentInputId, input.Id, input.Name, input.InstanceLimit, input.Required, input.AllowTranslation, input.IsKeyValue, (int)input.ValueType, enumValues);
                if (input.ChildInputs?.Count > 0)
                {
                    RegisterActionInputs(actionName, actionId, input.Id, input.ChildInputs);
                }
            }
        }

        /// <summary>
        /// Public entry point for running an action at generation time. It throws when the
        /// connector is not loaded, or when it is not licensed, after first adding an
        /// ActionFailedMessage to the wizard. It returns without doing anything for connectors that
        /// do not support running, for merge-source actions when the wizard is not merging to a
        /// single document, and for actions whose RunActionWhen test fails.
        /// </summary>
        public async static Task RunActionAsync(Guid actionId, ActionProperties properties)
        {
            var provider = GetAction(actionId);
            if (provider == null)
            {
                throw new NullReferenceException("Action connector has not been loaded, check the config file");
            }

            if (!provider.IsLicensed(properties.Context.BusinessUnitGuid))
            {
                properties.Context.Wizard.AddMessage(new ActionFailedMessage(properties.Action.ActionModel.Name, "No Connector License Present", properties.Action.ActionModel.Name));
                throw new Exception("No Connector License Present - " + properties.Action.ActionModel.Name);
            }

            if (provider.SupportsRun())
            {
                // A merge-source action runs here only when MergeToSingleDoc is set. Otherwise the
                // whole action is skipped, including its rows and child actions.
                if (!properties.Action.IsAMergeSourceAction(properties.Context.Wizard) || properties.Context.Wizard.MergeToSingleDoc)
                {
                    if (CheckRunActionWhen(properties, properties.Action.ActionModel.RunActionWhen))
                    {
                        // A repeated action needs both the IsRepeated flag and a non-empty
                        // RepeaterGuid; if either is missing, the action runs once with row index
                        // 0. When both are set but Repeater is null, nothing runs at all.
                        if (properties.Action.ActionModel.IsRepeated && properties.Action.ActionModel.RepeaterGuid != Guid.Empty)
                        {
                            if (properties.Action.Repeater != null)
                            {
                                // An inactive repeater skips the action and its child actions
                                // entirely.
                                if (!properties.Action.Repeater.IsActive)
                                {
                                    return;
                                }
                                else if (properties.Action.Repeater is DatasourceQuestion)
                                {
                                    // A datasource repeater drives the loop itself and supplies
                                    // each row's index to the core run. Child actions are not run
                                    // per row on this path.
                                    await properties.Action.Repeater.RepeatSourceForEachAsync(async (actionIndex) =>
                                    {
                                        await RunActionAsync(provider, properties, actionIndex);
                                    });
                                }
                                else
                                {
                                    // Other repeaters are expected to be a Section or a Page; any
                                    // other type makes the Page cast throw InvalidCastException.
                                    RepeatRows rows;
                                    if (properties.Action.Repeater is Section sec)
                                    {
                                        rows = sec.Rows;
                                    }
                                    else
                                    {
                                        rows = ((Page)properties.Action.Repeater).Rows;
                                    }

                                    // The counter starts at -1 and is incremented before each row,
                                    // so the first row runs with index 0, the second with 1, and
                                    // so on.
                                    var index = -1;
                                    RepeatRow parentRow = rows.ParentState;
                                    // ForEachActionAsync is used when the parent row of these rows
                                    // sits in the same row collection as the parent action's
                                    // current row. Otherwise ForEachPathPartialActionAsync walks
                                    // the rows starting from the AssociatedQANode's ObjectId.
                                    // Either way, each row goes through RunEachActionRowAsync with
                                    // the running index.
                                    if (parentRow != null && properties.Action.ParentAction != null && properties.Action.ParentAction.Repeater != null && parentRow.RepeatRows == properties.Action.ParentAction.CurrentRow.RepeatRows)
                                    {
                                        await rows.ForEachActionAsync(async (row) =>
                                        {
                                            index++;
                                            await RunEachActionRowAsync(properties, provider, index, row);
                                        });
                                    }
                                    else
                                    {
                                        await rows.ForEachPathPartialActionAsync(null, rows.AssociatedQANode.ObjectId, async (row) =>
                                        {
                                            index++;
                                            await RunEachActionRowAsync(properties, provider, index, row);
                                        });
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Non-repeated actions run once with index 0; child actions are not
                            // visited on this path.
                            await RunActionAsync(provider, properties, 0);
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Turns a RunActionWhen or ShowActionWhen setting into yes or no for the current wizard
        /// state. Any value not listed in the switch gives false, so the action is neither run nor
        /// shown.
        /// </summary>
        private static bool CheckRunActionWhen(ActionProperties properties, RunActionWhen runActionWhen)
        {
            switch (runActionWhen)
            {
                case RunActionWhen.OnDocGenSuccess:
                    // OnDocGenSuccess and OnDocGenFail depend on messages already in the wizard, so
                    // the result depends on which actions ran before.
                    return !properties.Context.Wizard.HasSevereError();
                case RunActionWhen.Always:
                    return true;
                case RunActionWhen.OnDocGenFail:
                    return properties.Context.Wizard.HasSevereError();
                case RunActionWhen.Never:
                    return false;

            }

            return false;
        }

        /// <summary>
        /// Runs one repeater row. The row is attached to the action for the core run. Then, if the
        /// action's conditions still hold, each child action is started through the public
        /// RunActionAsync with fresh properties.
        /// </summary>
        private static async Task RunEachActionRowAsync(ActionProperties properties, AI.ActionConnector provider, int index, RepeatRow row)
        {
            //send through the current row of this action
            properties.Action.CurrentRow = row;
            properties.Action.CurrentRowHasBeenSet = true;
            await RunActionAsync(provider, properties, index);
            // The flag is cleared after the run while CurrentRow keeps pointing at this row. Child
            // actions resolved below still read the parent action's CurrentRow in their own
            // parent-row test.
            properties.Action.CurrentRowHasBeenSet = false;


            //can the action be recurring && this rows children?
            if (properties.Action.Conditions.CheckCondition(false))
            {
                foreach (QA.Action action in properties.Action.Children)
                {
                    // Each child gets new properties that share the same wizard, job, documents
                    // and project link. By now the parent's Documents have been put back to the
                    // full list, so the child also sees documents the parent just generated.
                    ActionProperties props = new ActionProperties(properties.Context.BusinessUnitGuid, properties.Context.UserGuid, properties.Context.JobGuid, properties.Documents, properties.Context.Wizard, properties.Context.ProjectLinkObject);
                    props.Action = action;
                    // The child's repeater is looked up fresh from its own RepeaterGuid and
                    // ParentActionLayoutRepeatParent before it runs.
                    props.Action.Repeater = properties.Context.Wizard.FindRepeater(action.ActionModel.RepeaterGuid, action.ParentActionLayoutRepeatParent);
                    props.Context.CurrentTransition = properties.Context.CurrentTransition;
                    // Because this goes through the public entry point, the child's license,
                    // merge, RunActionWhen and repeat checks all run again, and a repeated child
                    // walks its own rows.
                    await RunActionAsync(action.ActionModel.Type.RoutingTypeId, props);
                }
            }
        }

        /// <summary>
        /// Runs one action for one row index. If no provider is passed, it is looked up by the
        /// action type's RoutingTypeId. Exceptions raised inside the try block, including those
        /// from retries, are caught, traced and turned into an ActionFailedMessage, so callers do
        /// not see provider failures.
        /// </summary>
        public async static Task RunActionAsync(AI.ActionConnector provider, ActionProperties properties, int actionIndex)
        {
            // CurrentRowIndex is set even when the conditions below fail, so after a skipped row
            // it still holds that row's index.
            properties.Action.CurrentRowIndex = actionIndex;
            if (provider == null)
            {
                provider = GetAction(properties.Action.ActionModel.Type.RoutingTypeId);
            }

            if (provider.SupportsRun())
            {
                if (properties.Action.Conditions.CheckCondition(false))
                {
                    // The action is marked active only when its conditions pass for this row. When
                    // they fail, nothing below runs and neither inputs nor documents change.
                    properties.Action.IsActive = true;
                    // Inputs are resolved against CurrentRow and the wizard state before the
                    // provider sees them.
                    UpdateActionInputs(properties);
                    string originalName = properties.Action.ActionModel.Name;

                    DocumentCollection fullDocList = properties.Documents;
                    // Documents is narrowed for the provider while fullDocList keeps the complete
                    // collection. New documents go into fullDocList, which is put back after the
                    // run, so later actions see both old and new documents.
                    properties.Documents = StripNonSpecifiedDocuments(properties, actionIndex);

                    try
                    {
                        string rowName = originalName;
                        var startTime = DateTime.UtcNow;

                        var attempt = 0;

                        if (properties.Action.ActionModel.IsRepeated)
                        {
                            // Repeated actions get a 1-based row suffix: index 2 on an action
                            // named "Letter" gives "Letter - Row 3". The name is changed on the
                            // shared model and restored in finally.
                            rowName += " - Row " + (actionIndex + 1);
                            properties.Action.ActionModel.Name = rowName;
                        }

                        Trace.TraceInformation("Start Action Run - " + provider.ExtensionIdentity.Name ?? "");
                        // The result replaces any earlier result on the action and decides whether
                        // retries follow.
                        properties.Action.Result = await provider.RunAsync(properties);
                        // Messages the provider collected during the run are moved into the wizard
                        // now, downgraded when a retry will follow.
                        CommitActionRunMessages(properties, attempt);
                        // Generated documents are stored and appended to fullDocList, not to the
                        // narrowed list the provider received.
                        await CommitActionRunDocumentsAsync(properties.Context.JobGuid, properties.Context.Wizard, properties.Action.Result, fullDocList, properties.Action.ActionModel.RepeaterGuid, actionIndex);
                        Trace.TraceInformation("End Action Run");

                        // A retry needs all three: a Fail result, the provider allowing a retry,
                        // and the model having retries configured.
                        if (properties.Action.Result.Result == QW.ActionResultType.Fail && properties.Action.Result.AllowRetry && properties.Action.ActionModel.HasRetries)
                        {
                            try
                            {
                                // attempt counts retries, not runs. With Retries set to 2 the
                                // provider runs at most three times, as attempts 0, 1 and 2. The
                                // loop stops early once a result is not Fail or AllowRetry turns
                                // false.
                                while (properties.Action.Result.Result == QW.ActionResultType.Fail && properties.Action.Result.AllowRetry && attempt < properties.Action.ActionModel.Retries)
                                {
                                    attempt++;
                                    Trace.TraceInformation("Start Action Retry Attempt " + attempt + " - " + provider.ExtensionIdentity.Name);
                                    // The wait is RetryWait seconds converted to milliseconds (5
                                    // becomes 5000), and it blocks the current thread before each
                                    // retry.
                                    System.Threading.Thread.Sleep(properties.Action.ActionModel.RetryWait * 1000);
                                    // During a retry the model name shows the attempt, as in
                                    // "Letter - Row 3 - Retry Attempt 1", and goes back to the row
                                    // name before messages are committed.
                                    properties.Action.ActionModel.Name = rowName + " - Retry Attempt " + attempt;
                                    properties.Action.Result = await provider.RunAsync(properties);
                                    properties.Action.ActionModel.Name = rowName;
                                    CommitActionRunMessages(properties, attempt);
                                    await CommitActionRunDocumentsAsync(properties.Context.JobGuid, properties.Context.Wizard, properties.Action.Result, fullDocList, properties.Action.ActionModel.RepeaterGuid, actionIndex);
                                    Trace.TraceInformation("End Action Retry Attempt");
                                }
                            }
                            catch (Exception ex)
                            {
                                // A retry that throws still commits the messages collected so far.
                                // The exception then goes on to the outer catch, which records it
                                // as an ActionFailedMessage.
                                CommitActionRunMessages(properties, attempt);
                                throw (ex);
                            }
                        }

                        // The elapsed time is measured from before the first run, so it includes
                        // all retries and their waits. A log row is written under a transactional
                        // license or when the global log-actions option is on, and is not written
                        // when the run threw.
                        if (LicenseController.HasTransactionalLicense(properties.Context.BusinessUnitGuid) || GlobalOptionsController.GetLogActions(false))
                            TransactionLogController.InsertActionLog(provider.ExtensionIdentity.Id, properties.Context.Wizard.ProjectLog, properties.Context.UserGuid, (DateTime.UtcNow - startTime).TotalMilliseconds, (int)properties.Action.Result.Result, properties.Context.BusinessUnitGuid);

                    }
                    catch (Exception ex)
                    {
                        // Exceptions from the provider or from committing documents end here. They
                        // are traced, reported to the wizard under the action's current name, and
                        // not rethrown.
                        Trace.TraceError("Action Run Error - " + ex.ToString());
                        properties.Context.Wizard.AddMessage(new ActionFailedMessage(properties.Action.ActionModel.Name, ex.Message, properties.Action.ActionModel.Name));
                    }
                    finally
                    {
                        // The model name is restored even after a failure, because the same model
                        // is used by later rows and runs of this action.
                        properties.Action.ActionModel.Name = originalName;
                    }

                    properties.Documents = fullDocList;

                    // FinishProcessing runs after every run whose conditions passed, whether that
                    // run succeeded or failed.
                    properties.Action.FinishProcessing();
                }
            }
        }

        /// <summary>
        /// Public entry point for writing an action's custom HTML. It follows the run path with
        /// three differences: it tests SupportsUI and ShowActionWhen instead of SupportsRun and
        /// RunActionWhen, it has no merge-source check, and it runs synchronously. Missing or
        /// unlicensed connectors throw the same way.
        /// </summary>
        public static void ActionWriteHtml(Guid actionId, ActionProperties properties, TextWriter writer)
        {
            var provider = GetAction(actionId);
            if (provider == null)
            {
                throw new NullReferenceException("Action provider has not been loaded, check the config file for the action section");
            }

            if (!provider.IsLicensed(properties.Context.BusinessUnitGuid))
            {
                properties.Context.Wizard.AddMessage(new ActionFailedMessage(properties.Action.ActionModel.Name, "No Connector License Present", properties.Action.ActionModel.Name));
                throw new Exception("No Connector License Present - " + properties.Action.ActionModel.Name);
            }

            if (provider.SupportsUI())
            {
                if (CheckRunActionWhen(properties, properties.Action.ActionModel.ShowActionWhen))
                {
                    if (properties.Action.ActionModel.IsRepeated && properties.Action.ActionModel.RepeaterGuid != Guid.Empty)
                    {
                        if (properties.Action.Repeater != null)
                        {
                            if (!properties.Action.Repeater.IsActive)
                            {
                                return;
                            }
                            else if (properties.Action.Repeater is DatasourceQuestion)
                            {
                                // A datasource repeater calls the private writer once per row
                                // index; child actions are not visited on this path.
                                properties.Action.Repeater.RepeatSourceForEach((actionIndex) =>
                                {
                                    ActionWriteHtml(provider, properties, actionIndex, writer);
                                });
                            }
                            else
                            {
                                RepeatRows rows;
                                if (properties.Action.Repeater is Section sec)
                                {
                                    rows = sec.Rows;
                                }
                                else
                                {
                                    rows = ((Page)properties.Action.Repeater).Rows;
                                }

                                var index = -1;
                                RepeatRow parentRow = rows.ParentState;
                                if (parentRow != null && properties.Action.ParentAction != null && properties.Action.ParentAction.Repeater != null && parentRow.RepeatRows == properties.Action.ParentAction.CurrentRow.RepeatRows)
                                {
                                    // Rows are walked with the synchronous row methods, using the
                                    // same parent-row test as the run path.
                                    rows.ForEachAction((row) =>
                                    {
                                        index++;
                                        RunEachActionUIRow(properties, provider, index, row, writer);
                                    });
                                }
                                else
                                {
                                    rows.ForEachPathPartialAction(null, rows.AssociatedQANode.ObjectId, (row) =>
                                    {
                                        index++;
                                        RunEachActionUIRow(properties, provider, index, row, writer);
                                    });
                                }
                            }
                        }
                    }
                    else
                    {
                        ActionWriteHtml(provider, properties, 0, writer);
                    }
                }
            }
        }

        /// <summary>
        /// UI version of RunEachActionRowAsync. It attaches the row for the write, clears the flag
        /// afterwards, and sends each child action through the public ActionWriteHtml when the
        /// conditions pass.
        /// </summary>
        private static void RunEachActionUIRow(ActionProperties properties, AI.ActionConnector provider, int index, RepeatRow row, TextWriter writer)
        {
            properties.Action.CurrentRow = row;
            properties.Action.CurrentRowHasBeenSet = true;
            ActionWriteHtml(provider, properties, index, writer);
            properties.Action.CurrentRowHasBeenSet = false;

            if (properties.Action.Conditions.CheckCondition(false))
            {
                foreach (QA.Action action in properties.Action.Children)
                {
                    ActionProperties props = new ActionProperties(properties.Context.BusinessUnitGuid, properties.Context.UserGuid, properties.Context.JobGuid, properties.Documents, properties.Context.Wizard, properties.Context.ProjectLinkObject);
                    props.Action = action;
                    props.Action.Repeater = properties.Context.Wizard.FindRepeater(action.ActionModel.RepeaterGuid, action.ParentActionLayoutRepeatParent);
                    props.Context.CurrentTransition = properties.Context.CurrentTransition;
                    ActionWriteHtml(action.ActionModel.Type.RoutingTypeId, props, writer);
                }
            }
        }

        /// <summary>
        /// Writes one row's HTML to the shared writer when the action's conditions pass. Inputs are
        /// resolved and documents narrowed as for a run, but there are no retries, document commits
        /// or log rows, and IsActive is not set. Exceptions become ActionFailedMessages instead of
        /// reaching the caller.
        /// </summary>
        private static void ActionWriteHtml(AI.ActionConnector provider, ActionProperties properties, int actionIndex, TextWriter writer)
        {
            properties.Action.CurrentRowIndex = actionIndex;
            try
            {
                if (properties.Action.Conditions.CheckCondition(false))
                {
                    UpdateActionInputs(properties);
                    DocumentCollection fullDocs = properties.Documents;
                    properties.Documents = StripNonSpecifiedDocuments(properties, actionIndex);
                    Trace.TraceInformation("Start Action CustomUI - " + provider.ExtensionIdentity.Name ?? "");
                    provider.WriteHtml(properties, writer);
                    // Messages the provider collected are moved into the wizard unchanged; UI
                    // messages are never downgraded.
                    CommitActionUIMessages(properties);
                    Trace.TraceInformation("End Action CustomUI");
                    properties.Documents = fullDocs;
                }
            }
            catch (Exception ex)
            {
                Trace.TraceError("Action CustomUI Error - " + ex.ToString());
                properties.Context.Wizard.AddMessage(new ActionFailedMessage(properties.Action.ActionModel.Name, ex.Message, properties.Action.ActionModel.Name));
            }
        }

        /// <summary>
        /// Moves collected messages into the wizard and empties the group. When the wizard is null,
        /// the messages stay in the group.
        /// </summary>
        private static void CommitActionUIMessages(ActionProperties properties)
        {
            if (properties.Context.Wizard != null && properties.ActionFailedMessageGroup.Count > 0)
            {
                foreach (ActionFailedMessage message in properties.ActionFailedMessageGroup)
                {
                    properties.Context.Wizard.AddMessage(message);
                }
                properties.ActionFailedMessageGroup.Clear();
            }
        }

        /// <summary>
        /// Run-time version of the message commit, called after the first run and after each retry
        /// with the attempt number.
        /// </summary>
        private static void CommitActionRunMessages(ActionProperties properties, int attemptNumber)
        {
            if (properties.Context.Wizard != null && properties.ActionFailedMessageGroup.Count > 0)
            {
                // A failure that will still be retried is downgraded (Error becomes AttemptError,
                // Warning AttemptWarning, Info AttemptInfo), so HasSevereError stays false until the last
                // attempt. This uses the same condition as the retry loop, so the final attempt
                // keeps its original severity.
                bool showWarnings = properties.Action.Result.Result == QW.ActionResultType.Fail && properties.Action.ActionModel.HasRetries && properties.Action.Result.AllowRetry && attemptNumber < properties.Action.ActionModel.Retries;
                // Example with Retries set to 2 and a retryable Fail: after attempts 0 and 1,
                // errors are stored as AttemptError. After attempt 2 the test attemptNumber <
                // Retries fails, so they stay Error. Other severities pass through unchanged.
                foreach (ActionFailedMessage message in properties.ActionFailedMessageGroup)
                {
                    if (showWarnings)
                    {
                        switch (message.Severity)
                        {
                            case MessageLevel.Error:
                                message.Severity = MessageLevel.AttemptError;
                                break;
                            case MessageLevel.Warning:
                                message.Severity = MessageLevel.AttemptWarning;
                                break;
                            case MessageLevel.Info:
                                message.Severity = MessageLevel.AttemptInfo;
                                break;
                        }
                    }
                    properties.Context.Wizard.AddMessage(message);
                }
                properties.ActionFailedMessageGroup.Clear();
            }
        }

        /// <summary>
        /// Stores each document a provider returned and appends it to the job's full document list
        /// so later actions can pick it up. When the action has a repeater Guid, the document is
        /// tagged with that repeater and the row index. DocIsGoodForRepeatRow later uses this tag
        /// to keep the document to its row.
        /// </summary>
        private static async Task CommitActionRunDocumentsAsync(Guid jobId, QA.WizardSession wizard, QA.ActionResult result, DocumentCollection fullDocList, Guid repeaterGuid, int rowIndex)
        {
            foreach (QA.ActionDocument actionDoc in result.Documents)
            {
                Dictionary<Guid, int> indicies = null;
                // The indices map the repeater Guid to the row index, such as repeater to 2 for
                // the third row. Without a repeater they stay null, and JsonConvert stores the
                // text "null".
                if (repeaterGuid != Guid.Empty)
                {
                    indicies = new Dictionary<Guid, int>();
                    indicies.Add(repeaterGuid, rowIndex);
                }

                var genDoc = new Cybevex.Model.Document()
                {
                    DocumentId = actionDoc.DocumentId,
                    Extension = actionDoc.Extension,
                    DisplayName = actionDoc.DisplayName,
                    ProjectDocumentGuid = actionDoc.ActionDocumentGuid,
                    DateCreatedUtc = DateTime.UtcNow,
                    JobId = jobId,
                    ProjectName = wizard.WizardModel.Name,
                    UserGuid = wizard.UserGuid,
                    ActionOnly = false,
                    RepeatIndices = indicies,
                    Downloadable = true
                };
                // The stored row carries the document content from the action result and is marked
                // downloadable and not action-only.
                await DocumentController.InsertAsync(
                    genDoc.DocumentId,
                    genDoc.Extension,
                    genDoc.JobId,
                    genDoc.UserGuid,
                    genDoc.DisplayName,
                    genDoc.DateCreatedUtc,
                    actionDoc.Document,
                    genDoc.ProjectDocumentGuid,
                    genDoc.ActionOnly,
                    JsonConvert.SerializeObject(indicies),
                    false,
                    genDoc.Downloadable);
                fullDocList.Add(genDoc);
                // The content stream is disposed only after it has been stored.
                actionDoc.Document.Dispose();
            }
        }

        /// <summary>
        /// Resolves an action's input values. For a repeated action on a datasource repeater, the
        /// repeater is temporarily flagged as a document repeat source and set as the wizard's
        /// RepeatSource while inputs resolve. The previous flag value and RepeatSource are put back
        /// afterwards.
        /// </summary>
        private static void UpdateActionInputs(ActionProperties properties)
        {
            var repeatRowEnabled = false;
            IRepeatSource originalRespeatSource = null;
            if (properties.Action.ActionModel.IsRepeated && properties.Action.Repeater != null && properties.Action.Repeater is DatasourceQuestion dq)
            {
                repeatRowEnabled = dq.DatasourceQuestionModel.IsDocumentRepeatSource;
                originalRespeatSource = properties.Context.Wizard.RepeatSource;

                dq.DatasourceQuestionModel.IsDocumentRepeatSource = true;
                properties.Context.Wizard.RepeatSource = properties.Action.Repeater;
            }

            UpdateActionInputs(properties, properties.Action.ActionInputs);

            if (properties.Action.ActionModel.IsRepeated && properties.Action.Repeater != null && properties.Action.Repeater is DatasourceQuestion)
            {
                ((DatasourceQuestion)properties.Action.Repeater).DatasourceQuestionModel.IsDocumentRepeatSource = repeatRowEnabled;
                properties.Context.Wizard.RepeatSource = originalRespeatSource;
            }
        }

        /// <summary>
        /// Evaluates each input and then its child inputs recursively. Every item must be a
        /// QW.ActionInput or the cast throws. A failing input adds a message to the action's
        /// properties and resolution moves on, leaving that input's OutputValue as it was.
        /// </summary>
        private static void UpdateActionInputs(ActionProperties properties, RoutingOptionCollection inputs)
        {
            foreach (RoutingOption input in inputs)
            {
                QW.ActionInput val = (QW.ActionInput)input;
                try
                {
                    // The next task list state Guid is passed only when the wizard model has a
                    // workflow; otherwise null is passed.
                    input.OutputValue = AnswerExpressionBuilder.RoutingOptionValueAsString(val, properties.Context.Wizard, properties.Action.CurrentRow, properties.Context.CurrentTransition, properties.Context.ProjectLinkObject, string.Empty, string.Empty, string.Empty, string.Empty, properties.Action, properties.Context.Wizard.TemporaryUserSave.AccessCode, (properties.Context.Wizard.WizardModel.Workflow.HasWorkflow) ? properties.Context.Wizard.Workflow.NextTaskListStateGuid : (Guid?)null);
                }
                catch (Exception ex)
                {
                    properties.AddMessage(properties.Action.ActionModel.Name + " Failure: Problem loading inputs - " + ex.Message);
                }
                // Child inputs are resolved even when their parent input failed.
                if (val.ChildInputs?.Count > 0)
                {
                    UpdateActionInputs(properties, val.ChildInputs);
                }
            }
        }

        /// <summary>
        /// Chooses which documents the provider receives for this row. With custom documents, the
        /// result follows the order of CustomDocuments and, within that, the order of the full
        /// list. Without them, every document that is not action-only is passed. Both paths also
        /// drop documents tagged for a different row of this action's repeater.
        /// </summary>
        private static DocumentCollection StripNonSpecifiedDocuments(ActionProperties properties, int actionIndex)
        {
            if (properties.Action.ActionModel.HasCustomDocuments)
            {
                var docCollection = new DocumentCollection();
                foreach (var selectedDocument in properties.Action.ActionModel.CustomDocuments)
                {
                    foreach (var actionDocument in properties.Documents)
                    {
                        if (actionDocument.ProjectDocumentGuid == selectedDocument.DocumentGuid)
                        {
                            // A custom document is chosen when its extension matches the requested
                            // format, or when no format is chosen (None) and the document is not
                            // action-only. A document listed twice is added twice.
                            if (ExtensionMatchesFormatType(actionDocument.Extension, selectedDocument.Format) || (selectedDocument.Format == OutputType.None && !actionDocument.ActionOnly))
                            {
                                // The repeat-row filter runs only for documents that already
                                // passed the format test.
                                if (DocIsGoodForRepeatRow(actionDocument, properties, actionIndex))
                                {
                                    docCollection.Add(actionDocument);
                                }
                            }
                        }
                    }
                }
                return docCollection;
            }
            else
            {
                var docCollection = new DocumentCollection();
                foreach (var actionDocument in properties.Documents)
                {
                    // Without a custom selection, action-only documents are never passed to the
                    // provider.
                    if (!actionDocument.ActionOnly && DocIsGoodForRepeatRow(actionDocument, properties, actionIndex))
                    {
                        docCollection.Add(actionDocument);
                    }
                }
                return docCollection;
            }
        }

        /// <summary>
        /// Compares a document extension with an output format, ignoring case. Several formats
        /// share an extension: all PDF variants match .pdf and the three XPS formats match .xps.
        /// </summary>
        private static bool ExtensionMatchesFormatType(string extension, OutputType formatType)
        {
            switch (formatType)
            {
                case OutputType.Doc:
                    return extension.Equals(".doc", StringComparison.OrdinalIgnoreCase);
                case OutputType.Pdf:
                case OutputType.PdfA:
                    return extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase);
                case OutputType.Docx:
                case OutputType.Docx2010:
                    // Both Docx formats accept .docm as well as .docx.
                    return extension.Equals(".docm", StringComparison.OrdinalIgnoreCase) || extension.Equals(".docx", StringComparison.OrdinalIgnoreCase);
                case OutputType.Rtf:
                    return extension.Equals(".rtf", StringComparison.OrdinalIgnoreCase);
                case OutputType.Odt:
                    return extension.Equals(".odt", StringComparison.OrdinalIgnoreCase);
                case OutputType.Xps:
                    return extension.Equals(".xps", StringComparison.OrdinalIgnoreCase);
                case OutputType.Mht:
                    return extension.Equals(".mht", StringComparison.OrdinalIgnoreCase);
                case OutputType.Pptx:
                    return extension.Equals(".pptx", StringComparison.OrdinalIgnoreCase);
                case OutputType.Odp:
                    return extension.Equals(".odp", StringComparison.OrdinalIgnoreCase);
                case OutputType.PresXps:
                    return extension.Equals(".xps", StringComparison.OrdinalIgnoreCase);
                case OutputType.PresPdf:
                case OutputType.PresPdfA:
                    return extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase);
                case OutputType.Ps:
                    return extension.Equals(".ps", StringComparison.OrdinalIgnoreCase);
                case OutputType.Xlsx:
                    return extension.Equals(".xlsx", StringComparison.OrdinalIgnoreCase);
                case OutputType.Xls:
                    return extension.Equals(".xls", StringComparison.OrdinalIgnoreCase);
                case OutputType.SpreadXps:
                    return extension.Equals(".xps", StringComparison.OrdinalIgnoreCase);
                case OutputType.SpreadPdf:
                case OutputType.SpreadPdfA:
                    return extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase);
                case OutputType.Ods:
                    return extension.Equals(".ods", StringComparison.OrdinalIgnoreCase);
                case OutputType.Txt:
                    return extension.Equals(".txt", StringComparison.OrdinalIgnoreCase);
                case OutputType.Csv:
                    return extension.Equals(".csv", StringComparison.OrdinalIgnoreCase);
            }

            // Output types not listed never match by extension. Such documents are chosen only
            // through the None rule.
            return false;
        }

        /// <summary>
        /// A document is dropped only when the action is repeated and the document carries an index
        /// for this same repeater that differs from the current row. For example, a document tagged
        /// with repeater index 1 is kept for row index 1 and dropped for index 0. Untagged
        /// documents, and ones tagged only for another repeater, pass for every row.
        /// </summary>
        private static bool DocIsGoodForRepeatRow(Model.Document doc, ActionProperties properties, int actionIndex)
        {
            if (properties.Action.ActionModel.IsRepeated && doc.RepeatIndices != null && doc.RepeatIndices.ContainsKey(properties.Action.ActionModel.RepeaterGuid) && doc.RepeatIndices[properties.Action.ActionModel.RepeaterGuid] != actionIndex)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Private, so it is reached only through ClearExtensions.
        /// </summary>
        private static void ClearActions()
        {
            m_ActionExtensions.Clear();
        }

        #endregion
    }
}
