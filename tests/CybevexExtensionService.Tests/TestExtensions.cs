/*
 * Minimal extensions of each kind (action, custom question, escalation, state and forms identity),
 * each with a fixed identity Guid so tests can list them in the Extensions section and find them
 * again. Their methods return completed tasks or fixed values. TestAction also counts calls to
 * GetAvailableInputs in a static counter. SettingsOnlyAction inherits all of TestAction's
 * behaviour and only swaps the identity. TestFormsIdentity's validation result is whatever a test
 * puts in its Accept field.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Threading.Tasks;
using Cybevex.QAWizard;
using AI = Cybevex.Extension.Action;
using CQ = Cybevex.Extension.CustomQuestion;
using E = Cybevex.Extension.Escalation;
using ID = Cybevex.Extension.IdentityExtension;
using S = Cybevex.Extension.State;

namespace Cybevex.ExtensionService.Tests
{
    // Small extensions of each kind, named in the test configurations.

    public class TestAction : AI.ActionConnector
    {
        public static readonly Guid Id = new Guid("11111111-0000-0000-0000-000000000001");
        /// <summary>
        /// Incremented on every GetAvailableInputs call of TestAction and of SettingsOnlyAction,
        /// which inherits the method. It is static and never reset here, so a test reading it also
        /// sees calls made by earlier tests unless it resets the counter itself.
        /// </summary>
        public static int InputRequests;
        public override AI.ExtensionIdentity ExtensionIdentity { get; protected set; } = new AI.ExtensionIdentity { Id = Id, Name = "Test Action", ModuleId = "ActionModule" };
        public override Task<ActionResult> RunAsync(ActionProperties properties) => Task.FromResult(new ActionResult());
        public override bool SupportsUI() => false;
        public override bool SupportsRun() => true;
        public override List<AI.AvailableInput> GetAvailableInputs()
        {
            InputRequests++;
            // Each call creates a fresh Guid, so two calls return inputs with different Ids. The
            // public static EnumValues array is assigned to the input, so a test that changes that
            // field changes the values later inputs are given.
            return new List<AI.AvailableInput> { new AI.AvailableInput { Id = Guid.NewGuid(), Name = "Level", ValueType = AI.ValueTypes.Enum, EnumValues = EnumValues } };
        }
        /// <summary>
        /// As a static field it is initialized when the type is first used, before any instance can
        /// call GetAvailableInputs, even though it is declared below that method.
        /// </summary>
        public static string[] EnumValues = { "Info", "Warning" };
    }

    /// <summary>Name equals the Id text: only its global settings are registered.</summary>
    public class SettingsOnlyAction : TestAction
    {
        public static readonly Guid SettingsId = new Guid("11111111-0000-0000-0000-000000000002");
        /// <summary>
        /// This overrides the identity through virtual dispatch, so SettingsOnlyAction reports
        /// SettingsId, not TestAction.Id. It sets no ModuleId, and its Name is the Guid's default
        /// text form.
        /// </summary>
        public override AI.ExtensionIdentity ExtensionIdentity { get; protected set; } = new AI.ExtensionIdentity { Id = SettingsId, Name = SettingsId.ToString() };
    }

    public class TestCustomQuestion : CQ.CustomQuestionExtension
    {
        public override CQ.ExtensionIdentity ExtensionIdentity { get; protected set; } = new CQ.ExtensionIdentity { Id = new Guid("22222222-0000-0000-0000-000000000001"), Name = "Test Question", ModuleId = "QuestionModule" };
        /// <summary>
        /// Both icon properties return a new empty array on every read.
        /// </summary>
        public override byte[] Icon16x16Png => new byte[0];
        public override byte[] Icon48x48Png => new byte[0];
        public override void WriteHtml(string controlPrefix, CustomQuestionProperties props, TextWriter writer) { }
        public override void UpdateAttributes(string controlPrefix, NameValueCollection postedFormValues, CustomQuestionProperties props) { }
    }

    public class TestEscalation : E.EscalationExtension
    {
        public static readonly Guid Id = new Guid("33333333-0000-0000-0000-000000000001");
        public override E.ExtensionIdentity ExtensionIdentity { get; protected set; } = new E.ExtensionIdentity { Id = Id, Name = "Test Escalation" };
        /// <summary>
        /// Task.FromResult(0) is used only as an already completed Task; the int result is never
        /// read.
        /// </summary>
        public override Task RunAsync(EscalationProperties properties) => Task.FromResult(0);
        public override bool SupportsRecurring() => true;
        /// <summary>
        /// Like TestAction, each call gives the input a new Guid. Here the single input allows
        /// translation.
        /// </summary>
        public override List<E.AvailableInput> GetAvailableInputs() => new List<E.AvailableInput> { new E.AvailableInput { Id = Guid.NewGuid(), Name = "Subject", AllowTranslation = true } };
    }

    public class TestState : S.StateExtension
    {
        public override S.ExtensionIdentity ExtensionIdentity { get; protected set; } = new S.ExtensionIdentity { Id = new Guid("44444444-0000-0000-0000-000000000001"), Name = "Test State" };
        public override void AnswerFileSaving(StateProperties properties) { }
        public override bool UseStandardSave(StateProperties properties) => true;
        public override void ChangingPage(StateProperties properties, PageChangeArguments direction) { }
        public override void WriteHtml(StateProperties properties, TextWriter writer) { }
    }

    public class TestFormsIdentity : ID.FormsIdentityExtension
    {
        /// <summary>
        /// Defaults to false, so ValidateUserAsync rejects every user until a test sets Accept to
        /// true.
        /// </summary>
        public bool Accept;
        public override ID.ExtensionIdentity ExtensionIdentity { get; protected set; } = new ID.ExtensionIdentity { Id = new Guid("55555555-0000-0000-0000-000000000001"), Name = "Test Forms" };
        /// <summary>
        /// The username and password are ignored; only Accept decides the result.
        /// </summary>
        public override Task<bool> ValidateUserAsync(string username, string password) => Task.FromResult(Accept);
    }
}
