/*
 * Saves a session of the DataForm.xtf design as an answer file and starts a new session from it.
 * It checks that answers, validation and empty values come back, and that the summary renders data
 * picks. Reload serialises the saved session with WizardToString and can strip the HeaderInfo
 * element. It then passes the XML to a new WizardSession built over a freshly loaded design. The
 * constructor binds IDataSource before each test so the form's data questions have a source, and
 * FormEngine's static setup provides the other services.
 */
using System.Linq;
using System.Xml.Linq;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Summary;
using Xunit;

namespace Cybevex.Controller.Tests
{
    /// <summary>
    /// A form started again from a saved answer file (DataForm.xtf), and its summary.
    /// </summary>
    public class AnswerFileTests
    {
        public AnswerFileTests()
        {
            new Cybevex.Common.Web.ServiceModule().Bind(typeof(IDataSource), typeof(Cybevex.Common.Web.TalrarixDataSource));
        }

#pragma warning disable 618
        /// <summary>
        /// The saved XML is parsed so the header can be removed before loading; withHeader false
        /// checks that the answers are still found without it.
        /// </summary>
        private static WizardSession Reload(WizardSession saved, bool withHeader = true)
        {
            var answers = XDocument.Parse(saved.WizardToString());
            if (!withHeader)
            {
                answers.Root.Element("HeaderInfo").Remove();
            }
            // A new design is loaded from the same file, so only the answer XML carries state
            // across.
            return new WizardSession(FormEngine.LoadDesign(FormEngine.Xtf("DataForm.xtf")), new WizardLoadProperties { AnswerXml = answers });
        }
#pragma warning restore 618

        [Fact]
        public void AnswerFileWithoutHeaderStillGivesItsAnswers()
        {
            var saved = FormEngine.Start(FormEngine.Xtf("DataForm.xtf"));
            // The value is set as text and comes back as the decimal 42, so the reload converts it
            // to the question's number type.
            FormEngine.Question(saved, 6).Value = "42";

            var session = Reload(saved, withHeader: false);

            Assert.Equal(42m, FormEngine.Question(session, 6).Value);
        }

        [Fact]
        public void SavedNumberOutOfRangeFailsValidationOnReload()
        {
            var saved = FormEngine.Start(FormEngine.Xtf("DataForm.xtf"));
            // Loading 500 does not throw; the value out of range is caught only when the reloaded
            // question is validated, which leaves a message.
            FormEngine.Question(saved, 6).Value = "500";

            var quantity = FormEngine.Question(Reload(saved), 6);

            Assert.False(quantity.Validate());
            Assert.False(string.IsNullOrEmpty(quantity.LastValidationMessage));
        }

        [Fact]
        public void ClearedPasswordIsRestoredEmpty()
        {
            // Inserts question 7 before question 6, with a default value of 1234 and an answer
            // saved to the answer file. Its control is added next to question 6's so that it sits
            // on a page.
            string xtf = FormEngine.Xtf("DataForm.xtf")
                .Replace("<Question ID=\"6\"", "<Question ID=\"7\" Guid=\"c3000000-0000-0000-0000-000000000007\" Text=\"PIN\" TypeId=\"7\" ValidationType=\"5\" DefaultValue=\"1234\">"
                    + "<Answer ID=\"8\" Guid=\"d3000000-0000-0000-0000-000000000008\" Name=\"PIN\" SaveToAnswerFile=\"True\" /></Question>\n      <Question ID=\"6\"")
                .Replace("<Control Guid=\"c3000000-0000-0000-0000-000000000006\" />", "<Control Guid=\"c3000000-0000-0000-0000-000000000006\" /><Control Guid=\"c3000000-0000-0000-0000-000000000007\" />");
            var saved = FormEngine.Start(xtf);
            // The cleared value must come back empty after the reload, not fall back to the 1234
            // default.
            FormEngine.Question(saved, 7).Value = "";

#pragma warning disable 618
            var session = new WizardSession(FormEngine.LoadDesign(xtf), new WizardLoadProperties { AnswerXml = XDocument.Parse(saved.WizardToString()) });
#pragma warning restore 618

            Assert.Equal("", FormEngine.Question(session, 7).Value);
        }

        [Fact]
        public void SummaryShowsTheRowOfASinglePickAndTheCountOfAMultiplePick()
        {
            var session = FormEngine.Start(FormEngine.Xtf("DataForm.xtf"));
            var products = session.Pages[0].Children.OfType<Section>().Single();
            // Gives the section two rows to pick from.
            products.AddRepeatedInstance(1);
            var rows = products.Rows.Select(r => r.GetAllNonRepeatingQuestions().ToList()).ToList();
            rows[0][0].Value = "P-100";
            rows[0][1].Value = "Copper pipe";
            rows[1][0].Value = "P-200";
            rows[1][1].Value = "Oak dowel";
            ((DatasourceQuestion)FormEngine.Question(session, 3)).SelectedIndex = 1;
            ((DatasourceQuestion)FormEngine.Question(session, 4)).SelectedIndices = new System.Collections.Generic.List<string> { "0", "1" };

            // Question 3 picked row 1, so the summary shows that row's name, Oak dowel. Question 4
            // picked two rows and is summarised by their count.
            string html = new FormSummarizer(session, new Cybevex.QAWizard.Design.Summary.FormSummarySettings(), null).GenerateSummary();

            Assert.Contains("Product</span> <span class=\"summary-value\">Oak dowel</span>", html);
            Assert.Contains("Extras</span> <span class=\"summary-value\">2 selected</span>", html);
        }
    }
}
