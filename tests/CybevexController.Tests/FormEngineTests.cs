/*
 * Runs the form engine end to end on the TestForm.xtf design embedded in the test assembly. It
 * covers saving and loading designs, page navigation, answers and calculations, validation,
 * repeating sections, answer files, summaries, upgrading an older design, and action results kept
 * per row. Many tests edit the XTF text before loading it, inserting a question ahead of an
 * existing Question element. Where the new question must appear on a page, its Control is also
 * added to the layout. FormEngine provides the service setup, design loading and question lookup
 * by ID that the tests go through.
 */
using System.Linq;
using System.Xml.Linq;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Summary;
using Xunit;

namespace Cybevex.Controller.Tests
{
    public class FormEngineTests
    {
        [Fact]
        public void LoadsFormDesign()
        {
            // With no argument, the default TestForm.xtf is loaded.
            var design = FormEngine.LoadDesign();

            Assert.Equal("Order form", design.Name);
            Assert.Equal(3, design.Pages.Count);
            Assert.Equal(6, design.Questions.Count);
        }

        [Fact]
        public void SavingADesignThatCannotBeWrittenThrowsInsteadOfGivingAnEmptyFile()
        {
            var design = FormEngine.LoadDesign();
            // A null question text makes serialisation fail, and the test requires that failure to
            // surface as ArgumentNullException rather than an empty XTF.
            design.Questions.First().Text = null;

            Assert.Throws<System.ArgumentNullException>(() => new Cybevex.QAWizard.Design.WizardController(System.Guid.Empty).SerializeToXTF(design));
        }

        [Fact]
        public void AutoLogicRulesUnderAndAreSavedAndLoaded()
        {
            // The inserted question holds one rule under And that compares question 1 with Ada.
            // The design is then saved and loaded again to check that the rule survives.
            var design = FormEngine.LoadDesign(FormEngine.Xtf().Replace("<Question ID=\"5\"",
                "<Question ID=\"7\" Guid=\"c0000000-0000-0000-0000-000000000007\" Text=\"Rule\" TypeId=\"16\"><Answer ID=\"7\" Guid=\"d0000000-0000-0000-0000-000000000007\" Name=\"IsAda\"><Rules><And>"
                + "<alRule QID=\"c0000000-0000-0000-0000-000000000001\" Compare=\"Equals\" Value=\"Ada\" /></And></Rules></Answer></Question>\n      <Question ID=\"5\""));

            var reloaded = FormEngine.LoadDesign(new Cybevex.QAWizard.Design.WizardController(System.Guid.Empty).SerializeToXTF(design));

            // The answer is cast to AutoLogicAnswer and the single subclause of its rule tree to
            // Rule, whose CompareTo holds the saved value.
            var rules = ((Cybevex.QAWizard.Design.AutoLogicAnswer)reloaded.Questions.Single(q => q.ID == 7).Answers[0]).Rules;
            Assert.Equal("Ada", ((Cybevex.QAWizard.Design.Rule)rules.SubClauses.Single()).CompareTo);
        }

        [Fact]
        public void TranslationOfARemovedTransitionIsSkippedOnSave()
        {
            var design = FormEngine.LoadDesign();
            // This translation points at guids that no control has; saving must skip it without
            // failing.
            design.LanguageTranslations.Add(new Cybevex.QAWizard.Design.LanguageTranslation { Lang = "fr", Description = "Transition", ParentGuid = System.Guid.NewGuid(), ControlGuid = System.Guid.NewGuid() });
            // A translation of the first question's text, which must be written out as a Trans
            // element.
            var name = new Cybevex.QAWizard.Design.LanguageTranslation { Lang = "fr", Description = "Question", ControlGuid = design.Questions.First().QuestionGuid };
            name.Translations.Add("Text", "Nom");
            design.LanguageTranslations.Add(name);

            var xtf = new Cybevex.QAWizard.Design.WizardController(System.Guid.Empty).SerializeToXTF(design);

            Assert.Contains("<Trans Lang=\"fr\" Text=\"Nom\" />", xtf);
        }

        [Fact]
        public void LoadsDesignWithEmptyQuestionLeftOutOfTheLayout()
        {
            // A question with no answers is pruned on load, also when the page layout does not hold it.
            var xtf = FormEngine.Xtf().Replace("<Question ID=\"5\"",
                "<Question ID=\"7\" Guid=\"c0000000-0000-0000-0000-000000000007\" Text=\"Note\" TypeId=\"7\" />\n      <Question ID=\"5\"");

            // Question 7 has no answers and no Control in the layout, yet it is still removed, so
            // the count stays at six.
            var design = FormEngine.LoadDesign(xtf);

            Assert.Equal(6, design.Questions.Count);
        }

        [Fact]
        public void MovesThroughPagesSkippingHiddenOne()
        {
            var session = FormEngine.Start();

            // From page 0 the next page is 2 while question 4 is unanswered; after "yes", page 1
            // is shown and comes next.
            Assert.Equal(2, session.NextPage(0));
            FormEngine.Question(session, 4).Value = "yes";
            Assert.Equal(1, session.NextPage(0));
            // Going back from page 1 returns to page 0.
            Assert.Equal(0, session.PreviousPage(1));
        }

        [Fact]
        public void AnswersAndCalculates()
        {
            var session = FormEngine.Start();

            FormEngine.Question(session, 1).Value = "Ada";
            FormEngine.Question(session, 2).Value = "4";

            Assert.Equal("Ada", FormEngine.Question(session, 1).Value);
            // Question 3's formula is [2]*5, so entering 4 gives 20.
            Assert.Equal("20", FormEngine.Question(session, 3).Answers[0].OutputValue(false).ToString());
        }

        [Fact]
        public void CalculatesFunctionCallInItsOwnBrackets()
        {
            // Wraps the reference in a function call inside its own brackets: abs(4) is 4, and
            // times 5 gives 20, the same as the plain formula.
            var session = FormEngine.Start(FormEngine.Xtf().Replace("Formula=\"=[2]*5\"", "Formula=\"=(abs([2]))*5\""));

            FormEngine.Question(session, 2).Value = "4";

            Assert.Equal("20", FormEngine.Question(session, 3).Answers[0].OutputValue(false).ToString());
        }

        [Fact]
        public void ReferenceToMissingAnswerLeavesLaterReferencesWorking()
        {
            var session = FormEngine.Start();
            FormEngine.Question(session, 2).Value = "4";

            // Question 3 has no answer named Missing; evaluating that reference must not break the
            // valid one that follows.
            AnswerExpressionBuilder.EvaluateValidReferences("[3.Missing]", session);

            Assert.Equal("20", AnswerExpressionBuilder.EvaluateValidReferences("[3]", session));
        }

        [Fact]
        public void RequiredAnswerLeftEmptyFailsValidation()
        {
            var session = FormEngine.Start();

            // Question 1 is required and empty, so the first page fails and the question keeps a
            // message.
            Assert.False(session.Pages[0].Validate());
            Assert.False(string.IsNullOrEmpty(FormEngine.Question(session, 1).LastValidationMessage));

            FormEngine.Question(session, 1).Value = "Ada";
            Assert.True(session.Pages[0].Validate());
        }

        [Fact]
        public void ValidationQuestionPassesWhenOneOfItsOrRulesHolds()
        {
            // Adds a question with two rules under Or, whose expressions match names starting with
            // A or B, and places its control after question 4's.
            var session = FormEngine.Start(FormEngine.Xtf()
                .Replace("<Question ID=\"4\"", "<Question ID=\"7\" Guid=\"c0000000-0000-0000-0000-000000000007\" Text=\"Name starts with A or B\" TypeId=\"21\"><Answer ID=\"7\" Guid=\"d0000000-0000-0000-0000-000000000007\" Name=\"Check\" /><ValidationRules><Or>"
                    + "<vqRule RuleType=\"2\" ComparisonType=\"0\" Expression=\"A.*\" QID=\"c0000000-0000-0000-0000-000000000001\" />"
                    + "<vqRule RuleType=\"2\" ComparisonType=\"0\" Expression=\"B.*\" QID=\"c0000000-0000-0000-0000-000000000001\" />"
                    + "</Or></ValidationRules></Question>\n      <Question ID=\"4\"")
                .Replace("<Control Guid=\"c0000000-0000-0000-0000-000000000004\" />", "<Control Guid=\"c0000000-0000-0000-0000-000000000004\" /><Control Guid=\"c0000000-0000-0000-0000-000000000007\" />"));

            // Bob matches only the second rule, which is enough under Or.
            FormEngine.Question(session, 1).Value = "Bob";

            Assert.True(FormEngine.Question(session, 7).Validate());
        }

        [Fact]
        public void BarcodeKeepsItsTypeWhenTheDesignIsSavedAndLoaded()
        {
            // Inserts a question that loads as a BarcodeQuestion; its type is then set to ITF14
            // and checked after a save and reload.
            var design = FormEngine.LoadDesign(FormEngine.Xtf().Replace("<Question ID=\"5\"",
                "<Question ID=\"7\" Guid=\"c0000000-0000-0000-0000-000000000007\" Text=\"Code\" TypeId=\"18\"><Answer ID=\"7\" Guid=\"d0000000-0000-0000-0000-000000000007\" Name=\"Code\" /></Question>\n      <Question ID=\"5\""));
            design.Questions.OfType<Cybevex.QAWizard.Design.BarcodeQuestion>().Single().BarcodeType = Cybevex.QAWizard.Design.BarcodeType.ITF14;

            var reloaded = FormEngine.LoadDesign(new Cybevex.QAWizard.Design.WizardController(System.Guid.Empty).SerializeToXTF(design));

            Assert.Equal("ITF14", reloaded.Questions.OfType<Cybevex.QAWizard.Design.BarcodeQuestion>().Single().BarcodeType.ToString());
        }

        [Fact]
        public void RepeatsSection()
        {
            var session = FormEngine.Start();
            // Page 2 holds the form's only section, which starts with one row.
            var section = session.Pages[2].Children.OfType<Section>().Single();

            section.AddRepeatedInstance(1);

            Assert.Equal(2, section.Rows.Count);
        }

        [Fact]
        public void BuildsAnswerFile()
        {
            var session = FormEngine.Start();
            FormEngine.Question(session, 1).Value = "Ada";

            // WizardToString gives the answer XML, in which the value is held in a v attribute.
            var answers = XDocument.Parse(session.WizardToString());

            Assert.Contains(answers.Descendants(), e => (string)e.Attribute("v") == "Ada");
        }

        [Fact]
        public void BuildsSummary()
        {
            var session = FormEngine.Start();
            FormEngine.Question(session, 1).Value = "Ada";

            // The summary must hold both the answer and the text Name.
            string html = new FormSummarizer(session, new Cybevex.QAWizard.Design.Summary.FormSummarySettings(), null).GenerateSummary();

            Assert.Contains("Ada", html);
            Assert.Contains("Name", html);
        }

        [Fact]
        public void UpgradesOlderDesignOnLoad()
        {
            // OldForm.xtf is upgraded while it loads, through the IXmlTransform that the fixture
            // binds. Its single action's inputs come out keyed @name and @qty, holding the
            // reference [1] and the fixed 3.
            var design = FormEngine.LoadDesign(FormEngine.Xtf("OldForm.xtf"));

            var inputs = design.Actions.Single().ActionInputs;
            Assert.Equal(new[] { "@name", "@qty" }, inputs.Select(i => i.Key).ToArray());
            Assert.Equal(new[] { "[1]", "3" }, inputs.Select(i => i.FixedValue).ToArray());
        }

        [Fact]
        public void DatePromptAcceptsTypedDate()
        {
            // Only question 2's ValidationType is changed, and with it the ISO date text typed
            // below passes validation.
            var session = FormEngine.Start(FormEngine.Xtf().Replace("TypeId=\"7\" ValidationType=\"2\"", "TypeId=\"7\" ValidationType=\"1\""));

            FormEngine.Question(session, 2).Value = "2020-05-01";

            Assert.True(FormEngine.Question(session, 2).Validate());
        }

        [Fact]
        public void RepeatedChildActionKeepsItsResultsPerParentRow()
        {
            var session = FormEngine.Start();
            var section = session.Pages[2].Children.OfType<Section>().Single();
            // Parent and child actions both repeat over the same two-row section, and the child is
            // linked to the parent both through its constructor and through Children.
            section.AddRepeatedInstance(1);
            var parent = new Action(new Cybevex.QAWizard.Design.Action { Name = "Parent" }, null);
            var child = new Action(new Cybevex.QAWizard.Design.Action { Name = "Child" }, null, parent);
            parent.Children.Add(child);
            parent.SetRepeatSource(section);
            child.SetRepeatSource(section);
            // For each parent row a new result is set, then one child result for each child row,
            // tagged with the parent and child indices as p.c.
            for (int p = 0; p < 2; p++)
            {
                parent.CurrentRowIndex = p;
                parent.Result = new ActionResult();
                for (int c = 0; c < 2; c++)
                {
                    child.CurrentRowIndex = c;
                    child.Result = new ActionResult { Outputs = { new Cybevex.Model.ActionOutput { Name = "Row", Value = p + "." + c } } };
                }
            }

            // The results are grouped by parent row, and each group holds only the child outputs
            // made under that row: 0.0 and 0.1 for row 0, and 1.0 and 1.1 for row 1.
            var rows = parent.SerializeDataResults();

            Assert.Equal(new[] { "0.0", "0.1" }, rows[0].Descendants("ActionOutput").Select(o => (string)o.Attribute("OutputValue")).ToArray());
            Assert.Equal(new[] { "1.0", "1.1" }, rows[1].Descendants("ActionOutput").Select(o => (string)o.Attribute("OutputValue")).ToArray());
        }
    }
}
