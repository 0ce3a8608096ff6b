/*
 * Renders an on-screen summary of the form. It takes the question's summary settings, sets the
 * list separator, and walks up from the question's page to the root page. It then hands the
 * session, settings and root page to FormSummarizer to produce the screen summary.
 */
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Design.Summary;
using Cybevex.QAWizard.Summary;

namespace Cybevex.ViewModel.Core
{
    public class SummaryQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.SummaryQuestion>
    {
        public SummaryQuestionViewModel(Cybevex.QAWizard.SummaryQuestion model)
            : base(model) { }

        public string Render()
        {
            FormSummarySettings settings = ((Cybevex.QAWizard.Design.SummaryQuestion)Question.QuestionModel).Settings;
            // "&#32;" is the HTML character reference for a space, so list entries are separated
            // by a space.
            settings.ListSeparator = "&#32;";
            // Walk up to the root page in case we are in a child layout
            Cybevex.QAWizard.Page root = Question.FindPage();
            // The walk stops at a page with no layout parent. A question nested two layouts deep
            // takes two steps.
            while (root.LayoutParent != null)
            {
                root = root.LayoutParent.FindPage();
            }
            FormSummarizer summarizer = new FormSummarizer(Question.WizardFragment.WizardSession, settings, root);
            return summarizer.GenerateSummary(Cybevex.QAWizard.Summary.FormSummarizer.SummaryType.Screen);
        }
    }
}
