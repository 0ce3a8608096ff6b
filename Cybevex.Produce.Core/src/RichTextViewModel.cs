/*
 * Configures the rich text editor. When spell check is shown, it turns on server spell check for
 * Internet Explorer below version 10. It loads the project's styles only when the design question
 * shows styles.
 */
using System.Web;
using Cybevex.Controller;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core;

namespace Cybevex.Produce
{
    public class RichTextViewModel : RichTextQuestionViewModel
    {
        #region Constructors

        public RichTextViewModel(RichTextQuestion questionModel)
            : base(questionModel)
        {
            if (((QAWizard.Design.RichTextQuestion)questionModel.QuestionModel).ShowSpellCheck)
            {
                //If browser is ie and less than 10 then we need to enable server spell check
                HttpBrowserCapabilities browser = HttpContext.Current.Request.Browser;
                if (browser.Browser == "IE" && browser.MajorVersion < 10)
                    ServerSpellCheck = true;
            }

            if (((QAWizard.Design.RichTextQuestion)Question.QuestionModel).ShowStyles)
            {
                Styles = ProjectController.GetStyles(questionModel.WizardFragment.ProjectGuid);
            }
            else
            {
                // With styles hidden, Styles holds an empty array instead of null.
                Styles = new Model.StyleDetail[0];
            }
        }
        #endregion
    }
}
