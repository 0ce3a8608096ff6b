/*
 * Tests loading and registering extensions from configuration. Each test passes extension type
 * names to TestSetup.UseExtensions, calls LoadExtensions and RegisterExtensions, then checks what
 * the service hands out, what survives a failed load and which errors are raised. ContractTests
 * check base-class behaviour directly. TestEscalationProvider records the settings its Initialize
 * receives, so the legacy escalation wrapper can be checked.
 */
using System;
using System.Collections.Specialized;
using System.Reflection;
using System.Threading.Tasks;
using Cybevex.Escalation;
using Cybevex.Model;
using Cybevex.QAWizard;
using Xunit;

namespace Cybevex.ExtensionService.Tests
{
    public class ExtensionServiceTests
    {
        [Fact]
        public void LoadsEachKindFromConfigurationAndHandsThemOut()
        {
            TestSetup.UseExtensions(TestSetup.Name<TestAction>(), TestSetup.Name<TestCustomQuestion>(), TestSetup.Name<TestEscalation>(),
                TestSetup.Name<TestState>(), TestSetup.Name<TestFormsIdentity>());

            ExtensionService.LoadExtensions();

            Assert.IsType<TestAction>(ExtensionService.GetAction(TestAction.Id));
            Assert.IsType<TestEscalation>(ExtensionService.GetEscalation(TestEscalation.Id));
            Assert.IsType<TestState>(Assert.Single(ExtensionService.GetStates(Guid.NewGuid())));
            Assert.IsType<TestFormsIdentity>(ExtensionService.ActiveFormsIdentityExtension());
            // The active forms identity is also returned as the active identity, as the same
            // instance.
            Assert.Same(ExtensionService.ActiveFormsIdentityExtension(), ExtensionService.ActiveIdentityExtension());
            // NameByModuleId maps a module id to the extension's display name.
            Assert.Equal("Test Question", ExtensionService.NameByModuleId("QuestionModule"));
        }

        [Fact]
        public void UnknownTypeStopsLoadingAndKeepsWhatWasLoaded()
        {
            TestSetup.UseExtensions(TestSetup.Name<TestState>(), "Cybevex.NoSuchExtension, Cybevex.NoSuchAssembly", TestSetup.Name<TestAction>());

            // ThrowsAny allows any exception type for the unknown type name.
            Assert.ThrowsAny<Exception>(() => ExtensionService.LoadExtensions());

            // TestState, listed before the bad name, stays loaded while TestAction after it does
            // not: loading stops at the bad entry without rolling back.
            Assert.Single(ExtensionService.GetStates(Guid.NewGuid()));
            Assert.Null(ExtensionService.GetAction(TestAction.Id));
        }

        [Fact]
        public void TypeThatIsNoExtensionIsRejected()
        {
            TestSetup.UseExtensions("System.Text.StringBuilder");

            // Assert.Throws matches the exact type, so the error must be a plain Exception whose
            // message starts with the given text.
            var ex = Assert.Throws<Exception>(() => ExtensionService.LoadExtensions());
            Assert.StartsWith("Unable to identify type of Extension", ex.Message);
        }

        [Fact]
        public void RegistersEachKindButNoRoutingTypeForSettingsOnlyExtensions()
        {
            TestSetup.UseExtensions(TestSetup.Name<TestAction>(), TestSetup.Name<SettingsOnlyAction>(), TestSetup.Name<TestCustomQuestion>(),
                TestSetup.Name<TestEscalation>(), TestSetup.Name<TestState>(), TestSetup.Name<TestFormsIdentity>());
            ExtensionService.LoadExtensions();
            // The counter is reset after loading, so only requests made during RegisterExtensions
            // are counted.
            TestAction.InputRequests = 0;

            ExtensionService.RegisterExtensions();

            // Only the action with its own name asks for its inputs.
            Assert.Equal(1, TestAction.InputRequests);
        }

        [Fact]
        public void EnumValueHoldingPipeIsRefused()
        {
            TestSetup.UseExtensions(TestSetup.Name<TestAction>());
            ExtensionService.LoadExtensions();
            var values = TestAction.EnumValues;
            // A pipe inside an enum value must be refused with a FormatException naming both the
            // action and the input.
            TestAction.EnumValues = new[] { "Info|Warning" };
            try
            {
                var ex = Assert.Throws<FormatException>(() => ExtensionService.RegisterExtensions());
                Assert.Contains("Test Action - Level", ex.Message);
            }
            finally
            {
                // EnumValues is static, so the original values are put back even when an assertion
                // fails, keeping later tests unaffected.
                TestAction.EnumValues = values;
            }
        }
    }

    public class ContractTests
    {
        [Fact]
        public async Task FormsUserThatValidatesButIsNotStoredIsAnError()
        {
            TestSetup.UseExtensions();
            var identity = new TestFormsIdentity();

            // A user the identity does not accept gives Guid.Empty.
            Assert.Equal(Guid.Empty, await identity.ValidateAndGetUserAsync("nobody", "x"));
            // Once accepted, a user that is not stored must raise a plain Exception, matched by
            // its exact type.
            identity.Accept = true;
            await Assert.ThrowsAsync<Exception>(() => identity.ValidateAndGetUserAsync("nobody", "x"));
        }

        [Fact]
        public void LegacyEscalationReadsItsProviderSettingsFromConfiguration()
        {
            TestSetup.UseConfiguration("\"LegacyEscalations\": { \"" + TestSetup.Name<TestEscalationProvider>() + "\": { \"Server\": \"mail.example\" } },");
            var legacy = new LegacyEscalation<TestEscalationProvider>();

            // Building the legacy wrapper calls Initialize, which copies the provider's
            // configuration section into Settings.
            Assert.Equal("mail.example", TestEscalationProvider.Settings["Server"]);

            // The wrapper's identity name is the provider's type id as text, and IsLicensed is
            // true for an arbitrary guid.
            Assert.Equal(TestEscalationProvider.TypeId.ToString(), legacy.ExtensionIdentity.Name);
            Assert.True(legacy.IsLicensed(Guid.NewGuid()));
        }

        [Theory]
        [InlineData(".txt", OutputType.Txt)]
        [InlineData(".csv", OutputType.Csv)]
        public void CustomDocumentInTextFormatMatchesItsFile(string extension, OutputType format)
        {
            // ExtensionMatchesFormatType is private and static, so it is invoked by reflection
            // with a null target.
            var matches = typeof(ExtensionService).GetMethod("ExtensionMatchesFormatType", BindingFlags.NonPublic | BindingFlags.Static);

            Assert.True((bool)matches.Invoke(null, new object[] { extension, format }));
        }
    }

    public class TestEscalationProvider : EscalationProvider
    {
        /// <summary>
        /// Fixed id returned by EscalationTypeID and compared with the wrapper's identity name.
        /// </summary>
        public static readonly Guid TypeId = new Guid("66666666-0000-0000-0000-000000000001");
        public override void Run(EscalationProperties properties) { }
        public override Guid EscalationTypeID() => TypeId;
        public override bool SupportsRecurring() => false;
        /// <summary>
        /// Static, so the test can read it without a handle on the provider the wrapper creates;
        /// each Initialize call replaces it.
        /// </summary>
        public static NameValueCollection Settings;
        public override void Initialize(string name, NameValueCollection config)
        {
            // Copies the entries before passing config on to the base class.
            Settings = new NameValueCollection(config);
            base.Initialize(name, config);
        }
    }
}
