/*
 * Checks the escalations loaded from the EscalationBuiltin extensions: which ids support recurring
 * runs, which inputs one of them requires, and how runs behave when they cannot complete. Each run
 * test fills EscalationProperties with routing options keyed by element type id. A test passes if
 * its run either finishes without throwing or throws as expected.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Cybevex.Extension.BuiltinTests;
using Cybevex.QAWizard;
using Cybevex.Model;
using Xunit;

namespace Cybevex.Extension.EscalationBuiltin.Tests
{
    public class EscalationTests
    {
        static EscalationTests()
        {
            TestSetup.LoadProduceExtensions("Cybevex.Extension.EscalationBuiltin");
        }

        /// <summary>
        /// Looks an escalation up by its id string, parsed as a Guid.
        /// </summary>
        private static Escalation.EscalationExtension Escalation(string id)
        {
            return ExtensionService.ExtensionService.GetEscalation(new Guid(id));
        }

        [Fact]
        public void OnlyTheMessagingEscalationsRecur()
        {
            Assert.True(Escalation("9B92350D-1673-473E-BAEF-219780CBB4BC").SupportsRecurring());
            Assert.True(Escalation("116cc1b2-d6b8-40be-a92f-d5caccccc47d").SupportsRecurring());
            Assert.False(Escalation("BD3FDECE-2111-48D3-A753-58AB27D819CB").SupportsRecurring());
            Assert.False(Escalation("7d17ea13-fa90-47c1-a930-f44c4869aa76").SupportsRecurring());
            // Of all the inputs this escalation lists, only "Email Body" is marked required.
            Assert.Equal(new[] { "Email Body" }, Escalation("9B92350D-1673-473E-BAEF-219780CBB4BC").GetAvailableInputs().Where(i => i.Required).Select(i => i.Name));
        }

        [Fact]
        public async Task AnEmailThatCannotBeSentIsLoggedNotThrown()
        {
            // No from address is configured for the business unit, so the send fails.
            var properties = new EscalationProperties(Guid.NewGuid()) { EscalationInputs = new RoutingOptionCollection() };
            properties.EscalationInputs.Add(new RoutingOption { RoutingOptionGuid = Guid.NewGuid(), ElementTypeId = new Guid("bf1973a6-3ad2-4fb2-ab6f-23474843f921"), OutputValue = "Overdue" });
            properties.EscalationInputs.Add(new RoutingOption { RoutingOptionGuid = Guid.NewGuid(), ElementTypeId = new Guid("844838b2-99ea-46a2-81df-b40b3177d3f6"), OutputValue = "boss@example.org" });

            // There is no assertion: the test passes only if RunAsync completes, so a failed send
            // has to be handled inside the run.
            await Escalation("9B92350D-1673-473E-BAEF-219780CBB4BC").RunAsync(properties);
        }

        [Fact]
        public async Task AReassignmentToAnUnknownUserChangesNothing()
        {
            var properties = new EscalationProperties(Guid.NewGuid()) { EscalationInputs = new RoutingOptionCollection() };
            // "nobody" is not a guid; the run must still complete without throwing.
            properties.EscalationInputs.Add(new RoutingOption { RoutingOptionGuid = Guid.NewGuid(), ElementTypeId = new Guid("34C22B91-22DD-41B9-A2D9-D729F56543E5"), OutputValue = "nobody" });

            await Escalation("BD3FDECE-2111-48D3-A753-58AB27D819CB").RunAsync(properties);
        }

        [Fact]
        public async Task AReassignmentThatCannotBeMadeFails()
        {
            // The user is given by guid, but the task's business unit is in no database row.
            var properties = new EscalationProperties(Guid.NewGuid()) { EscalationInputs = new RoutingOptionCollection() };
            properties.EscalationInputs.Add(new RoutingOption { RoutingOptionGuid = Guid.NewGuid(), ElementTypeId = new Guid("34C22B91-22DD-41B9-A2D9-D729F56543E5"), OutputValue = Guid.NewGuid().ToString() });

            // ThrowsAnyAsync accepts any exception type, including derived ones, so the test fixes
            // only that the run fails, not how it fails.
            await Assert.ThrowsAnyAsync<Exception>(() => Escalation("BD3FDECE-2111-48D3-A753-58AB27D819CB").RunAsync(properties));
        }
    }
}
