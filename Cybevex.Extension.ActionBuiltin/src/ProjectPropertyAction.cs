/*
 * Applies key/value pairs from the action's input to the properties of the wizard the action
 * belongs to. Each key is matched to a property by name, ignoring case, and that property's value
 * is replaced. A key with no matching property adds an error message and turns the result into
 * Fail, but the remaining keys are still applied. When the action has no wizard fragment, nothing
 * is set and the action fails at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Extension.ActionBuiltin
{
    /// <summary>
    /// Gets information about a project
    /// </summary>
    internal class ProjectPropertyAction : ActionConnector
    {
        /// <summary>
        /// Project property id
        /// </summary>
        private readonly Guid m_AttributeProjectProperty = new Guid("83F25F9C-F369-4187-88DF-481ABAE0496B");

        /// <inheritdoc/>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } =
            new ExtensionIdentity()
            {
                Id = new Guid("74F5A0D8-0599-43B2-9D3C-22FAB5790E2D"),
                Name = "Set Project Property",
                UsesDocuments = DocumentUsage.Never
            };

        /// <summary>
        /// Declares one key/value input, so a single input instance can carry many
        /// property-name-to-value pairs.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs() => new List<AvailableInput>
        {
            new AvailableInput
            {
                Id = m_AttributeProjectProperty,
                Name = "Project Property",
                IsKeyValue = true,
                InstanceLimit = 0
            }
        };

        public override bool SupportsUI() => false;
        public override bool SupportsRun() => true;

        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            ActionResult retVal = new ActionResult();
            // The wizard fragment owns the property list being changed, so it is required before
            // any pair can be applied.
            var wizard = properties.Action.WizardFragment;

            if (wizard is null)
            {
                properties.AddMessage("Wizard is required to set project properties", "Set Project Property Action Error");
                retVal.Result = ActionResultType.Fail;
            }
            else
            {
                // Starts as Success and is only downgraded per missing property, so one unknown
                // key fails the whole run without stopping later keys.
                retVal.Result = ActionResultType.Success;
                foreach(var prop in properties.GetInputKeyValues<string>(m_AttributeProjectProperty))
                {
                    // The first property whose name equals the key ignoring case is used; "title"
                    // and "Title" both hit a property named "TITLE", and any later duplicate name
                    // is never updated.
                    var projectProp = wizard.Properties.FirstOrDefault(wizProp => String.Equals(wizProp.Name, prop.Key, StringComparison.OrdinalIgnoreCase));
                    if (projectProp is null)
                    {
                        properties.AddMessage(string.Format("Project property '{0}' not found", prop.Key), "Set Project Property Action Error");
                        retVal.Result = ActionResultType.Fail;
                    }
                    else
                    {
                        projectProp.Value = prop.Value;
                    }
                }
            }
            // All work is synchronous, so the result is returned as an already completed task.
            return Task.FromResult(retVal);
        }
    }
}
