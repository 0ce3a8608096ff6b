/*
 * Checks that the private static Answer.FormatData, reached by reflection, spells a decimal amount
 * in English words under the "[CUR USD]" format. The thread's culture and UI culture are pinned to
 * en-US for the call and put back afterwards.
 */
using System.Globalization;
using System.Reflection;
using System.Threading;
using Cybevex.QAWizard;
using Xunit;

namespace Cybevex.Controller.Tests
{
    /// <summary>
    /// Amounts in words, as an answer's "[CUR ...]" output format spells them through NumberText.
    /// </summary>
    public class NumberTextTests
    {
        [Fact]
        public void CurrencyFormatSpellsAnAmountWithPluralUnitNames()
        {
            // Both cultures are saved before being replaced so the finally block can restore them,
            // and later tests on this thread keep their own settings.
            var uiCulture = Thread.CurrentThread.CurrentUICulture;
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            try
            {
                var formatData = typeof(Answer).GetMethod("FormatData", BindingFlags.Static | BindingFlags.NonPublic);

                var text = formatData.Invoke(null, new object[] { 1234.56m, "[CUR USD]" });

                Assert.Equal("One Thousand Two Hundred and Thirty-Four Dollars and Fifty-Six Cents", text);
            }
            finally
            {
                Thread.CurrentThread.CurrentUICulture = uiCulture;
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
