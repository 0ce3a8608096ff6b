/*
 * Adds a configured message, at a chosen severity, to the wizard's message list. It runs
 * synchronously and returns an already completed task. RunAsync maps the Level text to a
 * MessageLevel and requires a non-empty message; any failure is reported through
 * properties.AddMessage with a Fail result instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Cybevex.Extension;
using Cybevex.Model;
using Cybevex.Extension.Action;
using Cybevex.QAWizard;
using Design = Cybevex.QAWizard.Design;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;

namespace Cybevex.Extension.ActionBuiltin
{
    public class LogMessageAction : ActionConnector
    {
        /// <summary>
        /// Input identifiers shared by GetAvailableInputs and RunAsync.
        /// </summary>
        readonly Guid m_MessageInput = new Guid("b5b140a9-528b-4a2b-bd1a-c54dc80a4f19");
        readonly Guid m_LevelInput = new Guid("0a25a299-12d5-4e20-ba8f-7526e38bddd6");

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("442632fa-2710-4bac-affb-73bc5e77cb17"),
            Name = "Add Message to Management Console",
            UsesDocuments = DocumentUsage.Never
        };

        public override List<AvailableInput> GetAvailableInputs()
        {
            var inputs = new List<AvailableInput>
            {
                new AvailableInput
                {
                    Id = m_MessageInput,
                    Name = "Message",
                    Required = true
                }
            };

            // Level is an enum input offering Info, Warning and Error. RunAsync also accepts
            // "warn".
            inputs.Add(new AvailableInput()
            {
                Id = m_LevelInput,
                Name = "Level",
                ValueType = ValueTypes.Enum,
                EnumValues = new string[] { "Info", "Warning", "Error" }
            });

            return inputs;
        }

        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            var result = new ActionResult();

            try
            {
                var validationMessage = properties.GetInputValue<string>(m_MessageInput, null);
                // Matching is case-insensitive, and anything unrecognised falls back to Info,
                // including the default "info". For example, "WARN" gives Warning and "Fatal"
                // gives Info.
                var level = properties.GetInputValue<string>(m_LevelInput, "info");
                MessageLevel type = MessageLevel.Info;

                if (string.Equals(level, "warn", StringComparison.OrdinalIgnoreCase) || string.Equals(level, "warning", StringComparison.OrdinalIgnoreCase))
                {
                    type = MessageLevel.Warning;
                }
                else if (string.Equals(level, "error", StringComparison.OrdinalIgnoreCase))
                {
                    type = MessageLevel.Error;
                }

                // The level is resolved before the message is checked, but an empty message still
                // fails the action and nothing is added to the wizard.
                if (string.IsNullOrEmpty(validationMessage))
                {
                    throw new ApplicationException("No message supplied. Check action properties in Design.");
                }

                // Goes to the wizard's own messages. properties.AddMessage is used only for this
                // action's errors.
                properties.Context.Wizard.AddMessage(new Model.Message(validationMessage, type));
                result.Result = Design.ActionResultType.Success;
            }
            catch (Exception ex)
            {
                properties.AddMessage(ex.Message, "Log Message Action Error");
                result.Result = Design.ActionResultType.Fail;
            }

            return Task.FromResult(result);
        }
		
        public override bool SupportsRun()
        {
            return true;
        }

        public override bool SupportsUI()
        {
            return false;
        }
    }
}
